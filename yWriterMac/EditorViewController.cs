/*
 * Edits one scene of a project in its own window. The public SceneToForm overload sets the
 * project, subscribes to its events and copies the scene into the controls, then locks the scene
 * and starts a five-second backup timer. FormToScene copies the controls back and saves the scene.
 * Each timer tick runs off the main thread: it queues an autobackup, a store of unsaved text and a
 * word-count refresh onto the main thread, then restarts itself until EditorDone is set. The
 * navigation buttons and the chapter and scene combos save first, pick a target scene and pass it
 * to SwitchToScene. SwitchToScene either reloads this window or hands the scene to another editor
 * window through an event.
 */
using System;

using Foundation;
using AppKit;

namespace yWriterMac
{
    public partial class EditorViewController : NSViewController
    {
        // Public events
        public event EventHandler LoadedNewScene;
        /// <summary>
        /// These events, like LoadedNewScene, pass a scene ID as the sender instead of this
        /// controller: SwitchToOtherEditor gets the target scene's ID and DismissEditor gets the ID
        /// of the scene being closed.
        /// </summary>
        public event EventHandler SwitchToOtherEditor;
        public event EventHandler DismissEditor;

        // Public variable and functions
        public LibLorbetoMac.DialogResult dialogResult = LibLorbetoMac.DialogResult.None;
        /// <summary>
        /// Read-only view of ScID, the ID of the scene currently loaded in this window.
        /// </summary>
        public int GetScID { get { return this.ScID; } }

        // Privates
        private LibYW7.clsProject cProject;
        /// <summary>
        /// The scene being edited. SceneToForm replaces it on every scene switch, and the present
        /// lists are built from it.
        /// </summary>
        private LibYW7.clsScene Sc;
        /// <summary>
        /// Copy of Sc.ID taken at load time. Word counting, backups and the dismiss event use it.
        /// </summary>
        private int ScID;
        /// <summary>
        /// Backup and autosave timer. It is stopped before every scene switch and restarted by
        /// SceneToForm or StoreSceneAndSaveProject.
        /// </summary>
        private System.Timers.Timer BackupTimer = new System.Timers.Timer();
        /// <summary>
        /// Set by ViewWillDisappear so that neither a timer tick nor a save restarts the timer
        /// while the window closes.
        /// </summary>
        private bool EditorDone = false;
        /// <summary>
        /// True only while SceneToForm selects the stored viewpoint, so that the selection handler
        /// does not write it straight back to the scene.
        /// </summary>
        private bool SuppressComboChange = false;
        /// <summary>
        /// Data sources for the six character, item and location tables. The ForScene ones are
        /// rebuilt whenever Sc changes.
        /// </summary>
        public CharacterListDataSource CharListSource;
        public CharacterListDataSource CharListSourceForScene;
        public ItemListDataSource ItemListSource;
        public ItemListDataSource ItemListSourceForScene;
        public LocationListDataSource LocationListSource;
        public LocationListDataSource LocationListSourceForScene;
        /// <summary>
        /// Length of the main text at the last word count. ShowWordcount recounts only when the
        /// current length differs from it.
        /// </summary>
        private int WordCountTextLength;

        // ---
        public EditorViewController (IntPtr handle) : base (handle)
        {
            // The interval is 5000 ms. The timer stays stopped here because its tick needs
            // cProject and Sc, which only SceneToForm provides.
            BackupTimer.Interval = 5000;
            BackupTimer.Stop();
            BackupTimer.Elapsed += BackupTimer_Elapsed;
        }

        // Event management
        void cmbViewPoint_SelectionChanged (object sender, EventArgs e)
        {
            // Ignores changes caused by SceneToForm itself.
            if (SuppressComboChange)
                return;
            // The combo index is 0-based and CharByIndex is 1-based, so picking the first entry
            // (index 0) selects character 1.
            int nIndex = (int) cmbViewpoint.SelectedIndex;
            LibYW7.clsCharacter Vpc = this.cProject.Chars.CharByIndex(nIndex + 1);
            this.Sc.SetViewpointByID(Vpc.ID);
        }
        /// <summary>
        /// Runs on a timer thread, so all control access is queued onto the main thread.
        /// </summary>
        void BackupTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // Stopping first keeps ticks from piling up while the queued work waits. The restart
            // below runs on the timer thread right after queuing, not after the queued work has
            // finished.
            this.StopWCTimer();
            this.BackupTimer.Stop();
            BeginInvokeOnMainThread (() => {
                // A main text that is empty or whitespace only is not backed up.
                if (txtMain.Value.Trim() != "")
                    this.AutoBackup();

                // Stores only when the main text has changed since the last store. FormToScene
                // clears Dirty again.
                if(txtMain.Dirty) 
                    this.FormToScene();
            });
            // EditorDone is set when the view is going away, so the timer stays stopped from then
            // on.
            if (!this.EditorDone)
            {
                this.StartWCTimer();
                this.BackupTimer.Start();
            }
        }

