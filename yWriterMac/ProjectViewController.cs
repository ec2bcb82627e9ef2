/*
 * Runs the main project window: it shows a loaded project's chapters, scenes, notes and character,
 * location and item lists, and passes menu commands on to the project object. When the view is
 * about to appear, DisplayProject wires the handlers, binds the table data sources and selects the
 * first chapter, which carries on through DisplaySceneList and DisplayScene into FillPresentLists.
 * The selected chapter and scene are kept as IDs that most handlers read. Table rows count from 0
 * while project collections count from 1, so row i maps to index i + 1. Project events come back
 * through cProject_DidSomething, and every report goes through DoReport.
 */
using AppKit;
using Foundation;
using System;
using System.Text;
using System.Linq;
using System.IO;
using LibLorbetoMac;
using modGlobals = LibLorbetoMac.modGlobals;
using LibLorbeto;
using LibLorbeto.Compat;
using LibLorbeto.SJFile;
using LibLorbeto.RTB;
using LibYW7;

namespace yWriterMac
{
    public partial class ProjectViewController : NSViewController
    {
        /// <summary>
        /// ID of the chapter whose scenes fill ListScenes, or -1 when none is selected; checks
        /// elsewhere test for &gt; 0, so 0 also counts as no chapter.
        /// </summary>
        private int mvarSelectedChapterID = -1;
        /// <summary>
        /// ID of the scene shown in the detail fields, or -1 when none; DisplayScene,
        /// DisplaySceneList and EditSelectedScene all overwrite it.
        /// </summary>
        private int mvarSelectedSceneID = -1;
        private string mvarCurrentSearchString = "";

        /// <summary>
        /// The ForScene sources are rebuilt for every displayed scene by FillPresentLists; the
        /// plain character, location and item sources are built in FillMainLists, and each one is
        /// shared by an All table and a Project table.
        /// </summary>
        public NoteListDataSource NoteListSource;
        /// <summary>
        /// Rebuilt by DisplaySceneList each time a chapter is shown, bound to that chapter's ID.
        /// </summary>
        public SceneListDataSource ScListSource;
        public ChapterListDataSource ChListSource;
        public CharacterListDataSource CharListSource;
        public CharacterListDataSource CharListSourceForScene;
        public LocationListDataSource LocationListSource;
        public LocationListDataSource LocationListSourceForScene;
        public ItemListDataSource ItemListSource;
        public ItemListDataSource ItemListSourceForScene;
        
        /// <summary>
        /// Separate list window, created once in DisplayProject through CreateListForm and reused
        /// or recreated by cProject_ShowCharLocItemList.
        /// </summary>
        private ListWindowController ListWindow;

        /// <summary>
        /// Project being displayed; set by DisplayProject and read by nearly every handler, so none
        /// of them may run before DisplayProject.
        /// </summary>
        private clsProject cProject;

        /// <summary>
        /// True while DisplayScene copies a scene into the fields, so txtGoals_Changed doesn't
        /// write half-filled values back into the scene.
        /// </summary>
        private bool SuppressUpdates;


        public ProjectViewController(IntPtr handle) : base(handle)
        {
        }

        /// <summary>
        /// Reached through View.Window, so it works only once the view is in a window; the `as`
        /// cast gives null if the window has another kind of controller.
        /// </summary>
        ProjectWindowController Parent
        {
            get { return this.View.Window.WindowController as ProjectWindowController; }
        }

        /// <summary>
        /// Same route as Parent, through the window's content view controller; null if that
        /// controller isn't a ViewController.
        /// </summary>
        public ViewController ContentController
        {
            get { return this.View.Window.ContentViewController as ViewController; }
        }

        /// <summary>
        /// Binds the project to the window and returns true, or logs the exception and returns
        /// false; the project must be set first because the list window, data sources and handlers
        /// below all read cProject.
        /// </summary>
        public bool DisplayProject(LibYW7.clsProject ProjectClass)
        {
            try
            {
                cProject = ProjectClass;
                cProject.DidSomething += cProject_DidSomething;
                cProject.ShowCharLocItemListEvent += cProject_ShowCharLocItemList;
                // Builds the list window now, without showing it, so a later
                // ShowCharLocItemListEvent can reuse it instead of creating it.
                CreateListForm(eRecord.eCharacter);
                txtConflict.Changed += txtGoals_Changed;
                txtGoal.Changed += txtGoals_Changed;
                txtOutcome.Changed += txtGoals_Changed;
                cmdSaveNote.Activated += cmdSaveNote_Clicked;
                cmdCancelEditNote.Activated += cmdCancelEditNote_Clicked;
                cmdNewNote.Activated += cmdNewNote_Clicked;
                // Status menu titles come from StatusNames 1 to 5; DisplayScene later checks the
                // item whose number equals the scene's Status.
                mnuStatus1.Title = cLocalVar.StatusNames(1);
                mnuStatus2.Title = cLocalVar.StatusNames(2);
                mnuStatus3.Title = cLocalVar.StatusNames(3);
                mnuStatus4.Title = cLocalVar.StatusNames(4);
                mnuStatus5.Title = cLocalVar.StatusNames(5);
                // One handler per record kind serves the All, Project and Present tables, because
                // each handler reads the clicked table's own data source and so finds the right
                // collection.
                ListCharProject.DoubleClick += ListChar_DoubleClick;
                ListCharAll.DoubleClick += ListChar_DoubleClick;
                ListCharPresent.DoubleClick += ListChar_DoubleClick;
                ListItemProject.DoubleClick += ListItem_DoubleClick;
                ListItemAll.DoubleClick += ListItem_DoubleClick;
                ListItemPresent.DoubleClick += ListItem_DoubleClick;
                ListLocProject.DoubleClick += ListLoc_DoubleClick;
                ListLocationAll.DoubleClick += ListLoc_DoubleClick;
                ListLocationPresent.DoubleClick += ListLoc_DoubleClick;

                ChListSource = new ChapterListDataSource(cProject);
                ListChapters.DataSource = ChListSource;
                ListChapters.Delegate = new ChapterListDelegate(ChListSource);
                // Drag registration has its own try, so a failure here is only logged and the rest
                // of the setup still runs.
                try
                {
                    ListChapters.RegisterForDraggedTypes(new string[] { ChListSource.SceneDropType, ChListSource.ChapterDropType });
                }
                catch (Exception ex)
                {
                    modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
                }

                View.Window.Title = cProject.Title;
                // Row 0 of the chapter table is ChapterByIndex(1), so selecting the first row and
                // taking that chapter's ID keep the table and mvarSelectedChapterID in step.
                if (ListChapters.RowCount > 0)
                {
                    ListChapters.SelectRow(0, false);
                    mvarSelectedChapterID = cProject.Chapters.ChapterByIndex(1).ID;
                    DisplaySceneList(mvarSelectedChapterID);
                }
                else
                {
                    mvarSelectedChapterID = -1;
                }

                // Notes and the character, location and item tables are filled last; FillMainLists
                // logs its own failures, so it doesn't turn the return value to false.
                FillMainLists();

                return true;
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                return false;
            }

        }

