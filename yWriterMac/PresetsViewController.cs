/*
 * Edits a project's export presets. A combo picks a preset, and text fields and checkboxes show
 * its name, output filename, Epub and Mobi flags and optional ebook exporter. Two tables split the
 * project's chapters into those the preset exports and those it leaves out. Dragging chapters
 * between the tables adds or removes their IDs in the preset the controller holds, and the drop
 * handler calls back into the controller to rebuild both tables. The note and variable classes at
 * the end are small table sources and delegates that map 0-based table rows to 1-based collection
 * indexes.
 */
using System;
using System.Linq;
using Foundation;
using AppKit;
using System.Drawing.Printing;
using LibYW7;
using LibLorbetoMac;
using modGlobals = LibLorbetoMac.modGlobals;
using LibLorbeto;
using ObjCRuntime;
using System.Reflection;

namespace yWriterMac
{
    public partial class PresetsViewController : NSViewController
    {
        /// <summary>
        /// Set to OK only by the OK button; closing the window any other way leaves whatever value
        /// it already had.
        /// </summary>
        public DialogResult dialogResult;
        /// <summary>
        /// The project is shared with both list data sources, which read its chapters when the
        /// lists are built.
        /// </summary>
        private clsProject cProject;
        /// <summary>
        /// The preset being edited. Choosing a preset in the combo replaces it, and drops change
        /// its chapter ID list directly.
        /// </summary>
        private clsExport cExp;
        /// <summary>
        /// True while FillCombo resets the preset combo, so the selection handler does not reload
        /// cExp partway through.
        /// </summary>
        private bool SuppressUpdate;
        public ChapterExportListDataSource ExportListSource;
        public ChapterExportListDataSource NoExportListSource;
        /// <summary>
        /// Set from the exporter combo on each selection change; Save uses its own local value
        /// instead.
        /// </summary>
        private string ExporterName = "";

        /// <summary>
        /// Because of the as cast, this is null when the window's controller is not a
        /// MobiEpubWindowController.
        /// </summary>
        private MobiEpubWindowController Parent =>
            View.Window.WindowController as MobiEpubWindowController;

        #region Constructors

        // Called when created from unmanaged code
        public PresetsViewController (IntPtr handle) : base (handle)
        {
            
        }
        #endregion
        /// <summary>
        /// Must run before the dialog is used, because every other method reads cProject and cExp.
        /// It also fills outlets, so the view must already be loaded. FillEbookExporterCombo only
        /// appends, so calling Init again would list the exporters twice.
        /// </summary>
        public void Init(clsProject ProjectClass, clsExport ExportClass)
        {
            cProject = ProjectClass;
            cExp = ExportClass;
            FillCombo();
            FillLists();
            FillEbookExporterCombo();
        }

        /// <summary>
        /// Wires the buttons, checkbox and combos to their handlers once the outlets exist.
        /// </summary>
        public override void ViewDidLoad()
        {
            base.ViewDidLoad();
            cmdSavePreset.Activated += cmdSave_Clicked;
            cmdOk.Activated += cmdOk_Clicked;
            cmdEdit.Activated += cmdEdit_Clicked;
            cmdDelete.Activated += cmdDelete_Clicked;
            chkCreateMobiEpub.Activated += chkCreateMobiEpub_Activated;
            cmbFilter.SelectionChanged += CmbFilter_SelectionChanged;
            cmbEbookExporters.SelectionChanged += CmbEbookExporters_SelectionChanged;
        }

        private void CmbEbookExporters_SelectionChanged(object sender, EventArgs e)
        {
            ExporterName = cmbEbookExporters.StringValue;
        }