        // Local functions and subs
        private void AutoBackup (bool ForceIt = false)
        {
            // Passes the current RTF, title and scene ID to the library, together with ForceIt.
            LibYW7.EditorBackups.AutoBackup (this.cProject, this.txtMain.GetRTF(), this.txtTitle.StringValue, this.ScID, ForceIt);
        }
        private void StopWCTimer()
        {
        }
        private void StartWCTimer()
        {
            // The word count is refreshed with each backup tick, on the main thread.
            BeginInvokeOnMainThread(this.ShowWordcount);
        }
        /// <summary>
        /// The window's content controller. It is null when that controller is not a
        /// ViewController.
        /// </summary>
        public ViewController ContentController { 
            get { return View.Window.ContentViewController as ViewController; } 
        }
        /// <summary>
        /// Closing the window leads to ViewWillDisappear. There the scene is stored only if
        /// dialogResult is still None.
        /// </summary>
        private void CloseEditor()
        {
            View.Window.Close();
        }
        /// <summary>
        /// Writes the form into the scene and saves it, but requests no project save.
        /// ViewWillDisappear uses it when the window closes with no result set.
        /// </summary>
        public bool StoreSceneInProject()
        {
            this.Sc = this.FormToScene();
            this.Sc.Save();
            return true;
        }
        /// <summary>
        /// Like StoreSceneInProject, but it also asks the project to save and then closes the
        /// window.
        /// </summary>
        public bool StoreSceneAndClose()
        {
            this.FormToScene();
            this.Sc.Save();
            this.cProject.RequestSave();
            this.CloseEditor();
            return true;
        }

        /// <summary>
        /// The store step used by the Save buttons and before every scene switch. It writes the
        /// form, requests a project save, makes a non-forced backup, raises the scene's save event,
        /// refreshes title and counts, and restarts the timer unless the window is closing. It
        /// returns true.
        /// </summary>
        public bool StoreSceneAndSaveProject()
        {
            this.FormToScene();
            this.cProject.RequestSave();
            this.AutoBackup();
            this.Sc.TriggerSaveEvent();
            this.UpdateTitle();
            this.ShowWordcount();
            if (!this.EditorDone)
            {
                this.StartWCTimer();
                this.BackupTimer.Start();
            }
            return true;
        }