        /// <summary>
        /// txtNoteEntry.Tag holds the ID of the note in the editor, or -1 for a new or absent note;
        /// an existing note is reloaded from the selected row, which discards the edits, while a
        /// new one is simply cleared.
        /// </summary>
        private void cmdCancelEditNote_Clicked(object sender, EventArgs e)
        {
            int ID = (int)txtNoteEntry.Tag;
            if (ID != -1)
            {
                DisplaySelectedNote();
            }
            else
            {
                txtNoteEntry.StringValue = "";
                txtNoteBody.StringValue = "";
            }
            // DisplaySelectedNote turns the buttons back on and puts the ID into the tag, so these
            // lines put the editor back to read-only with no note bound.
            cmdCancelEditNote.Enabled = false;
            cmdSaveNote.Enabled = false;
            txtNoteBody.Enabled = false;
            txtNoteEntry.Tag = -1;
        }

        /// <summary>
        /// An ID of 0 or below creates a note through AddNote(ref N); any other ID updates the
        /// stored note in place. Both paths copy the title and body and then lock the editor.
        /// </summary>
        private void cmdSaveNote_Clicked(object sender, EventArgs e)
        {
            int ID = (int)txtNoteEntry.Tag;
            clsNote N;
            if (ID <= 0)
            {
                N = new clsNote();
                N.DescText = txtNoteBody.StringValue;
                N.Title = txtNoteEntry.StringValue;
                cProject.Notes.AddNote(ref N);
            }
            else
            {
                N = cProject.Notes.get_ByID(ID);
                N.DescText = txtNoteBody.StringValue;
                N.Title = txtNoteEntry.StringValue;
            }
            // Raised for both new and updated notes, after the text has been copied in.
            N.TriggerSaveEvent();
            cmdCancelEditNote.Enabled = false;
            cmdSaveNote.Enabled = false;
            txtNoteBody.Enabled = false;
        }

        /// <summary>
        /// If a note is open, its current text is written back and saved before the editor is
        /// cleared, so switching to a new note keeps those edits; the tag of -1 then marks the
        /// entry as new for cmdSaveNote_Clicked.
        /// </summary>
        private void cmdNewNote_Clicked(object sender, EventArgs e)
        {
            int ID = (int)txtNoteEntry.Tag;
            if (ID != -1)
            {
                clsNote N = cProject.Notes.get_ByID(ID);
                N.DescText = txtNoteBody.StringValue;
                N.Title = txtNoteEntry.StringValue;
                N.TriggerSaveEvent();
            }
            txtNoteEntry.Tag = -1;
            txtNoteBody.StringValue = "";
            txtNoteEntry.StringValue = "";
            cmdSaveNote.Enabled = true;
            cmdCancelEditNote.Enabled = true;
            txtNoteBody.Enabled = true;
        }

        private void ListNotes_ClickedRow(object sender, EventArgs e)
        {
            DisplaySelectedNote();
        }

        private void DisplaySelectedNote()
        {
            // SelectedRow is -1 when nothing is selected, which leaves the editor untouched apart
            // from the tag; row 0 maps to get_ByIndex(1).
            int RequestedNoteIndex = (int)ListNotes.SelectedRow;
            if (RequestedNoteIndex >= 0)
            {
                clsNote N = cProject.Notes.get_ByIndex(RequestedNoteIndex + 1);
                txtNoteEntry.StringValue = N.Title;
                txtNoteBody.StringValue = N.DescText;
                txtNoteEntry.Tag = N.ID;
                cmdSaveNote.Enabled = true;
                cmdCancelEditNote.Enabled = true;
                txtNoteBody.Enabled = true;
            }
            else
            {
                txtNoteEntry.Tag = -1;
            }
        }

        /// <summary>
        /// With no selection, SelectedRow is -1, so ClickedRow becomes 0 and nothing happens; a
        /// double-click on row 2 gives index 3, and that record's ID is handed to the project's
        /// edit method.
        /// </summary>
        private void ListLoc_DoubleClick(object sender, EventArgs e)
        {
            NSTableView Table = (NSTableView)sender;
            int ClickedRow = (int)Table.SelectedRow + 1;
            if (ClickedRow > 0)
            {
                int ID = ((Table.DataSource as LocationListDataSource).Locations.get_ByIndex(ClickedRow).ID);
                cProject.EditLoc(ID);
            }
        }

        private void ListItem_DoubleClick(object sender, EventArgs e)
        {
            NSTableView Table = (NSTableView)sender;
            int ClickedRow = (int)Table.SelectedRow + 1;
            if (ClickedRow > 0)
            {
                int ID = (Table.DataSource as ItemListDataSource).Items.get_ByIndex(ClickedRow).ID;
                cProject.EditItem(ID);
            }
        }

        private void ListChar_DoubleClick(object sender, EventArgs e)
        {
            NSTableView Table = (NSTableView)sender;
            int ClickedRow = (int)Table.SelectedRow + 1;
            if (ClickedRow > 0)
            {
                int ID = (Table.DataSource as CharacterListDataSource).Characters.get_ByIndex(ClickedRow).ID;
                cProject.EditChar(ID);
            }
        }

        /// <summary>
        /// Rebuilds the scene table's data source and delegate for the given chapter, registers
        /// scene drops and shows the first scene; returns false after logging if anything throws,
        /// for example when the chapter lookup fails.
        /// </summary>
        public bool DisplaySceneList(int ChID)
        {
            try
            {
                clsChapter ChSelected = cProject.get_ChapterByID(ChID);
                ScListSource = new SceneListDataSource(cProject, ChSelected.ID);
                ListScenes.DataSource = ScListSource;
                ListScenes.Delegate = new SceneListDelegate(ScListSource, cProject, ChSelected.ID);
                ListScenes.RegisterForDraggedTypes(new string[] { ScListSource.SceneDropType });

                // Row 0 corresponds to the chapter's first scene ID, SceneIDs.get_ByIndex(1); an
                // empty chapter leaves the detail fields as they were but clears the selected
                // scene ID to -1.
                if (ListScenes.RowCount > 0)
                {
                    ListScenes.SelectRow(0, false);
                    mvarSelectedSceneID = ChSelected.SceneIDs.get_ByIndex(1);
                    DisplayScene(cProject.get_SceneByID(mvarSelectedSceneID));
                }
                else
                {
                    mvarSelectedSceneID = -1;
                }
                return true;

            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                return false;
            }
        }

        /// <summary>
        /// Returns a new empty clsChapter instead of doing a lookup when no chapter is selected,
        /// and also after a failed lookup, so callers can read ID or SceneCount without a null
        /// check.
        /// </summary>
        public clsChapter CurrentChapter()
        {
            try
            {
                if (mvarSelectedChapterID > 0)
                    return cProject.get_ChapterByID(mvarSelectedChapterID);
                else
                    return new clsChapter();
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                return new clsChapter();
            }
        }

        /// <summary>
        /// Same pattern as CurrentChapter but without exception handling, so a failed lookup
        /// reaches the caller.
        /// </summary>
        private clsScene CurrentScene()
        {
            if (mvarSelectedSceneID > 0)
                return cProject.get_SceneByID(mvarSelectedSceneID);
            else
                return new clsScene();
        }


        /// <summary>
        /// Handler for the project's DidSomething event: every table is reloaded first, and only
        /// then is the detail view rebuilt, and only when the changed chapter or scene is the one
        /// currently selected.
        /// </summary>
        public void cProject_DidSomething(eDidWhat DidWhat, eRecord ToWhat, int ID)
        {
            RefreshLists(ToWhat);
            try
            {
                if (ToWhat == eRecord.eChapter)
                {
                    // Rebuilding the scene list also selects and shows that chapter's first scene
                    // again.
                    if (ID == mvarSelectedChapterID)
                        DisplaySceneList(mvarSelectedChapterID);
                }

                if (ToWhat == eRecord.eScene)
                {
                    if (ID == mvarSelectedSceneID)
                        DisplayScene(CurrentScene());
                }

                if (ToWhat == eRecord.eNote)
                {
                    RefreshList(ListNotes);
                }

                // Only the Changed action requests a save; other actions just refresh the display.
                if (DidWhat == eDidWhat.Changed)
                {
                    cProject.RequestSave();
                }
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }

        }