        /// <summary>
        /// Loads the preset whose title is now chosen. It copies its fields into the controls,
        /// rebuilds both chapter tables and selects its ebook exporter. Nothing happens while
        /// SuppressUpdate is set.
        /// </summary>
        private void CmbFilter_SelectionChanged(object sender, EventArgs e)
        {
            if (SuppressUpdate) return;
            int ExpID = cProject.cExports.IDByTitle(cmbFilter.SelectedValue.ToString(), false);
            cExp = cProject.cExports.ByID(ExpID);
            txtExportName.StringValue = cExp.Title;
            txtExportFilename.StringValue = cExp.ExporterFilename;
            chkExportToEpub.Checked = cExp.ExportEpub;
            chkExportToMobi.Checked = cExp.ExportMobi;
            // The checkbox and group follow whether the preset names an ebook exporter.
            chkCreateMobiEpub.Checked = cExp.EpubExporter.Length > 0;
            // Hiding the group only affects the view; Save still reads the checkbox to decide
            // whether an exporter name is stored.
            groupMobiEpub.Hidden = !chkCreateMobiEpub.Checked;
            FillLists();
            SetMobiEpubIndex(cExp.EpubExporter);
        }

        private void chkCreateMobiEpub_Activated(object sender, EventArgs e)
        {
            groupMobiEpub.Hidden = !chkCreateMobiEpub.Checked;
        }

        /// <summary>
        /// Deletes by the name typed in the field, not by the combo's selection, then refreshes the
        /// combo so the deleted preset disappears.
        /// </summary>
        void cmdDelete_Clicked(object sender, EventArgs e)
        {
            if (txtExportName.StringValue.Length == 0)
            {
                modGlobals.MsgBox("Please set the export name first");
                return;
            }

            cProject.DeleteCustomExport(txtExportName.StringValue);
            FillCombo();
        }

        /// <summary>
        /// Builds a fresh combo data source from the project, so presets added or deleted since the
        /// last fill appear, and then reselects the current preset's title.
        /// </summary>
        private void FillCombo()
        {
            SuppressUpdate = true;
            cmbFilter.UsesDataSource = true;
            cmbFilter.DataSource = new PresetComboDataSource(cProject);
            // If cExp's title is not in the new list, the selection is left as it was.
            SetCurrentFilter(cExp.Title);
            SuppressUpdate = false;
        }
        /// <summary>
        /// New data sources and delegates are created each time so that both lists reflect the
        /// current cExp. A failure is logged.
        /// </summary>
        internal void FillLists()
        {
            try
            {
                ExportListSource = new ChapterExportListDataSource(cProject, cExp, false);
                ListExport.DataSource = ExportListSource;
                ListExport.Delegate = new ChapterExportListDelegate(ExportListSource);
                NoExportListSource = new ChapterExportListDataSource(cProject, cExp, true);
                ListNoExport.DataSource = NoExportListSource;
                ListNoExport.Delegate = new ChapterExportListDelegate(NoExportListSource);
                ListExport.RegisterForDraggedTypes(new string[] { ExportListSource.ChapterDropType });
                ListNoExport.RegisterForDraggedTypes(new string[] { NoExportListSource.ChapterDropType });
            }
            catch (Exception ex)
            {
                modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod());
            }
        }