        /// <summary>
        /// Uses text length as a cheap change check. Scene and chapter counts are only rebuilt when
        /// the main text's length has changed since the last count. Errors are logged, not thrown.
        /// </summary>
        private void ShowWordcount()
        {
            try
            {
                int nChapterID = this.cProject.Scenes.get_ByID(this.ScID).BelongsToChID;
                if (this.txtMain.Value.Length != this.WordCountTextLength)
                {
                    this.WordCountTextLength = this.txtMain.Value.Length;
                    // Counts the live editor text, not the stored scene, so unsaved typing shows
                    // at once.
                    int nScWordcount = LibLorbetoMac.modGlobals.cText.Wordcount(this.txtMain.Value);
                    this.tssSceneWordCount.StringValue = "Scene: " + nScWordcount.ToString() + "w";
                    this.tssToday.StringValue = "Today: " + this.cProject.LatestWCDiff(false);
                    // The chapter total is this scene's live count plus the stored Wordcount of
                    // every other scene in the chapter that is not marked Unused. Example: 500
                    // live words and others of 300 and 200 (the 200 Unused) give "Ch: 800w".
                    int nChWc = nScWordcount;
                    LibYW7.clsChapter chapter = this.cProject.get_ChapterByID(nChapterID);
                    // The chapter indexer is 1-based and yields scene IDs.
                    for (int it = 1; it <= chapter.SceneCount; it++)
                    {
                        int nRefScID = chapter[it];
                        if (nRefScID != this.ScID)
                        {
                            LibYW7.clsScene Sc = this.cProject.get_SceneByID(nRefScID);
                            if (!Sc.Unused)
                                nChWc += Sc.Wordcount;
                        }
                    }
                    this.tssChapterWC.StringValue = "Ch: " + nChWc.ToString() + "w";
                }
            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }
        /// <summary>
        /// Callers save first and set dialogResult to OK, so the window close below does not store
        /// again.
        /// </summary>
        private bool SwitchToScene(LibYW7.clsScene SceneToShow)
        {
            this.BackupTimer.Stop();
            // The current scene is unlocked before the target's lock is tested. A locked target
            // therefore means some other holder has locked it, and that window is asked to show it
            // instead.
            this.Sc.Unlock();
            if (SceneToShow.Locked)
            {
                LibLorbetoMac.modGlobals.cLog.Add("Switching to scene ID " + SceneToShow.ID + " in other (existing) editor window.");
                this.SwitchToOtherEditor(SceneToShow.ID, EventArgs.Empty);
                View.Window.Close();
            }
            else
            {
                LibLorbetoMac.modGlobals.cLog.Add("Switching to scene ID " + SceneToShow.ID + " in the current editor window.");
                int OldID = this.ScID;
                // Loads the target into this same window, which locks it and restarts the timer.
                // Listeners receive the previous scene's ID.
                this.SceneToForm(SceneToShow);
                this.LoadedNewScene(OldID, EventArgs.Empty);
            }
            return true;
        }
        /// <summary>
        /// Project change notification. Only a change to this scene refreshes goal, conflict,
        /// outcome and title from the model; the main text is left alone. Any notification reloads
        /// the lists.
        /// </summary>
        private void cProject_DidSomething(LibYW7.eDidWhat DidWhat, LibYW7.eRecord ToWhat, int ID)
        {
            if (DidWhat == LibYW7.eDidWhat.Changed && ToWhat == LibYW7.eRecord.eScene && ID == this.Sc.ID)
            {
                this.txtOutcome.StringValue = this.Sc.Outcome;
                this.txtGoal.StringValue = this.Sc.Goal;
                this.txtConflict.StringValue = this.Sc.Conflict;
                this.UpdateTitle();
            }
            this.RefreshLists();
        }
        /// <summary>
        /// The full lists and viewpoint combo reload in place. The present lists are rebuilt
        /// because their sources hold the scene.
        /// </summary>
        private void RefreshLists()
        {
            this.cmbViewpoint.ReloadData();
            this.ListCharAll.ReloadData();
            this.ListItemsAll.ReloadData();
            this.ListLocationsAll.ReloadData();
            this.RefillPresentLists();
        }
        /// <summary>
        /// Gives each full table a new data source and delegate and registers its drag type. Each
        /// registration has its own try, so one failure is logged and the other lists are still set
        /// up.
        /// </summary>
        private void RefillMainLists()
        {
            this.CharListSource = new CharacterListDataSource(this.cProject);
            this.ListCharAll.DataSource = this.CharListSource;
            this.ListCharAll.Delegate = new CharacterListDelegate(CharListSource);
            try
            {
                this.ListCharAll.RegisterForDraggedTypes(new string[] { this.CharListSource.CharDropType });
            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            
            this.ItemListSource = new ItemListDataSource(this.cProject);
            this.ListItemsAll.DataSource = this.ItemListSource;
            this.ListItemsAll.Delegate = new ItemListDelegate(ItemListSource);
            try
            {
                this.ListItemsAll.RegisterForDraggedTypes(new string[] { this.ItemListSource.ItemDropType });
            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            
            this.LocationListSource = new LocationListDataSource(this.cProject);
            this.ListLocationsAll.DataSource = this.LocationListSource;
            this.ListLocationsAll.Delegate = new LocationListDelegate(LocationListSource);
            try 
            {
                this.ListLocationsAll.RegisterForDraggedTypes(new string[] { this.LocationListSource.LocationDropType });
            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }
        /// <summary>
        /// Same setup as RefillMainLists, but each source is built from both cProject and Sc, so it
        /// must be redone whenever Sc changes.
        /// </summary>
        private void RefillPresentLists()
        {
            this.CharListSourceForScene = new CharacterListDataSource(this.cProject, this.Sc);
            this.ListCharPresent.DataSource = this.CharListSourceForScene;
            this.ListCharPresent.Delegate = new CharacterListDelegate(CharListSourceForScene);
            try
            {
                this.ListCharPresent.RegisterForDraggedTypes(new string[] { this.CharListSourceForScene.CharDropType });
            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            
            this.ItemListSourceForScene = new ItemListDataSource(this.cProject, this.Sc);
            this.ListItemsPresent.DataSource = this.ItemListSourceForScene;
            this.ListItemsPresent.Delegate = new ItemListDelegate(ItemListSourceForScene);
            try
            {
                this.ListItemsPresent.RegisterForDraggedTypes(new string[] { this.ItemListSourceForScene.ItemDropType });
            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            
            this.LocationListSourceForScene = new LocationListDataSource(this.cProject, this.Sc);
            this.ListLocationsPresent.DataSource = this.LocationListSourceForScene;
            this.ListLocationsPresent.Delegate = new LocationListDelegate(LocationListSourceForScene);
            try 
            {
                this.ListLocationsPresent.RegisterForDraggedTypes(new string[] { this.LocationListSourceForScene.LocationDropType });
            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }
        /// <summary>
        /// Entry point for a new editor window. ViewWillDisappear removes the two handlers added
        /// here.
        /// </summary>
        public void SceneToForm(LibYW7.clsProject ProjectClass, LibYW7.clsScene SceneClass)
        {
            this.cProject = ProjectClass;
            this.cProject.DidSomething += cProject_DidSomething;
            this.cProject.Progress += cProject_Progress;
            this.SceneToForm(SceneClass);
        }

        /// <summary>
        /// The order matters: Sc must be set before FillCombos, which builds the present lists from
        /// it. The scene is locked so other windows see it as open.
        /// </summary>
        private void SceneToForm(LibYW7.clsScene SceneClass)
        {
            this.dialogResult = LibLorbetoMac.DialogResult.None;
            this.Sc = SceneClass;
            this.ScID = this.Sc.ID;
            this.Sc.Lock();
            int nChID = this.Sc.BelongsToChID;
            LibYW7.clsChapter chapter = this.cProject.get_ChapterByID(nChID);
            this.FillCombos();
            // A status of 0 is raised to 1 so that the combo index Status - 1 is never negative.
            // Example: status 3 selects item 2, the third of the five names.
            if (this.Sc.Status == 0)
                this.Sc.Status = 1;
            this.cmbStatus.SelectItem(this.Sc.Status - 1);
            this.SetupExportWhen(this.Sc.ExportCondSpecific);
            LibLorbetoMac.modGlobals.SetState(this.chkOnlyWhenHTML, this.Sc.ExportWhenHTML);
            LibLorbetoMac.modGlobals.SetState(this.chkOnlyWhenLatex, this.Sc.ExportWhenLaTeX);
            LibLorbetoMac.modGlobals.SetState(this.chkOnlyWhenRTF, this.Sc.ExportWhenRTF);
            LibLorbetoMac.modGlobals.SetState(this.chkOnlyWhenRTFChapters, this.Sc.ExportWhenRTFChapters);
            LibLorbetoMac.modGlobals.SetState(this.chkExportWhenText, this.Sc.ExportWhenText);
            LibLorbetoMac.modGlobals.SetState(this.chkAppendToPrevious, this.Sc.AppendToPrevious);
            this.SetupPlotOrSubplot(this.Sc.SubPlot);
            this.SetupActionOrReaction(this.Sc.ReactionScene);
            // Rich text mode is set before the markup is turned into RTF in the editor.
            this.txtMain.RichText = true;
            this.txtMain.SetRTFFromMarkup(this.Sc.Markup);
            this.txtTitle.StringValue = this.Sc.Title;
            this.txtDescEditor.Value = this.Sc.DescText;
            this.txtGoal.StringValue = this.Sc.Goal;
            this.txtConflict.StringValue = this.Sc.Conflict;
            this.txtOutcome.StringValue = this.Sc.Outcome;
            this.txtNotes.Value = this.Sc.Notes;
            // The raw panes show the stored markup and the RTF generated from it.
            this.txtRawMarkup.Value = this.Sc.Markup;
            this.txtRawRTF.Value = this.txtMain.GetRTF();
            this.txtTags.StringValue = this.Sc.Tags;
            try
            {
                // A rating of 0 leaves its combo unselected. Otherwise rating 7 selects item 6
                // (values 1 to 10).
                if (this.Sc[1] > 0)
                    this.cmbRatings1.SelectItem(this.Sc[1] - 1);
                if (this.Sc[2] > 0)
                    this.cmbRatings2.SelectItem(this.Sc[2] - 1);
                if (this.Sc[3] > 0)
                    this.cmbRatings3.SelectItem(this.Sc[3] - 1);
                if (this.Sc[4] > 0)
                    this.cmbRatings4.SelectItem(this.Sc[4] - 1);
            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            try
            {
                this.cmbChapters.UsesDataSource = true;
                var oComboChapterData = new ChapterComboDataSource(this.cProject);
                this.cmbChapters.DataSource = oComboChapterData;
                // ChapterIndex is 1-based and combo items are 0-based.
                this.cmbChapters.SelectItem(this.cProject.ChapterIndex(nChID) - 1);
            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            try
            {
                
                this.cmbScenes.UsesDataSource = true;
                var oComboSceneData = new SceneComboDataSource(this.cProject, chapter);
                this.cmbScenes.DataSource = oComboSceneData;
                this.cmbScenes.SelectItem(chapter.SceneIndex(this.ScID) - 1);
            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            try
            {
                this.cmbViewpoint.UsesDataSource = true;
                var oCharacterComboSource = new CharacterComboDataSource(this.cProject);
                this.cmbViewpoint.DataSource = oCharacterComboSource;
                // Guards the programmatic selection from cmbViewPoint_SelectionChanged.
                SuppressComboChange = true;
                int nIndex = this.cProject.Chars.IndexFromID(this.Sc.ViewPointID);
                // IndexFromID is 1-based. A result of 0 or one above Count leaves the combo as it
                // is.
                if ((nIndex > 0) & (nIndex <= this.cProject.Chars.Count))
                    this.cmbViewpoint.SelectItem(nIndex - 1);
                SuppressComboChange = false;
                this.ShowWordcount();
                this.tssStatus.StringValue = "Last Autosave: None";
                this.UpdateTitle();
                // Dirty is cleared after the text was loaded, so the first tick does not store
                // unchanged text. The timer start is in this try, so an exception earlier in the
                // block leaves the timer stopped.
                this.txtMain.Dirty = false;
                this.EditorDone = false;
                this.BackupTimer.Start();
            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            // Sets the window title to the scene title alone. Later UpdateTitle calls add the
            // "Scene - " prefix.
            View.Window.Title = this.Sc.Title;
        }
        /// <summary>
        /// Shows project progress messages in the status line.
        /// </summary>
        public void cProject_Progress (string Message)
        {
            // Assume Main Thread (for now)
            this.tssStatus.StringValue = Message;
        }
        /// <summary>
        /// Reverse of SceneToForm. Dirty is cleared right after the markup is read.
        /// </summary>
        public LibYW7.clsScene FormToScene()
        {
            this.Sc.Markup = this.txtMain.GetMarkup();
            this.txtMain.Dirty = false;
            this.Sc.Title = this.txtTitle.StringValue;
            this.Sc.DescText = this.txtDescEditor.Value;
            this.Sc.Goal = this.txtGoal.StringValue;
            this.Sc.Conflict = this.txtConflict.StringValue;
            this.Sc.Outcome = this.txtOutcome.StringValue;
            this.Sc.Notes = this.txtNotes.Value;
            this.Sc.Tags = this.txtTags.StringValue;
            this.Sc.ExportCondSpecific = LibLorbetoMac.modGlobals.IsChecked(this.optOnlyExportWhen);
            this.Sc.ExportWhenHTML = LibLorbetoMac.modGlobals.IsChecked(this.chkOnlyWhenHTML);
            this.Sc.ExportWhenLaTeX = LibLorbetoMac.modGlobals.IsChecked(this.chkOnlyWhenLatex);
            this.Sc.ExportWhenRTF = LibLorbetoMac.modGlobals.IsChecked(this.chkOnlyWhenRTF);
            this.Sc.ExportWhenRTFChapters = LibLorbetoMac.modGlobals.IsChecked(this.chkOnlyWhenRTFChapters);
            this.Sc.ExportWhenText = LibLorbetoMac.modGlobals.IsChecked(this.chkExportWhenText);
            this.Sc.AppendToPrevious = LibLorbetoMac.modGlobals.IsChecked(this.chkAppendToPrevious);
            // Combo indices are stored plus one. An unselected combo (index -1) yields 0, the
            // "unset" rating that SceneToForm skips. Item 4 yields rating 5.
            this.Sc[1] = (int) this.cmbRatings1.SelectedIndex + 1;
            this.Sc[2] = (int) this.cmbRatings2.SelectedIndex + 1;
            this.Sc[3] = (int) this.cmbRatings3.SelectedIndex + 1;
            this.Sc[4] = (int) this.cmbRatings4.SelectedIndex + 1;
            this.Sc.Status = (int) this.cmbStatus.SelectedIndex + 1;
            this.Sc.SubPlot = LibLorbetoMac.modGlobals.IsChecked(this.optSubplot);
            this.Sc.ReactionScene = LibLorbetoMac.modGlobals.IsChecked(this.optReaction);
            this.UpdateTitle();
            // Saves the scene and returns the same Sc instance it filled.
            this.Sc.Save();
            return this.Sc;
        }
        /// <summary>
        /// Keeps the two radio buttons opposite. FormToScene reads only optSubplot.
        /// </summary>
        private void SetupPlotOrSubplot (bool SubPlot)
        {
            LibLorbetoMac.modGlobals.SetState(this.optSubplot, SubPlot);
            LibLorbetoMac.modGlobals.SetState(this.optPlot, !SubPlot);
        }
        /// <summary>
        /// Keeps the two radio buttons opposite. FormToScene reads only optReaction.
        /// </summary>
        private void SetupActionOrReaction (bool Reaction)
        {
            LibLorbetoMac.modGlobals.SetState(this.optReaction, Reaction);
            LibLorbetoMac.modGlobals.SetState(this.optAction, !Reaction);
        }
        /// <summary>
        /// Shows only the frame for the chosen export mode. FormToScene reads the mode from
        /// optOnlyExportWhen.
        /// </summary>
        private void SetupExportWhen (bool ConditionalExport)
        {
            if (!ConditionalExport)
            {
                this.optOnlyExportWhen.State = NSCellStateValue.Off;
                this.optAlwaysExport.State = NSCellStateValue.On;
                this.fraAlwaysExport.Hidden = false;
                this.fraConditionalExport.Hidden = true;
            }
            else
            {
                this.optAlwaysExport.State = NSCellStateValue.Off;
                this.optOnlyExportWhen.State = NSCellStateValue.On;
                this.fraAlwaysExport.Hidden = true;
                this.fraConditionalExport.Hidden = false;
            }
        }
        private void FillCombos()
        {
            this.cmbRatings1.RemoveAll();
            this.cmbRatings2.RemoveAll();
            this.cmbRatings3.RemoveAll();
            this.cmbRatings4.RemoveAll();
            // Each rating combo gets the values 1 to 10, and the same NSString objects are added
            // to all four.
            for (int nI = 0; nI < 10; nI++)
            {
                var oNSString = new NSString((nI + 1).ToString());
                this.cmbRatings1.Add(oNSString);
                this.cmbRatings2.Add(oNSString);
                this.cmbRatings3.Add(oNSString);
                this.cmbRatings4.Add(oNSString);
            }
            this.lblRatings1.StringValue = this.cProject.get_FieldTitle(1);
            this.lblRatings2.StringValue = this.cProject.get_FieldTitle(2);
            this.lblRatings3.StringValue = this.cProject.get_FieldTitle(3);
            this.lblRatings4.StringValue = this.cProject.get_FieldTitle(4);
            // Builds the table sources before the status combo. The five status names fix the
            // Status range to 1 to 5.
            this.RefillMainLists();
            this.RefillPresentLists();
            this.cmbStatus.RemoveAll();
            this.cmbStatus.Add(NSObject.FromObject(cLocalVar.StatusNames(1)));
            this.cmbStatus.Add(NSObject.FromObject(cLocalVar.StatusNames(2)));
            this.cmbStatus.Add(NSObject.FromObject(cLocalVar.StatusNames(3)));
            this.cmbStatus.Add(NSObject.FromObject(cLocalVar.StatusNames(4)));
            this.cmbStatus.Add(NSObject.FromObject(cLocalVar.StatusNames(5)));
        }

        /// <summary>
        /// Failures are logged rather than thrown because save paths call this.
        /// </summary>
        private void UpdateTitle()
        {
            try 
            {
                View.Window.Title = "Scene - " + this.Sc.Title;
            }
            catch (Exception ex) 
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }

        /// <summary>
        /// Setting Cancel makes ViewWillDisappear skip storing the scene. Text already stored by a
        /// timer tick stays stored.
        /// </summary>
        [Action ("mnuExitSceneNoSave_Clicked:")]
        public void mnuExitSceneNoSave_Clicked (NSObject sender)
        {
            if (LibLorbetoMac.modGlobals.MsgBox("Close scene without saving content?", "Warning", LibLorbetoMac.MsgBoxStyle.YesNo)
                == LibLorbetoMac.MsgBoxResult.Yes)
            {
                this.dialogResult = LibLorbetoMac.DialogResult.Cancel;
                this.CloseEditor();
            }
        }
        /// <summary>
        /// Each of the add actions here asks the project to create a record and then open the
        /// editor for its new ID.
        /// </summary>
        [Action ("AddNewCharacter:")]
        public void AddNewCharacter (NSObject sender)
        {
            int NewCharID = this.cProject.AddNewChar();
            this.cProject.EditChar(NewCharID);
        }
        [Action ("AddNewLocation:")]
        public void AddNewLocation(NSObject sender)
        {
            int NewLocID = this.cProject.AddNewLocation(false);
            this.cProject.EditLoc(NewLocID);
        }
        [Action("AddNewItem:")]
        public void AddNewItem(NSObject sender)
        {
            int NewItemID = this.cProject.AddNewItem(false);
            this.cProject.EditItem(NewItemID);
        }
        [Action("AddNewChapter:")]
        public void AddNewChapter(NSObject sender)
        {
            int NewChapterID = this.cProject.AddNewChapter();
            this.cProject.EditChapter(NewChapterID);
        }
        /// <summary>
        /// Opens the project's list view for the given record type.
        /// </summary>
        [Action("ViewEditCharacters:")]
        public void ViewEditCharacters (NSObject sender)
        {
            this.cProject.ShowCharLocItemList(LibYW7.eRecord.eCharacter);
        }
        [Action("ViewEditLocations:")]
        public void ViewEditLocations(NSObject sender)
        {
            this.cProject.ShowCharLocItemList(LibYW7.eRecord.eLocation);
        }
        [Action("ViewEditItems:")]
        public void ViewEditItems(NSObject sender)
        {
            this.cProject.ShowCharLocItemList(LibYW7.eRecord.eItem);
        }

        /// <summary>
        /// Restores the window geometry saved under "Editor" by ViewWillDisappear.
        /// </summary>
        public override void ViewDidAppear()
        {
            LibLorbetoMac.modGlobals.cSettingsM.ReadWindowSettings("Editor", this.View.Window);
        }
        /// <summary>
        /// All six tables share three double-click handlers, one per record type. Each handler
        /// reads the sender's own data source.
        /// </summary>
        public override void ViewDidLoad()
        {
            base.ViewDidLoad();
            // Do any additional setup after loading the view.
            this.ListCharAll.DoubleClick += ListChar_DoubleClick;
            this.ListCharPresent.DoubleClick += ListChar_DoubleClick;
            this.ListItemsAll.DoubleClick += ListItems_DoubleClick;
            this.ListItemsPresent.DoubleClick += ListItems_DoubleClick;
            this.ListLocationsAll.DoubleClick += ListLoc_DoubleClick;
            this.ListLocationsPresent.DoubleClick += ListLoc_DoubleClick;
            this.cmbViewpoint.SelectionChanged += cmbViewPoint_SelectionChanged;
        }

        /// <summary>
        /// SelectedRow is -1 with no selection, giving 0, which is skipped. Row 0 becomes index 1
        /// for the 1-based get_ByIndex.
        /// </summary>
        private void ListLoc_DoubleClick(object sender, EventArgs e)
        {
            var oTableView = (NSTableView)sender;
            int nIndex = (int)oTableView.SelectedRow + 1;
            if (nIndex > 0)
            {
                int nLocID = (oTableView.DataSource as LocationListDataSource).Locations.get_ByIndex(nIndex).ID;
                this.cProject.EditLoc(nLocID);
            }
        }

        /// <summary>
        /// Same selection-to-index mapping as ListLoc_DoubleClick, for items.
        /// </summary>
        private void ListItems_DoubleClick(object sender, EventArgs e)
        {
            var oTableView = (NSTableView)sender;
            int nIndex = (int)oTableView.SelectedRow + 1;
            if (nIndex > 0)
            {
                int nItemID = (oTableView.DataSource as ItemListDataSource).Items.get_ByIndex(nIndex).ID;
                this.cProject.EditItem(nItemID);
            }
        }

        /// <summary>
        /// Same selection-to-index mapping as ListLoc_DoubleClick, for characters.
        /// </summary>
        private void ListChar_DoubleClick(object sender, EventArgs e)
        {
            var oTableView = (NSTableView)sender;
            int nIndex = (int) oTableView.SelectedRow + 1;
            if (nIndex > 0)
            {
                int nCharID = (oTableView.DataSource as CharacterListDataSource).Characters.get_ByIndex(nIndex).ID;
                this.cProject.EditChar(nCharID);
            }
        }

        public override void ViewDidLayout()
        {
            base.ViewDidLayout();
        }

        /// <summary>
        /// EditorDone is set first so that a tick in progress does not restart the timer. The scene
        /// is stored only when no explicit result was set. The scene is unlocked and DismissEditor
        /// is raised with its ID after the handlers are removed.
        /// </summary>
        public override void ViewWillDisappear()
        {
            this.EditorDone = true;
            LibLorbetoMac.modGlobals.cSettingsM.StoreWindowSettings("Editor", this.View.Window);
            if (dialogResult == LibLorbetoMac.DialogResult.None)
                this.StoreSceneInProject();
            this.BackupTimer.Stop();
            this.cProject.Progress -= cProject_Progress;
            this.cProject.DidSomething -= cProject_DidSomething;
            this.Sc.Unlock();
            this.DismissEditor(this.ScID, EventArgs.Empty);
            base.ViewWillDisappear();
        }

        /// <summary>
        /// Creates and opens a new character. The viewpoint combo selection is not changed.
        /// </summary>
        partial void cmdAddVP_Clicked (AppKit.NSButton sender)
        {
            int NewCharID = this.cProject.AddNewChar();
            cProject.EditChar(NewCharID);
        }

        /// <summary>
        /// Converts the 0-based combo index to the 1-based character index. Any exception, such as
        /// one from an empty selection, is logged.
        /// </summary>
        partial void cmdEditVP_Clicked (AppKit.NSButton sender)
        {
            try
            {
                int nIndex = (int)this.cmbViewpoint.SelectedIndex + 1;
                LibYW7.clsCharacter CharToEdit = this.cProject.Chars.CharByIndex(nIndex);
                cProject.EditChar(CharToEdit.ID);
            }
            catch (Exception ex)
            {
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }

        /// <summary>
        /// After saving, the next scene in the chapter is chosen. After the last scene it moves to
        /// scene 1 of the next chapter, and after the last chapter it wraps to chapter 1. Example:
        /// scene 3 of 3 in chapter 2 of 2 goes to chapter 1, scene 1.
        /// </summary>
        partial void cmdNextScene_Clicked(AppKit.NSButton sender)
        {
            if (this.StoreSceneAndSaveProject())
            {
                LibYW7.clsChapter chapter = this.cProject.get_ChapterByID(this.Sc.BelongsToChID);
                int nIndex = chapter.SceneIndex(this.Sc.ID);
                if (nIndex < chapter.SceneCount)
                    nIndex++;
                else
                {
                    int chapterIndex = this.cProject.ChapterIndex(chapter.ID);
                    if (chapterIndex < this.cProject.ChapterCount)
                        chapterIndex++;
                    else
                        chapterIndex = 1;
                    chapter = this.cProject.Chapters.ChapterByIndex(chapterIndex);
                    // An empty target chapter first gets a new scene, so index 1 always exists.
                    if (chapter.SceneCount == 0)
                    {
                        var Sc = new LibYW7.clsScene();
                        this.cProject.AddSceneToProjectAndChapter(ref Sc, chapter.ID);
                        nIndex = 1;
                    }
                    else
                        nIndex = 1;
                }
                LibYW7.clsScene NewScene = this.cProject.SceneByChIDAndIndex(chapter.ID, nIndex);
                // OK tells ViewWillDisappear not to store again if SwitchToScene closes this
                // window.
                this.dialogResult = LibLorbetoMac.DialogResult.OK;
                this.BackupTimer.Stop();
                SwitchToScene(NewScene);
            }
            else
                LibLorbetoMac.modGlobals.MsgBox("Unable to save scene. Scene switch cancelled.");
        }

        /// <summary>
        /// Mirror of the next-scene button. Before scene 1 it moves to the last scene of the
        /// previous chapter, and chapter 1 wraps to the last chapter. Example: scene 1 of chapter 1
        /// with 4 chapters, where chapter 4 has 5 scenes, goes to chapter 4, scene 5.
        /// </summary>
        partial void cmdPrevScene_Clicked(AppKit.NSButton sender)
        {
            if (this.StoreSceneAndSaveProject())
            {
                LibYW7.clsChapter chapter = this.cProject.get_ChapterByID(this.Sc.BelongsToChID);
                int nIndex = chapter.SceneIndex(this.Sc.ID);
                if (nIndex > 1)
                    nIndex--;
                else
                {
                    int chapterIndex = this.cProject.ChapterIndex(chapter.ID);
                    if (chapterIndex > 1)
                        chapterIndex--;
                    else
                        chapterIndex = this.cProject.ChapterCount;
                    chapter = this.cProject.Chapters.ChapterByIndex(chapterIndex);
                    nIndex = chapter.SceneCount;
                    // An empty chapter gets a new scene, which becomes index 1.
                    if (nIndex == 0)
                    {
                        var Sc = new LibYW7.clsScene();
                        this.cProject.AddSceneToProjectAndChapter(ref Sc, chapter.ID);
                        nIndex = 1;
                    }
                }
                LibYW7.clsScene NewScene = this.cProject.SceneByChIDAndIndex(chapter.ID, nIndex);
                this.dialogResult = LibLorbetoMac.DialogResult.OK;
                this.BackupTimer.Stop();
                SwitchToScene(NewScene);
            }
            else
                LibLorbetoMac.modGlobals.MsgBox("Unable to save scene. Scene switch cancelled.");
        }
        /// <summary>
        /// Saves and keeps the window open.
        /// </summary>
        partial void cmdSave_Clicked(AppKit.NSButton sender)
        {
            this.StoreSceneAndSaveProject();
        }
        /// <summary>
        /// OK makes ViewWillDisappear skip a second store on close.
        /// </summary>
        partial void cmdSaveAndExit_Clicked(AppKit.NSButton sender)
        {
            if (this.StoreSceneAndSaveProject())
            {
                this.dialogResult = LibLorbetoMac.DialogResult.OK;
                this.CloseEditor();
            }
        }

        /// <summary>
        /// Tag 1 is the "always export" button. Any other tag selects conditional export.
        /// </summary>
        partial void optExportWhen_Clicked (AppKit.NSButton sender)
        {
            if (sender.Tag == 1)
                this.SetupExportWhen(false);
            else
                this.SetupExportWhen(true);
        }

        /// <summary>
        /// Tag 1 selects plot. Any other tag selects subplot.
        /// </summary>
        partial void optImportance_Clicked (AppKit.NSButton sender)
        {
            if (sender.Tag == 1)
                this.SetupPlotOrSubplot(false);
            else
                this.SetupPlotOrSubplot(true);
        }

        /// <summary>
        /// Tag 1 selects action. Any other tag selects reaction.
        /// </summary>
        partial void optSceneType_Clicked (AppKit.NSButton sender)
        {
            if (sender.Tag == 1)
                this.SetupActionOrReaction(false);
            else
                this.SetupActionOrReaction(true);
        }

        /// <summary>
        /// Switches within the current chapter. Choosing the scene that is already loaded (same
        /// 1-based index) does nothing.
        /// </summary>
        partial void cmbScenes_Changed (AppKit.NSComboBox sender)
        { 
            Console.WriteLine("Test 1 2");
            Console.WriteLine(sender.SelectedIndex);
            
            LibYW7.clsChapter chapter = this.cProject.Chapters.ChapterByID(this.Sc.BelongsToChID);
            int Index =  (int) sender.SelectedIndex + 1;
            if (Index != chapter.SceneIndex(this.ScID))
            {
                if (this.StoreSceneAndSaveProject())
                {
                    this.dialogResult = LibLorbetoMac.DialogResult.OK;
                    LibYW7.clsScene NewScene = this.cProject.SceneByChIDAndIndex(chapter.ID, Index);
                    this.BackupTimer.Stop();
                    SwitchToScene(NewScene);
                }
                else
                    LibLorbetoMac.modGlobals.MsgBox("Unable to save scene. Scene switch cancelled.");
            }
        }

        /// <summary>
        /// Switches to the first scene of the chosen chapter. An empty chapter gets a new scene
        /// before the current one is saved. Choosing the current chapter does nothing.
        /// </summary>
        partial void cmbChapters_Changed(AppKit.NSComboBox sender)
        {
            LibYW7.clsChapter chapter = this.cProject.Chapters.ChapterByID(this.Sc.BelongsToChID);
            int Index = (int) sender.SelectedIndex + 1;
            if (this.cProject.ChapterIndex (chapter.ID) != Index)
            {
                chapter = cProject.Chapters.ChapterByIndex(Index);
                if (chapter.SceneCount == 0)
                {
                    var Sc = new LibYW7.clsScene();
                    cProject.AddSceneToProjectAndChapter(ref Sc, chapter.ID);
                }
                LibYW7.clsScene NewScene = this.cProject.Scenes.get_ByID(chapter.SceneIDs.get_ByIndex(1));
                if (this.StoreSceneAndSaveProject())
                {
                    this.dialogResult = LibLorbetoMac.DialogResult.OK;
                    this.BackupTimer.Stop();
                    SwitchToScene(NewScene);
                }
                else
                    LibLorbetoMac.modGlobals.MsgBox("Unable to save scene. Scene switch cancelled.");
            }
        }

        /// <summary>
        /// Adds a record of the type shown by the selected tab. Any other tab does nothing.
        /// </summary>
        [Action("ctxNew:")]
        private void ctxNew(NSObject sender)
        {
            var oSelectedTab = this.tabViewMain.Selected;
            if (oSelectedTab.Equals(this.tabViewChar))
                this.AddNewCharacter(sender);
            else if (oSelectedTab.Equals(this.tabViewItems))
                this.AddNewItem(sender);
            else if (oSelectedTab.Equals(this.tabViewLoc))
                this.AddNewLocation(sender);
        }

        /// <summary>
        /// Any tab other than the three listed does nothing.
        /// </summary>
        [Action("ctxEdit:")]
        private void ctxEdit(NSObject sender)
        {
            var oSelectedTab = this.tabViewMain.Selected;
            // Edits the record selected in the tab's full list, as a double-click does.
            if (oSelectedTab.Equals(this.tabViewChar))
                this.ListChar_DoubleClick(this.ListCharAll, EventArgs.Empty);
            else if (oSelectedTab.Equals(this.tabViewItems))
                this.ListItems_DoubleClick(this.ListItemsAll, EventArgs.Empty);
            else if (oSelectedTab.Equals(this.tabViewLoc))
                this.ListLoc_DoubleClick(this.ListLocationsAll, EventArgs.Empty);
        }
    }
}