        /// <summary>
        /// Gives the three Present tables new data sources built around this scene, so they list
        /// only what the scene holds; called from DisplayScene and RefreshLists, and each drag
        /// registration is guarded on its own.
        /// </summary>
        private void FillPresentLists(clsScene Sc)
        {
            CharListSourceForScene = new CharacterListDataSource(cProject, Sc);
            ListCharPresent.DataSource = CharListSourceForScene;
            ListCharPresent.Delegate = new CharacterListDelegate(CharListSourceForScene);
            try
            {
                ListCharPresent.RegisterForDraggedTypes(new string[] { CharListSourceForScene.CharDropType });
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }

            ItemListSourceForScene = new ItemListDataSource(cProject, Sc);
            ListItemPresent.DataSource = ItemListSourceForScene;
            ListItemPresent.Delegate = new ItemListDelegate(ItemListSourceForScene);
            try
            {
                ListItemPresent.RegisterForDraggedTypes(new string[] { ItemListSourceForScene.ItemDropType });
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }

            LocationListSourceForScene = new LocationListDataSource(cProject, Sc);
            ListLocationPresent.DataSource = LocationListSourceForScene;
            ListLocationPresent.Delegate = new LocationListDelegate(LocationListSourceForScene);
            try
            {
                ListLocationPresent.RegisterForDraggedTypes(new string[] { LocationListSourceForScene.LocationDropType });
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }

        }