        /// <summary>
        /// Lists every ".ybebk" file in the project's exporter folder whose settings load, using
        /// the bare file name (for example "Kindle.ybebk" becomes "Kindle"). Files that fail to
        /// load are logged and skipped. It then preselects the project's exporter name if it is
        /// listed.
        /// </summary>
        public void FillEbookExporterCombo()
        {
            // The settings object is used only to check that each file loads; nothing read from it
            // is kept.
            clsCollection<string> colFiles = new clsCollection<string>();
            clsSettings cSet = new clsSettings();

            modGlobals.cFile.FillFiles(cProject.EBKFolder, "*.ybebk", ref colFiles);

            foreach (string File in colFiles)
            {
                if (cSet.LoadSettings(System.IO.Path.Combine(cProject.EBKFolder, File)))
                {
                    cmbEbookExporters.Add(NSObject.FromObject(modGlobals.cFile.FileWithoutExt(modGlobals.cFile.FileOnly(File))));
                }
                else
                {
                    modGlobals.cLog.Add("Error loading exporter settings from " + File);
                }
            }

            // An empty project exporter name leaves the combo without a selection.
            if (cProject.ExporterName.Length > 0)
            {
                try
                {
                    nint index = cmbEbookExporters.IndexOf(NSObject.FromObject(cProject.ExporterName));
                    if (index >= 0)
                        cmbEbookExporters.SelectItem(index);
                }
                catch (Exception ex)
                {
                    modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod());
                }
            }
        }

        /// <summary>
        /// Asks the combo's data source for the position of the title. A negative result means it
        /// was not found, and the selection is left unchanged.
        /// </summary>
        private void SetCurrentFilter(string FilterString)
        {
            nint SelectedIndex = cmbFilter.DataSource.IndexOfItem(cmbFilter, FilterString);
            if (SelectedIndex >= 0)
                cmbFilter.SelectItem(SelectedIndex);
        }

        /// <summary>
        /// Edits the chosen ebook exporter, then lists the exporters again.
        /// </summary>
        void cmdEdit_Clicked(object sender, EventArgs e)
        {
            // The exporter editor is initialised with the exporter currently shown in the combo.
            MobiEpubWindowController myWindow = modGlobals.GetWindowController("frmMobiEpub", "MobiEpub") as MobiEpubWindowController;
            MobiEpubViewController MobiEpubView = myWindow.ContentViewController as MobiEpubViewController;
            MobiEpubView.Init(cProject, cmbEbookExporters.StringValue);
            // Blocks here until the editor's modal session stops.
            NSApplication.SharedApplication.RunModalForWindow(myWindow.Window);
            // The combo is cleared before refilling because the fill only appends. The exporter
            // may have been renamed, added or removed in the editor.
            cmbEbookExporters.RemoveAll();
            FillEbookExporterCombo();
        }

        /// <summary>
        /// Needs a non-empty name. The controls are copied into cExp, which is then added to the
        /// project. With the ebook checkbox unchecked, an empty exporter name is stored, and the
        /// selection handler later reads that back as unchecked.
        /// </summary>
        void cmdSave_Clicked(object sender, EventArgs e)
        {
            if (txtExportName.StringValue.Length == 0)
            {
                modGlobals.MsgBox("Please set the export name first");
                return;
            }
            string ExporterName = "";
            if (chkCreateMobiEpub.Checked)
                ExporterName = cmbEbookExporters.StringValue;

            cExp.Title = txtExportName.StringValue;
            cExp.ExporterFilename = txtExportFilename.StringValue;
            cExp.ExportMobi = chkExportToMobi.Checked;
            cExp.ExportEpub = chkExportToEpub.Checked;
            cExp.EpubExporter = ExporterName;
            // Passed by reference, so AddExport can replace the object this controller holds as
            // cExp.
            cProject.AddExport(ref cExp);
            FillCombo();
        }

        void cmdOk_Clicked(object sender, EventArgs e)
        {
            dialogResult = DialogResult.OK;
            //Close the window and return control.
            View.Window.Close();
        }

        /// <summary>
        /// Selects the named exporter if the combo lists it. An unknown or empty name leaves the
        /// previous selection, even though the checkbox may show unchecked.
        /// </summary>
        private void SetMobiEpubIndex(string strExporterName)
        {
            nint intIndex = cmbEbookExporters.IndexOf(NSObject.FromObject(strExporterName));
            if (intIndex >= 0)
            {
                cmbEbookExporters.SelectItem(intIndex);
            }
        }
        
        /// <summary>
        /// Closing the window ends the modal session it runs in, whichever way it was closed.
        /// </summary>
        public override void ViewDidDisappear()
        {
            NSApplication.SharedApplication.StopModal();
        }
    }

    #region "ListBox" 
    /// <summary>
    /// Backs one chapter table. It holds either the preset's chapters or the rest of the project's
    /// chapters, depending on the constructor flag, and handles dragging chapters to the other
    /// table.
    /// </summary>
    public class ChapterExportListDataSource : NSTableViewDataSource
    {
        public clsProject cProject;
        private clsExport cExp;
        private bool IsDoNotExportList;
        /// <summary>
        /// Filled in step with colMatchesID, so item n in each collection is the same chapter.
        /// </summary>
        public clsCollection<clsChapter> colChapters = new clsCollection<clsChapter>();
        /// <summary>
        /// Chapter IDs keyed by their string form, in table row order; row r is index r + 1.
        /// </summary>
        private clsCollection<int> colMatchesID = new clsCollection<int>();
        /// <summary>
        /// The type name serves as the pasteboard type for dragged chapter IDs. StringType carries
        /// the name of the list they came from.
        /// </summary>
        public string ChapterDropType = typeof(clsChapter).FullName;
        string StringType = typeof(string).FullName;

        /// <summary>
        /// With project chapter IDs 1, 2, 3 and 4 and a preset list of "2" and "4", the export list
        /// holds 2 and 4 and the do-not-export list holds 1 and 3. Empty entries are skipped, and a
        /// non-numeric entry makes Convert.ToInt32 throw.
        /// </summary>
        public ChapterExportListDataSource(clsProject ProjectClass, clsExport ExportClass, bool SetAsDoNotExportList)
        {
            IsDoNotExportList = SetAsDoNotExportList;
            cProject = ProjectClass;
            colMatchesID.Clear();
            cExp = ExportClass;
            // Except also drops repeated IDs from the do-not-export list, but the export list
            // keeps the preset's entries as they are.
            string[] IDs = cExp.AKAArray;
            // The "don't export" list holds the project's chapters that the preset leaves out.
            if (IsDoNotExportList)
                IDs = Enumerable.Range(1, cProject.ChapterCount).Select(i => cProject.Chapters.ChapterByIndex(i).ID.ToString()).Except(cExp.AKAArray).ToArray();
            foreach (String str in IDs)
            {
                if(str.Length > 0)
                {
                    colMatchesID.Add(Convert.ToInt32(str), str); //ID, key
                    colChapters.Add(cProject.Chapters.ChapterByID(Convert.ToInt32(str)));
                }
            }
            
        }

        /// <summary>
        /// One row per collected chapter ID.
        /// </summary>
        public override nint GetRowCount(NSTableView tableView)
        {
            return colMatchesID.Count();
        }
        /// <summary>
        /// Puts the dragged chapters' IDs, not their row numbers, into an index set on the
        /// pasteboard, along with the name of this list so the target can refuse drops back onto
        /// the same list.
        /// </summary>
        public override bool WriteRows(NSTableView tableView, NSIndexSet rowIndexes, NSPasteboard pboard)
        {
            try
            {
                if (tableView.SelectedRowCount == 0)
                    return false;

                //name the source list
                string SourceList = "";
                // The tag must match the strings ValidateDrop compares against.
                if (IsDoNotExportList)
                    SourceList = "NoExport";
                else
                    SourceList = "Export";
                
                // The array is sized from the dragged rows, which need not be the table selection.
                int[] arrSelected = new int[(int)rowIndexes.Count];
                int Index = 0;
                for (nint i = 0; i <= tableView.RowCount; i++)
                {
                    if (rowIndexes.Contains((nuint)i))
                    {                        
                        // Table rows are 0-based and the collection is 1-based, so row 0 reads
                        // index 1 and gets that row's chapter ID.
                        arrSelected[Index] = colMatchesID.ByIndex(Convert.ToInt32(i) + 1);
                        Index++;
                    }
                }

                // The set keeps IDs in ascending order whatever order the rows were in.
                NSIndexSet indexes = NSIndexSet.FromArray(arrSelected);
                NSData data = NSKeyedArchiver.ArchivedDataWithRootObject(indexes);
                pboard.DeclareTypes(new[] { ChapterDropType, StringType }, this);
                pboard.SetDataForType(data, ChapterDropType);
                pboard.SetDataForType((NSData)SourceList, StringType);
                
                return true;
            }
            catch (Exception ex)
            {
                modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod());
                return false;
            }
        }

        /// <summary>
        /// Allows a move only between the two different tables. Dropping onto the list the drag
        /// came from, or any error reading the pasteboard, gives None, so no reordering happens
        /// within a list.
        /// </summary>
        public override NSDragOperation ValidateDrop(NSTableView tableView, NSDraggingInfo info, nint row, NSTableViewDropOperation dropOperation)
        {
            try
            {
                // Keeps the row and drop position AppKit proposed.
                tableView.SetDropRowDropOperation(row, dropOperation);
                //get the source list
                NSData source = info.DraggingPasteboard.GetDataForType(StringType);

                if (IsDoNotExportList && source.ToString() == "NoExport")
                    return NSDragOperation.None;
                else if (!IsDoNotExportList && source.ToString() == "Export")
                    return NSDragOperation.None;

                return NSDragOperation.Move;
            }
            catch
            {
                return NSDragOperation.None;
            }
        }

        /// <summary>
        /// Reads the chapter ID set written by WriteRows. Dropping on the do-not-export list
        /// removes those IDs from the preset, and dropping on the export list adds them. The drop
        /// row does not matter.
        /// </summary>
        public override bool AcceptDrop(NSTableView tableView, NSDraggingInfo info, nint row, NSTableViewDropOperation dropOperation)
        {
            bool IsTypeChapter = false;
            try
            {
                NSData data = info.DraggingPasteboard.GetDataForType(ChapterDropType);
                if (data != null) { IsTypeChapter = true; Console.WriteLine("Type: " + ChapterDropType); }

                if (!IsTypeChapter) { return false; }

                // Fails if the pasteboard does not hold chapter data; the exception is logged and
                // the drop is refused.
                NSIndexSet indexSet = NSKeyedUnarchiver.UnarchiveObject(data) as NSIndexSet;
                Console.WriteLine(string.Format("{0}", indexSet));
                nint indexSelected = (nint)indexSet.FirstIndex;
                nint indexDropped = row;

                tableView.BeginUpdates();
                nint SelectedStartingIndex = (nint)indexSet.FirstIndex + 1; //1 based
                nint droppedStartingIndex = indexDropped + 1; //1 based
                clsChapter Selected;
                // Walks the project's chapters in project order and tests each ID against the
                // dropped set, so IDs that match no chapter are ignored.
                for (int i = 1; i <= cProject.ChapterCount; i++)
                {
                    Selected = cProject.Chapters.ChapterByIndex(i);
                    if (indexSet.Contains((nuint)Selected.ID))
                    {
                        if (IsDoNotExportList)
                            cExp.RemoveChID(Selected.ID);
                        else
                            cExp.AddChID(Selected.ID);
                    }
                }
                // Both lists are rebuilt from the changed preset.
                (tableView.Window.ContentViewController as PresetsViewController).FillLists();
                // FillLists has already given both tables new data sources; this reloads the table
                // that received the drop.
                tableView.ReloadData();
                tableView.EndUpdates();
                return true;
            }
            catch (Exception ex)
            {
                modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod());
                return false;
            }
            
        }
    }

    /// <summary>
    /// Draws the cells of both chapter tables from its data source's chapter collection.
    /// </summary>
    public class ChapterExportListDelegate : NSTableViewDelegate
    {
        /// <summary>
        /// Views with this identifier are reused by the table.
        /// </summary>
        private const string CellIdentifier = "ChapterCell";
        ChapterExportListDataSource DataSource;
        clsProject cProject;
        public ChapterExportListDelegate(ChapterExportListDataSource datasource)
        {
            this.DataSource = datasource;
            cProject = datasource.cProject;
        }

        public override NSView GetViewForItem(NSTableView tableView, NSTableColumn tableColumn, nint row)
        {
            // This pattern allows you reuse existing views when they are no-longer in use.
            // If the returned view is null, you instance up a new view
            // If a non-null view is returned, you modify it enough to reflect the new data
            NSTextField view = (NSTextField)tableView.MakeView(CellIdentifier, this);
            if (view == null)
            {
                view = new NSTextField();
                view.Identifier = CellIdentifier;
                view.BackgroundColor = NSColor.Clear;
                view.Bordered = false;
                view.Selectable = false;
                view.Editable = false;
            }//0 based index or row number, but row name is set to ID for access

            //set color

            clsChapter cChapter = DataSource.colChapters.ByIndex(Convert.ToInt32(row) + 1);
            // The checks run in order, so a trashed note shows the trash colour and an unused
            // to-do item shows the to-do colour.
            if (cChapter.IsTrash)
                view.TextColor = cLocalVar.TrashColour;
            else if (cChapter.Type == ChapterOrSceneType.Note)
                view.TextColor = cLocalVar.NoteColour;
            else if (cChapter.Type == ChapterOrSceneType.Todo)
                view.TextColor = cLocalVar.TodoColour;
            else if (cChapter.Unused)
                view.TextColor = cLocalVar.UnusedChapterColour;
            else
                view.TextColor = cLocalVar.DefaultChapterColour;
            // The tag carries the chapter ID so code holding the cell can find its chapter.
            view.Tag = cChapter.ID;

            // Columns are matched by their visible title. For any other title the text is left
            // unchanged.
            switch (tableColumn.Title)
            {
                case "Title":
                    view.StringValue = cChapter.Title;
                    break;
                case "ID":
                    view.IntValue = cChapter.ID;
                    break;
            }

            return view;
        }
    }

    /// <summary>
    /// Supplies the row count for a table of the project's notes; the delegate draws the cells.
    /// </summary>
    public class NoteListDataSource : NSTableViewDataSource
    {
        public clsProject cProject;
        public NoteListDataSource(clsProject ProjectClass)
        {
            cProject = ProjectClass;
        }

        public override nint GetRowCount(NSTableView tableView)
        {
            return cProject.Notes.Count;
        }
    }

    /// <summary>
    /// Draws note titles and turns the table's selection change into a .NET event.
    /// </summary>
    public class NoteListDelegate : NSTableViewDelegate
    {
        private const string CellIdentifier = "NoteCell";
        NoteListDataSource DataSource;
        public NoteListDelegate(NoteListDataSource datasource)
        {
            DataSource = datasource;
        }
        public event EventHandler SelectionChanged;
        [Export("SelectionDidChange")]
        public override void SelectionDidChange(NSNotification notification)
        {
            // The notification is passed as the sender, and subscribers get empty event arguments.
            SelectionChanged?.Invoke(notification, EventArgs.Empty);
        }
        public override NSView GetViewForItem(NSTableView tableView, NSTableColumn tableColumn, nint row)
        {
            // This pattern allows you reuse existing views when they are no-longer in use.
            // If the returned view is null, you instance up a new view
            // If a non-null view is returned, you modify it enough to reflect the new data
            NSTextField view = (NSTextField)tableView.MakeView(CellIdentifier, this);
            if (view == null)
            {
                view = new NSTextField();
                view.Identifier = CellIdentifier;
                view.BackgroundColor = NSColor.Clear;
                view.Bordered = false;
                view.Selectable = false;
                view.Editable = false;
            }

            // Row 0 maps to note index 1. Only a column titled "Note" gets text.
            clsNote cNote = DataSource.cProject.Notes.ByIndex((int)row + 1);
            string ColumnID = tableColumn.Title;
            switch (ColumnID)
            {
                case "Note":
                    view.StringValue = cNote.Title;
                    break;
            }
            return view;
        }
    }
    #endregion

    /// <summary>
    /// Draws variable titles and tags each cell with its variable's ID.
    /// </summary>
    public class VariablesListDelegate : NSTableViewDelegate
    {
        private const string CellIdentifier = "VarCell";
        VariablesListDataSource DataSource;
        public VariablesListDelegate(VariablesListDataSource datasource)
        {
            DataSource = datasource;
        }
        public override NSView GetViewForItem(NSTableView tableView, NSTableColumn tableColumn, nint row)
        {
            // This pattern allows you reuse existing views when they are no-longer in use.
            // If the returned view is null, you instance up a new view
            // If a non-null view is returned, you modify it enough to reflect the new data
            NSTextField view = (NSTextField)tableView.MakeView(CellIdentifier, this);
            if (view == null)
            {
                view = new NSTextField();
                view.Identifier = CellIdentifier;
                view.BackgroundColor = NSColor.Clear;
                view.Bordered = false;
                view.Selectable = false;
                view.Editable = false;
            }

            // Row 0 maps to variable index 1, so rows follow the order of the vars collection.
            clsVar cVar = DataSource.cVars.ByIndex((int)row + 1);
            view.Tag = cVar.ID;
            view.StringValue = cVar.Title;
            return view;
        }
    }

    /// <summary>
    /// Row count comes straight from the variables collection passed in. The delegate reads the
    /// same collection through its public field.
    /// </summary>
    public class VariablesListDataSource : NSTableViewDataSource
    {
        public clsVars cVars;
        public VariablesListDataSource(clsVars VarClass)
        {
            cVars = VarClass;
        }

        public override nint GetRowCount(NSTableView tableView)
        {
            return cVars.Count;
        }
    }
}