        /// <summary>
        /// Each block has its own try, so one failing table setup is logged and the rest are still
        /// built.
        /// </summary>
        private void FillMainLists()
        {
            try
            {
                NoteListSource = new NoteListDataSource(cProject);
                ListNotes.DataSource = NoteListSource;
                ListNotes.Delegate = new NoteListDelegate(NoteListSource);
                (ListNotes.Delegate as NoteListDelegate).SelectionChanged += ListNotes_ClickedRow;
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }

            //character lists
            try
            {
                // ListCharAll and ListCharProject share one data source but get separate
                // delegates; only ListCharAll is registered for character drops.
                CharListSource = new CharacterListDataSource(cProject);
                ListCharAll.DataSource = CharListSource;
                ListCharAll.Delegate = new CharacterListDelegate(CharListSource);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            try
            {
                ListCharProject.DataSource = CharListSource;
                ListCharProject.Delegate = new CharacterListDelegate(CharListSource);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            try
            {
                ListCharAll.RegisterForDraggedTypes(new string[] { CharListSource.CharDropType });
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }

            //item lists
            try
            {
                // Same arrangement as the character lists: one source for the All and Project
                // tables, and drops registered on ListItemAll only.
                ItemListSource = new ItemListDataSource(cProject);
                ListItemAll.DataSource = ItemListSource;
                ListItemAll.Delegate = new ItemListDelegate(ItemListSource);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            try
            {
                ListItemProject.DataSource = ItemListSource;
                ListItemProject.Delegate = new ItemListDelegate(ItemListSource);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            try
            {
                ListItemAll.RegisterForDraggedTypes(new string[] { ItemListSource.ItemDropType });
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }

            //location lists
            try
            {
                // Same arrangement again for locations, with drops registered on ListLocationAll
                // only.
                LocationListSource = new LocationListDataSource(cProject);
                ListLocationAll.DataSource = LocationListSource;
                ListLocationAll.Delegate = new LocationListDelegate(LocationListSource);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            try
            {
                ListLocProject.DataSource = LocationListSource;
                ListLocProject.Delegate = new LocationListDelegate(LocationListSource);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            try
            {
                ListLocationAll.RegisterForDraggedTypes(new string[] { LocationListSource.LocationDropType });
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }

        }


        /// <summary>
        /// The chapter table is reloaded only for chapter changes; every other table is reloaded on
        /// any change.
        /// </summary>
        private void RefreshLists(eRecord UpdatedWhat)
        {
            try
            {
                if (UpdatedWhat == eRecord.eChapter)
                    RefreshList(ListChapters);

                RefreshList(ListScenes);

                RefreshList(ListCharAll);
                RefreshList(ListItemAll);
                RefreshList(ListLocationAll);
                RefreshList(ListCharPresent);
                RefreshList(ListItemPresent);
                RefreshList(ListLocationPresent);
                RefreshList(ListCharProject);
                RefreshList(ListLocProject);
                RefreshList(ListItemProject);
                RefreshList(ListNotes);
                // The Present tables are then rebuilt rather than only reloaded, so they follow
                // the current scene; with no scene selected, CurrentScene gives an empty clsScene.
                FillPresentLists(CurrentScene());
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }

        /// <summary>
        /// Makes every scene recount its words, then has the project total them, and reloads the
        /// chapter table so it shows the recomputed values.
        /// </summary>
        public void ForceWordCount()
        {
            int Wordcount;
            foreach (clsScene Sc in cProject.Scenes)
            {
                Wordcount = Sc.ForceWordcount();
            }
            Wordcount = cProject.Wordcount();
            RefreshList(ListChapters);
        }

        /// <summary>
        /// Remembers the selected row position, reloads and selects that position again; it is a
        /// position, not an ID, so if rows moved a different record ends up selected. Failures are
        /// logged so callers carry on.
        /// </summary>
        private void RefreshList(NSTableView Table)
        {
            try
            {
                nint SelectedRow = Table.SelectedRow;
                Table.ReloadData();
                Table.SelectRow(SelectedRow, false);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }

        /// <summary>
        /// If the list window has been closed and its Window is null, a new controller is built for
        /// the requested list; otherwise the open one switches lists. Either way the window is then
        /// drawn and brought to the front.
        /// </summary>
        void cProject_ShowCharLocItemList(eRecord ShowList)
        {
            try
            {
                if (ListWindow.Window == null)
                    CreateListForm(ShowList);
                else
                    (ListWindow.ContentViewController as ListViewController).ShowList(ShowList);

                ListWindow.Window.DisplayIfNeeded();
                ListWindow.Window.MakeKeyAndOrderFront(this);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }

        /// <summary>
        /// Looks the controller up by storyboard and identifier, initialises its view with the
        /// project and the list to show, and sends its print requests to Handle_PrintList; each
        /// call replaces ListWindow.
        /// </summary>
        private void CreateListForm(eRecord ShowList)
        {
            ListWindow = modGlobals.GetWindowController("frmList", "ListWindow") as ListWindowController;
            ListViewController LView = ListWindow.ContentViewController as ListViewController;
            LView.Init(cProject, ShowList);
            LView.PrintList += Handle_PrintList;
        }

        /// <summary>
        /// The sender is the record type itself, boxed; only characters, locations and items lead
        /// to a report, with default options and no chapter picker, and any other type is ignored.
        /// </summary>
        void Handle_PrintList(object sender, EventArgs e)
        {
            eRecord RecType = (eRecord)sender;
            switch (RecType)
            {
                case eRecord.eCharacter:
                    clsPrintCharList cPrintChar = new clsPrintCharList();
                    DoReport(cPrintChar, new clsPickOpts());
                    break;
                case eRecord.eLocation:
                    clsPrintLocationList cPrintLoc = new clsPrintLocationList();
                    DoReport(cPrintLoc, new clsPickOpts());
                    break;
                case eRecord.eItem:
                    clsPrintItemList cPrintItem = new clsPrintItemList();
                    DoReport(cPrintItem, new clsPickOpts());
                    break;
            }
        }

        /// <summary>
        /// The menu item's Tag is used as the status filter, so each status item needs its status
        /// number as its tag.
        /// </summary>
        [Action("mnuPrintOnStatus:")]
        public void PrintOnStatus_Clicked(NSMenuItem sender)
        {
            int Status = (int)sender.Tag;
            clsPrintWorkSchedule cSchedule = new clsPrintWorkSchedule();
            clsPickOpts Opt = new clsPickOpts();
            Opt.OnlyThisStatus = Status;
            DoReport(cSchedule, Opt);
        }

        /// <summary>
        /// Tag and VP filters are enabled, and passing true makes DoReport show the chapter picker
        /// first.
        /// </summary>
        [Action("mnuPrintSummary:")]
        public void PrintSummary_Clicked(NSMenuItem sender)
        {
            clsPrintSummary cSummary = new clsPrintSummary();
            clsPickOpts Opt = new clsPickOpts();
            Opt.EnableTagFilter = true;
            Opt.EnableVPFilter = true;
            DoReport(cSummary, Opt, true);
        }

        [Action("mnuPrintSynopsis:")]
        public void PrintSynopsis_Clicked(NSMenuItem sender)
        {
            clsPrintBriefSynopsis cSynopsis = new clsPrintBriefSynopsis();
            clsPickOpts Opt = new clsPickOpts();
            Opt.EnableTagFilter = true;
            Opt.EnableVPFilter = true;
            DoReport(cSynopsis, Opt, true);
        }

        [Action("mnuPrintFullSynopsis:")]
        public void PrintFullSynopsis_Clicked(NSMenuItem sender)
        {
            clsPrintFullSynopsis cSynopsis = new clsPrintFullSynopsis();
            clsPickOpts Opt = new clsPickOpts();
            Opt.EnableTagFilter = true;
            Opt.EnableVPFilter = true;
            DoReport(cSynopsis, Opt, true);
        }

        /// <summary>
        /// Needs a positive word target and both dates set; a default DateTime has year 1, so an
        /// unset date fails the Year &gt; 1 test and the user gets the message instead.
        /// </summary>
        [Action("mnuDailyWritingTarget:")]
        public void DailyWritingTarget_Clicked(NSMenuItem sender)
        {
            bool CanPrint = false;
            if (cProject.WordTarget > 0)
            {
                if (cProject.WordTargetEndDate.Year > 1)
                {
                    if (cProject.WordTargetStartDate.Year > 1)
                    {
                        clsPrintDailyWritingTarget cTarget = new clsPrintDailyWritingTarget();
                        DoReport(cTarget, new clsPickOpts());
                        CanPrint = true;
                    }
                }
            }
            if (!CanPrint)
            {
                modGlobals.MsgBox("To use this report, you must set up the Daily Word Count Target.");
            }
        }

        [Action("mnuOneDayWritingWorksheet:")]
        public void OneDayWritingWorksheet_Clicked(NSMenuItem sender)
        {
            clsPrintOneDayWorksheet cWs = new clsPrintOneDayWorksheet();
            clsPickOpts Ops = new clsPickOpts();
            // An empty or non-numeric answer to either prompt ends the command without a message.
            string RawVal = modGlobals.InputBox("How many words do you want to write today?", "Words to write today", "3000");
            if (RawVal.Length > 0 && CompatStd.IsNumeric(RawVal))
            {
                string RawPerHour = modGlobals.InputBox("How many words per hour?", "Words per hour", "500");
                if (RawPerHour.Length > 0 && CompatStd.IsNumeric(RawPerHour))
                {
                    Ops.PerHour = (int)CompatStd.Val(RawPerHour);
                    Ops.TotalWords = (int)CompatStd.Val(RawVal);
                    // PerHour of 0 is caught before the division because || stops early. 3000
                    // words at 500 an hour is 6 hours and passes; 13000 at 500 is 26 and is
                    // refused; integer division lets 12499 at 500 through as 24.
                    if (Ops.PerHour <= 0 || (Ops.TotalWords / Ops.PerHour) > 24)
                    {
                        modGlobals.MsgBox("Words per hour x 24 is less than the words you specified in one day. Please increase words per hour or decrease the total word count.");
                        return;
                    }
                    try
                    {
                        // The suggested start is the current hour with minutes and seconds zeroed,
                        // so 14:37 is offered as 14:00; if the time dialog throws, the error is
                        // logged and the report still runs without a StartTime set here.
                        Ops.StartTime = cGetTime.GetTime(new System.DateTime(CompatStd.Now.Year, CompatStd.Now.Month, CompatStd.Now.Day, CompatStd.Now.Hour, 0, 0), false, "Starting Time");
                    }
                    catch (Exception e)
                    {
                        modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                    }
                    DoReport(cWs, Ops);
                }
            }
        }

        [Action("mnuSetReportWidth:")]
        public void SetReportWidth_Clicked(NSMenuItem sender)
        {
            // Defaults to 790 when the setting is absent.
            int CurrentWidth = modGlobals.cSettings.sGet("ReportWidth", 790);
            int Val = 0;
            try
            {
                // Convert.ToInt16 throws on text that isn't a number or lies outside -32768 to
                // 32767, which is logged; a number outside 600 to 1800, such as 500, is dropped
                // without a message.
                Val = Convert.ToInt16(modGlobals.InputBox("Enter the new report width in pixels. Min 600, max 1800, default 790.", "Report Width", CurrentWidth.ToString()));
                if (Val >= 600 && Val <= 1800)
                {
                    modGlobals.cSettings.sSet("ReportWidth", Val);
                }
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }

        }

        /// <summary>
        /// Shared path for every report: options get a temporary output file, an optional chapter
        /// picker runs, and the report is printed with progress shown in the window. Any failure is
        /// logged and shown to the user.
        /// </summary>
        private void DoReport(LibYW7.IReport cReport, clsPickOpts cOpt, bool RequestChapters = false)
        {
            try
            {
                // GetTempFileName creates an empty file and returns its path; adding ".html"
                // yields a different path, which the report receives as ReportFile.
                string TempFile = Path.GetTempFileName() + ".html";
                cOpt.ReportFile = TempFile;
                if (RequestChapters)
                {
                    PickChaptersWindowController PickChaptersCtrl = modGlobals.GetWindowController("frmPickChapters", "PickChapters") as PickChaptersWindowController;
                    PickChaptersViewController PickChapView = PickChaptersCtrl.ContentViewController as PickChaptersViewController;
                    // LoadView loads the picker's view so its outlets exist before Init fills them
                    // from the project and options.
                    PickChapView.LoadView();
                    PickChapView.Init(cProject, cOpt);
                    // RunModalForWindow blocks until the modal session ends; any result other than
                    // OK cancels the report before it starts.
                    NSApplication.SharedApplication.RunModalForWindow(PickChaptersCtrl.Window);
                    if (PickChapView.dialogResult != DialogResult.OK)
                        return;

                }
                // The progress handler is attached only while Print runs, and PrintProgress writes
                // each message to tssPrintProgress.
                cReport.PrintProgress += PrintProgress;
                cReport.Print(cProject, cOpt);
                cReport.PrintProgress -= PrintProgress;
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }
        }

        void PrintProgress(string ProgressString)
        {
            tssPrintProgress.StringValue = ProgressString;
        }

        /// <summary>
        /// The update is queued on the main thread, so this may be called from any thread; AppKit
        /// controls must be changed on the main thread.
        /// </summary>
        public void UpdateStatus(string Message)
        {
            this.BeginInvokeOnMainThread(() =>
            {
                try
                {
                    tssStatus.StringValue = Message;
                }
                catch (Exception e)
                {
                    modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                }
            });

        }

        /// <summary>
        /// Copies a scene into the detail fields and Present tables and marks it as the selected
        /// scene; SuppressUpdates is held for the whole fill so the Changed handlers don't write
        /// back.
        /// </summary>
        public void DisplayScene(clsScene Sc)
        {
            SuppressUpdates = true;
            Console.WriteLine("Displaying data for scene ID " + Sc.ID.ToString());
            Console.WriteLine(Sc.Title);
            mvarSelectedSceneID = Sc.ID;
            // All five status items are cleared first and then only the one matching Sc.Status is
            // checked; a status outside 1 to 5 leaves all five cleared.
            mnuStatus1.State = NSCellStateValue.Off;
            mnuStatus2.State = NSCellStateValue.Off;
            mnuStatus3.State = NSCellStateValue.Off;
            mnuStatus4.State = NSCellStateValue.Off;
            mnuStatus5.State = NSCellStateValue.Off;

            try
            {
                // Rich text is switched on before the RTF is loaded; a failure is logged and the
                // remaining fields are still filled.
                txtContent.RichText = true;
                txtContent.SetRTFFromMarkup(Sc.Markup);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            txtDesc.RichText = false;
            txtDesc.Value = Sc.DescText;
            txtTitle.StringValue = Sc.Title;
            // The title is shown but not editable from this view.
            txtTitle.Editable = false;
            txtGoal.StringValue = Sc.Goal;
            txtOutcome.StringValue = Sc.Outcome;
            txtConflict.StringValue = Sc.Conflict;
            FillPresentLists(Sc);

            switch (Sc.Status)
            {
                case 1:
                    mnuStatus1.State = NSCellStateValue.On;
                    break;
                case 2:
                    mnuStatus2.State = NSCellStateValue.On;
                    break;
                case 3:
                    mnuStatus3.State = NSCellStateValue.On;
                    break;
                case 4:
                    mnuStatus4.State = NSCellStateValue.On;
                    break;
                case 5:
                    mnuStatus5.State = NSCellStateValue.On;
                    break;
            }
            SuppressUpdates = false;
        }

        [Action("AddNewScene:")]
        void AddNewScene(NSObject sender)
        {
            TryAndAddScene();
        }

        /// <summary>
        /// Needs a selected chapter. An answer of "5" adds five scenes, "0" or "11" gives the range
        /// message, "abc" makes ToInt16 throw and its message is shown, and an empty answer does
        /// nothing.
        /// </summary>
        [Action("AddMultipleScenes:")]
        public void AddMultipleScenes(NSObject sender)
        {
            if (mvarSelectedChapterID > 0)
            {
                string Val = modGlobals.InputBox("How many to add?", "Add multiple scenes", "5");
                try
                {
                    if (Val.Length > 0)
                    {
                        int NumToAdd = Convert.ToInt16(Val);
                        if (NumToAdd > 0 && NumToAdd <= 10)
                        {
                            cProject.AddMultipleScenesToChapter(mvarSelectedChapterID, NumToAdd);
                        }
                        else
                        {
                            modGlobals.MsgBox("You can only add 1 to 10 scenes at a time.");
                        }
                    }
                }
                catch (Exception e)
                {
                    modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                    modGlobals.MsgBox(e.Message);
                }
            }
        }

        [Action("mnuAddScene:")]
        void mnuAddScene_Clicked(NSMenuItem sender)
        {
            TryAndAddScene();
        }

        /// <summary>
        /// Shared by the goal, outcome and conflict fields: any change copies all three into the
        /// selected scene and tells the project the scene changed. With no scene selected,
        /// CurrentScene returns a new clsScene, so the values land on a throwaway object.
        /// </summary>
        private void txtGoals_Changed(object sender, EventArgs e)
        {
            try
            {
                if (!SuppressUpdates)
                {
                    CurrentScene().Goal = this.txtGoal.StringValue;
                    CurrentScene().Outcome = this.txtOutcome.StringValue;
                    CurrentScene().Conflict = this.txtConflict.StringValue;
                    cProject.NotifyChanged(eRecord.eScene, mvarSelectedSceneID);
                }
            }
            catch (Exception ex)
            {
                modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }

        /// <summary>
        /// Adds a scene to the selected chapter and opens it for editing at once; with no chapter
        /// selected, the user is asked to pick one.
        /// </summary>
        private void TryAndAddScene()
        {
            try
            {
                int SelChapterID = mvarSelectedChapterID;
                if (SelChapterID <= 0)
                {
                    modGlobals.MsgBox("Select a chapter first");
                }
                else
                {
                    int NewSceneID = cProject.AddNewScene(SelChapterID);
                    cProject.EditScene(NewSceneID);
                }

            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }

        /// <summary>
        /// The row is turned into a 1-based index and checked against ChapterCount; no selection
        /// gives 0, which fails the check, so a new empty clsChapter is returned instead.
        /// </summary>
        clsChapter ChFromSelectedRow(NSTableView sender)
        {
            try
            {
                int Rownum = (int)sender.SelectedRow + 1;
                clsChapter CurrentChapter;
                if (Rownum > 0 && Rownum <= cProject.ChapterCount)
                    CurrentChapter = cProject.Chapters.ChapterByIndex(Rownum);
                else
                    CurrentChapter = new clsChapter();

                return CurrentChapter;

            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                return new clsChapter();
            }
        }

        /// <summary>
        /// Bounds come from the current chapter's SceneCount, and the scene is fetched by chapter
        /// ID and position, so the scene table must be showing mvarSelectedChapterID.
        /// </summary>
        clsScene ScFromSelectedRow(NSTableView sender)
        {
            try
            {
                int Rownum = (int)sender.SelectedRow + 1;
                Console.WriteLine("Currently selected scene " + Rownum.ToString());
                clsScene CurrentScene;
                if (Rownum > 0 && Rownum <= this.CurrentChapter().SceneCount)
                    CurrentScene = cProject.SceneByChIDAndIndex(mvarSelectedChapterID, Rownum);
                else
                    CurrentScene = new clsScene();

                return CurrentScene;

            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                return new clsScene();
            }
        }
               

        /// <summary>
        /// Sets the type on each selected chapter through SetChapterTypeWithScenes and reloads the
        /// table once after the loop.
        /// </summary>
        private void SetSelectedChapterType(ChapterOrSceneType DesiredType)
        {
            for (nint i = 0; i < ListChapters.RowCount; i++)
            {
                if (ListChapters.IsRowSelected(i))
                {
                    int ChID = cProject.Chapters.ChapterByIndex((int)i + 1).ID;
                    cProject.SetChapterTypeWithScenes(ChID, DesiredType);
                }
            }
            ListChapters.ReloadData();
            
        }

        [Action("mnuExportChapterForProofing:")]
        public void ExportChaptersForProofing(NSObject sender)
        {
            try
            {
                bool IncludeHidden = false;
                // Without a selection the user is told and nothing is exported.
                if (ListChapters.SelectedRows.Count == 0)
                {
                    modGlobals.MsgBox("Please select one or more chapters.");
                    return;
                }
                if (modGlobals.MsgBox("Include unused scenes and chapters?", "", MsgBoxStyle.YesNo) == MsgBoxResult.Yes)
                {
                    IncludeHidden = true;
                }
                StringBuilder sourceString = new StringBuilder();
                // Chapters are appended in table order, whatever order they were selected in.
                for (nint i = 0; i < ListChapters.RowCount; i++)
                {
                    if (ListChapters.IsRowSelected(i))
                    {
                        int ChID = cProject.Chapters.ChapterByIndex((int)i + 1).ID;
                        sourceString.Append(modProofing.ChapterProofAsMarkup(cProject, ChID, IncludeHidden));
                    }
                }
                // The RTF uses the editor font name and size from settings, or the defaults when
                // they are unset.
                string FontStr = modGlobals.cSettings.sGet("EditorFontName", cLocalVar.DEFAULT_EDITOR_FONT);
                Single FontSize = modGlobals.cSettings.sGet("EditorFontSize", cLocalVar.DEFAULT_EDITOR_FONT_SIZE);
                string OutputFile = cFileSel.GetNewFilename("Specify the output filename", cProject.ExportFolder, "Exported Chapters.rtf", "*.rtf", false);
                // An empty name from the save dialog means it was cancelled and nothing is
                // written.
                if (OutputFile.Length > 0)
                {
                    modGlobals.cFile.WriteAsciiForced(OutputFile, modGlobals.cRTF.MarkupToRTF(sourceString.ToString(), new LibLorbeto.RTB.Font(FontStr, FontSize)));
                    modGlobals.MsgBox("Exported " + this.ListChapters.SelectedRowCount.ToString() + " chapter(s)");
                    // Opens the folder holding the exported file, not the file itself.
                    modGlobals.cFile.RunFile(modGlobals.cFile.PathOnly(OutputFile));
                }
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }
        }


        [Action("mnuImportProofedChapters:")]
        public void ImportProofedChapters(NSObject sender)
        {
            // Answering No stops before any file is chosen.
            if (modGlobals.MsgBox("When importing chapters, it's essential they were exported from the same project. Continue?", "Continue with import?", MsgBoxStyle.YesNo) == MsgBoxResult.No)
                return;

            try
            {
                string File = cFileSel.GetExistingFilename(cProject.ExportFolder, "Exported Chapters.rtf", "Choose your chapter proofing file", "*.rtf");
                int ScenesUpdated = 0;
                if (File.Length > 0)
                {
                    string FileContent = modGlobals.cFile.ReadAsciiForcedF(File);
                    // The file text is run through the rich text conversion before
                    // ExtractProofedChapters reads it; the count it returns is reported only when
                    // above zero.
                    FileContent = modGlobals.cRTF.PassThroughRichTextBox(FileContent);
                    ScenesUpdated = modProofing.ExtractProofedChapters(cProject, FileContent);
                    if (ScenesUpdated > 0)
                    {
                        modGlobals.MsgBox("Imported content for " + ScenesUpdated.ToString() + " scenes.");
                    }
                }

            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }
        }

        [Action("mnuInsertScene:")]
        public void mnuInsertScene(NSObject sender)
        {
            // Insert passes the selected scene as the second argument and 0 as the third;
            // mnuAppendScene swaps them.
            Parent.CreateNewScene(this.mvarSelectedChapterID, mvarSelectedSceneID, 0);
        }

        [Action("mnuAppendScene:")]
        public void mnuAppendScene(NSObject sender)
        {
            Parent.CreateNewScene(this.mvarSelectedChapterID, 0, mvarSelectedSceneID);
        }

        [Action("mnuDailyProgressLog:")]
        public void DailyProgressLog(NSObject sender)
        {
            // The progress form is filled from the project and shown modally, so this call returns
            // only after it closes.
            NSWindowController sheetController = modGlobals.GetWindowController("DailyProgress");
            DailyProgressViewController detailViewController = sheetController.ContentViewController as DailyProgressViewController;
            detailViewController.FillForm(cProject);
            NSApplication.SharedApplication.RunModalForWindow(sheetController.Window);
        }


        [Action("mnuToggleChapterOther:")]
        public void mnuToggleChapterOther(NSObject sender)
        {
            for (nint i = 0; i < ListChapters.RowCount; i++)
            {
                if (ListChapters.IsRowSelected(i))
                {
                    clsChapter ch = cProject.Chapters.ChapterByIndex((int)i + 1);
                    if (ch.Type == ChapterOrSceneType.Note)
                        ch.Type = ChapterOrSceneType.Normal;
                    else
                        ch.Type = ChapterOrSceneType.Note;
                }
            }
            ListChapters.ReloadData();
        }

        [Action("mnuToggleSceneUsedUnused:")]
        public void mnuToggleSceneUsedUnused(NSObject sender)
        {
            // Flips Unused on each selected scene of the current chapter; nothing happens unless
            // that chapter's ID is positive.
            clsChapter CurrCh = this.CurrentChapter();
            if (CurrCh.ID > 0)
            {
                for (nint i = 0; i < ListScenes.RowCount; i++)
                {
                    if (ListScenes.IsRowSelected(i))
                    {
                        clsScene sc = cProject.SceneByChIDAndIndex(CurrCh.ID, (int)i + 1);
                        sc.Unused = !sc.Unused;
                    }
                }
                ListScenes.ReloadData();
            }
        }

        [Action("RemoveSelectedChapter:")]
        public void mnuRemoveSelectedChapters_Clicked(NSObject sender)
        {
            if (modGlobals.MsgBox("Remove selected chapter(s)", "Remove Chapters?", MsgBoxStyle.YesNo) == MsgBoxResult.Yes)
            {
                // A critical save, which backs the project up first, runs before anything is
                // removed.
                this.SaveProject(true);
                clsCollection<int> ToRemove = new clsCollection<int>();
                // IDs are gathered before any removal because removing by position would shift the
                // rows behind it: with rows 1 and 2 selected, removing index 1 first would move
                // the second chapter to index 1.
                for (nint i = 0; i < ListChapters.RowCount; i++)
                {
                    if (ListChapters.IsRowSelected(i))
                    {
                        int ID = cProject.Chapters.ChapterByIndex((int)i + 1).ID;
                        ToRemove.Add(ID);
                    }
                }
                for (int i = 1; i <= ToRemove.Count(); i++)
                {
                    cProject.RemoveChapterANDScenesByID(ToRemove.get_ByIndex(i));
                }

                ListChapters.ReloadData();
                // When chapters remain, the first one is selected and its scenes are shown.
                if (ListChapters.RowCount > 0)
                {
                    ListChapters.SelectRow(0, false);
                    mvarSelectedChapterID = cProject.Chapters.ChapterByIndex(1).ID;
                    DisplaySceneList(mvarSelectedChapterID);
                }
            }
        }

        [Action("RemoveSelectedScene:")]
        public void mnuRemoveSelectedScenes_Clicked(NSObject sender)
        {
            if (modGlobals.MsgBox("Remove selected scene(s)", "Remove Scenes?", MsgBoxStyle.YesNo) == MsgBoxResult.Yes)
            {
                // Same order as chapter removal: a critical save, then every selected scene ID is
                // collected, then they are removed by ID.
                this.SaveProject(true);
                clsCollection<int> ToRemove = new clsCollection<int>();
                for (nint i = 0; i < ListScenes.RowCount; i++)
                {
                    if (ListScenes.IsRowSelected(i))
                    {
                        int ID = cProject.SceneByChIDAndIndex(mvarSelectedChapterID, (int)i + 1).ID;
                        ToRemove.Add(ID);
                    }
                }
                for (int i = 1; i <= ToRemove.Count(); i++)
                {
                    cProject.RemoveSceneByID(ToRemove.get_ByIndex(i));
                }

                // Both tables are reloaded after the scenes are removed.
                ListChapters.ReloadData();
                ListScenes.ReloadData();
            }
        }

        [Action("mnuEditSelectedScene:")]
        void mnuEditSelectedScene(NSMenuItem sender)
        {
            EditSelectedScene();
        }

        /// <summary>
        /// Resolves the selected scene row and opens the editor only for a positive ID; the
        /// resolved ID is stored as the selected scene even when it isn't positive.
        /// </summary>
        private void EditSelectedScene()
        {
            try
            {
                this.mvarSelectedSceneID = ScFromSelectedRow(this.ListScenes).ID;
                if (this.mvarSelectedSceneID > 0)
                    cProject.EditScene(mvarSelectedSceneID);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }

        [Action("mnuEditSelectedChapter:")]
        void EditSelectedChapter(NSObject sender)
        {
            try
            {
                // Works on the row selected in ListChapters, the same route the double-click
                // takes.
                clsChapter ChSelected = ChFromSelectedRow(this.ListChapters);
                EditChapter(ChSelected);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }
        }

        [Action("mnuRenumberChapters:")]
        void RenumberChapters(NSObject sender)
        {
            try
            {
                cProject.RenumberChapters();
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }

        }

        /// <summary>
        /// A null chapter is ignored; otherwise its ID becomes the selected chapter even when it
        /// isn't positive, and only a positive ID opens the editor. Exceptions are thrown on to the
        /// caller, which logs and shows them.
        /// </summary>
        void EditChapter(clsChapter Ch)
        {
            try
            {
                if (Ch != null)
                {
                    this.mvarSelectedChapterID = Ch.ID;
                    if (mvarSelectedChapterID > 0)
                        cProject.EditChapter(this.mvarSelectedChapterID);
                }
            }
            catch (Exception e)
            {
                throw e;
            }
        }


        /// <summary>
        /// Each section marker takes the selected chapter; the start of the middle and of the end store
        /// the chapter before it (0 for the first) as the end of the beginning and of the middle. When
        /// no chapter is selected, nothing is changed.
        /// </summary>
        [Action("mnuMarkEndFrontmatter:")]
        void MarkEndFrontmatter(NSObject sender)
        {
            try
            {
                int ChID = this.CurrentChapter().ID;
                if (ChID <= 0)
                    return;
                // The selected chapter's own ID is stored.
                cProject.EndFrontmatterChID = ChID;
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }
        }

        [Action("mnuMarkStartOfMiddleSection:")]
        void MarkEndBeginning(NSObject sender)
        {
            try
            {
                int ChID = this.CurrentChapter().ID;
                if (ChID <= 0)
                    return;
                // For a chapter at index 4, the ID of the chapter at index 3 is stored.
                int Idx = cProject.ChapterIndex(ChID);
                cProject.EndBeginningChID = Idx > 1 ? cProject.Chapters.ChapterID(Idx - 1) : 0;
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }
        }

        [Action("mnuMarkStartOfEndSection:")]
        void MarkEndMiddleSection(NSObject sender)
        {
            try
            {
                int ChID = this.CurrentChapter().ID;
                if (ChID <= 0)
                    return;
                int Idx = cProject.ChapterIndex(ChID);
                this.cProject.EndMiddleChID = Idx > 1 ? cProject.Chapters.ChapterID(Idx - 1) : 0;
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }
        }

        [Action("mnuMarkStartBackmatter:")]
        void MarkStartBackmatter(NSObject sender)
        {
            try
            {
                int ChID = this.CurrentChapter().ID;
                if (ChID <= 0)
                    return;
                this.cProject.StartBackmatterChID = ChID;
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }

        }

        [Action("mnuPrintSelectedChapters:")]
        void PrintSelectedChapters(NSObject sender)
        {
            try
            {
                clsPrintChapter cPrint = new clsPrintChapter();
                clsPickOpts Opt = new clsPickOpts();
                // IDs of the selected chapter rows, in table order; the scene-text question is
                // asked only when at least one chapter is selected.
                Opt.colPickedChIDs = this.SelectedChapterIDs();
                if (Opt.colPickedChIDs.Count() > 0)
                {
                    Opt.SceneTextOnly = AskIfSceneTextOnly();
                    DoReport(cPrint, Opt);
                }
                else
                {
                    modGlobals.MsgBox("Select one or more chapters first.");
                }
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }
        }

        [Action("mnuPrintChapterDescriptions:")]
        void PrintChapterDescriptions(NSObject sender)
        {
            try
            {
                // Passing true shows the chapter picker before the report runs.
                clsPrintChapterNotes cReport = new clsPrintChapterNotes();
                DoReport(cReport, new clsPickOpts(), true);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }
        }

        [Action("mnuPrintSelectedScenes:")]
        void PrintSelectedScenes(NSObject sender)
        {
            try
            {
                clsPrintScene cPrint = new clsPrintScene();
                clsPickOpts Opt = new clsPickOpts();
                // IDs come from the selected scene rows of the current chapter.
                Opt.colPickedScIDs = this.SelectedSceneIDs();
                if (Opt.colPickedScIDs.Count() > 0){
                    DoReport(cPrint, Opt);
                }
                else
                {
                    modGlobals.MsgBox("Select one or more scenes first.");
                }
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }
        }

        [Action("mnuPrintSceneNotes:")]
        void PrintSceneNotes(NSObject sender)
        {
            try
            {
                clsPrintSceneNotes cReport = new clsPrintSceneNotes();
                DoReport(cReport, new clsPickOpts(), true);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }
        }

        [Action("mnuPrintSceneCards:")]
        void PrintSceneCards(NSObject sender)
        {
            // clsPrintScene sets each selected scene in its own box, one card a scene.
            PrintSelectedScenes(sender);
        }

        [Action("mnuPrintScenesPerTag:")]
        void PrintScenesPerTag(NSObject sender)
        {
            try
            {
                // Only the tag filter is enabled here, and the chapter picker is shown.
                clsPickOpts Opt = new clsPickOpts();
                Opt.EnableTagFilter = true;
                DoReport(new clsPrintScenesPerTag(), Opt, true);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }
        }

        [Action("mnuPrintSceneList:")]
        void PrintSceneList(NSObject sender)
        {
            try
            {
                // Runs with default options after the chapter picker.
                DoReport(new clsPrintSceneList(), new clsPickOpts(), true);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }
        }

        /// <summary>
        /// Reloads the scene table, then rebuilds the whole scene list if the saved scene belongs
        /// to the displayed chapter; that rebuild selects and shows the first scene again.
        /// </summary>
        void SavedScene(int ScID)
        {
            ListScenes.ReloadData();
            try
            {
                clsScene sc = cProject.get_SceneByID(ScID);
                if (sc.BelongsToChID == mvarSelectedChapterID)
                {
                    DisplaySceneList(mvarSelectedChapterID);
                }
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }

        }

        /// <summary>
        /// Opens the detail fields for editing; LockMainScreenSceneEdits below is its exact
        /// reverse.
        /// </summary>
        private void UnlockMainScreenSceneEdits()
        {
            this.txtGoal.Enabled = true;
            this.txtConflict.Enabled = true;
            this.txtOutcome.Enabled = true;
            this.txtNotes.Editable = true;
            this.txtDesc.Editable = true;
            this.txtTitle.Enabled = true;
        }

        private void LockMainScreenSceneEdits()
        {
            this.txtGoal.Enabled = false;
            this.txtConflict.Enabled = false;
            this.txtOutcome.Enabled = false;
            this.txtNotes.Editable = false;
            this.txtDesc.Editable = false;
            this.txtTitle.Enabled = false;
        }

        [Action("mnuProjectSettings:")]
        void mnuProjectSettings_Clicked(NSMenuItem sender)
        {
            try
            {
                // The settings form is filled from the project and then shown modally.
                ProjectSettingsWindowController Window = modGlobals.GetWindowController("frmProjectSettings", "ProjectSettingsWindow") as ProjectSettingsWindowController;
                ProjectSettingsViewController View = Window.Window.ContentViewController as ProjectSettingsViewController;
                View.DataToForm(this.cProject);
                NSApplication.SharedApplication.RunModalForWindow(Window.Window);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }

        /// <summary>
        /// An empty project is not saved and gives false. A critical save first backs the project
        /// up with the current settings file and then calls CriticalSave; otherwise a plain
        /// RequestSave is made.
        /// </summary>
        private bool SaveProject(bool CriticalSave)
        {
            if (cProject.IsEmpty)
                return false;

            if (CriticalSave)
            {
                clsBackupProject cBk = new clsBackupProject();
                cBk.BackupProject(cProject, modGlobals.cSettings.CurrentSettingsFile);
                return cProject.CriticalSave();
            }
            else
            {
                return cProject.RequestSave();
            }
        }

        /// <summary>
        /// Inverted answer: Yes, meaning include summaries, returns false, so SceneTextOnly is true
        /// only for No.
        /// </summary>
        private bool AskIfSceneTextOnly()
        {
            return modGlobals.MsgBox("Do you want to include scene summaries and other details?", "Include summaries?", MsgBoxStyle.YesNo) != MsgBoxResult.Yes;
        }

        /// <summary>
        /// Chapter IDs for the selected rows, in table order; empty when nothing is selected.
        /// </summary>
        private clsCollection<int> SelectedChapterIDs()
        {
            clsCollection<int> Coll = new clsCollection<int>();

            for (nint i = 0; i < ListChapters.RowCount; i++)
            {
                if (ListChapters.IsRowSelected(i))
                    Coll.Add(this.cProject.Chapters.ChapterByIndex((int)i + 1).ID);
            }
            return Coll;
        }

        /// <summary>
        /// The chapter indexer takes a 1-based position and returns that scene's ID, so row i maps
        /// to ch[i + 1].
        /// </summary>
        private clsCollection<int> SelectedSceneIDs()
        {
            clsCollection<int> Coll = new clsCollection<int>();
            clsChapter ch = CurrentChapter();
            for (nint i = 0; i < ListScenes.RowCount; i++)
            {
                if (ListScenes.IsRowSelected(i))
                    Coll.Add(ch[(int)i + 1]);
            }
            return Coll;
        }

        [Action("ListChapters_Click:")]
        void ListChapters_Click(NSTableView sender)
        {
            try
            {
                // A click outside the rows yields an empty clsChapter, which is still shown, with
                // its description and scene list.
                clsChapter ChSelected = ChFromSelectedRow(sender);
                if (ChSelected != null)
                {
                    mvarSelectedChapterID = ChSelected.ID;
                    txtChapterDesc.StringValue = ChSelected.DescText;
                    DisplaySceneList(ChSelected.ID);
                }
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }

        [Action("ListChapters_DblClick:")]
        void ListChapters_DblClick(NSTableView sender)
        {
            try
            {
                clsChapter ChSelected = ChFromSelectedRow(sender);
                EditChapter(ChSelected);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }
        }

        [Action("ListScenes_Click:")]
        void ListScenes_Click(NSTableView sender)
        {
            Console.WriteLine("ListScenes was clicked.");
            Console.WriteLine("ListScenes row = " + sender.SelectedRow.ToString());
            // The scene comes from the clicked row; with no valid row an empty clsScene is
            // displayed.
            DisplayScene(ScFromSelectedRow(sender));
        }

        [Action("ListScenes_DblClick:")]
        void ListScenes_DblClick(NSTableView sender)
        {
            EditSelectedScene();
        }

        [Action("mnuChapterTypeNormal:")]
        void mnuChapterTypeNormal(NSObject sender)
        {
            SetSelectedChapterType(ChapterOrSceneType.Normal);
        }

        [Action("mnuChapterTypeNotes:")]
        void mnuChapterTypeNotes(NSObject sender)
        {
            SetSelectedChapterType(ChapterOrSceneType.Note);
        }

        [Action("mnuChapterTypeTodo:")]
        void mnuChapterTypeTodo(NSObject sender)
        {
            SetSelectedChapterType(ChapterOrSceneType.Todo);
        }

        [Action("mnuChapterTypeUnused:")]
        void mnuChapterTypeUnused(NSObject sender)
        {
            SetSelectedChapterType(ChapterOrSceneType.Unused);
        }

        [Action("mnuStatus_Clicked:")]
        void mnuStatus_Clicked(NSMenuItem sender)
        {
            if (mvarSelectedChapterID > 0)
            {
                // The new status is the clicked item's Tag, applied to each selected scene of the
                // selected chapter before the scene table is reloaded.
                int Status = (int)sender.Tag;
                try
                {
                    for (nint i = 0; i < ListScenes.RowCount; i++)
                    {
                        if (ListScenes.IsRowSelected(i))
                        {
                            int Rownum = (int)i + 1;
                            cProject.SceneByChIDAndIndex(mvarSelectedChapterID, Rownum).Status = Status;
                        }
                    }
                    ListScenes.ReloadData();
                }
                catch (Exception e)
                {
                    modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                }
            }
        }

        public override void ViewWillAppear()
        {
            base.ViewWillAppear();
            try
            {
                // Binds the project that the window controller holds each time the view is about
                // to appear.
                DisplayProject(Parent.cProject);
            }
            catch(Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }

        public override void ViewDidAppear()
        {
            try
            {
                // Restores the saved window frame and the column layout of the chapter and scene
                // tables under fixed keys, which ViewWillDisappear writes back.
                modGlobals.cSettingsM.ReadWindowSettings("Project", this.View.Window);
                modGlobals.cSettingsM.ReadColumnSettings("Chapters", ListChapters);
                modGlobals.cSettingsM.ReadColumnSettings("Scenes", ListScenes);
            }
            catch(Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }

        /// <summary>
        /// Tear-down runs in a fixed order, each step in its own try so one failure doesn't skip
        /// the rest: store the layout, close the other windows, save critically, record in recent
        /// documents and unlock, then have the parent dismiss the project.
        /// </summary>
        public override void ViewWillDisappear()
        {
            try
            { 
                modGlobals.cSettingsM.StoreWindowSettings("Project", this.View.Window);
                modGlobals.cSettingsM.StoreColumnSettings("Chapters", ListChapters);
                modGlobals.cSettingsM.StoreColumnSettings("Scenes", ListScenes);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            try
            {
                Parent.CloseAllOtherWindows();
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
            try
            {
                // The project is saved and unlocked before DismissProjectDirectCall, so the file
                // is released before the parent lets go of the project.
                this.SaveProject(true);
                modGlobals.cFile.AddToRecentDocuments(cProject.FileWithPath);
                cProject.UnlockProject(cProject.FileWithPath);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
                modGlobals.MsgBox(e.Message);
            }
            try
            {
                Parent.DismissProjectDirectCall(cProject.FileWithPath);
            }
            catch (Exception e)
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodInfo.GetCurrentMethod());
            }
        }

    }
}
