/*
 * Shows the project's characters, items or locations in one table and lets the user add, edit,
 * delete, filter and print them. Init stores the project, builds one data source per record type
 * and subscribes to project changes. ShowList then sets the table's data source, delegate and
 * column titles to match ShowingWhat. The button handlers act on the selected row by turning it
 * into a record ID through GetID. Any project change refilters the characters and reloads the
 * table.
 */
using System;
using System.Linq;
using Foundation;
using AppKit;
using LibYW7;
using LibLorbetoReplace;
using LibLorbeto.XMLClasses;

namespace yWriterMac
{
    public partial class ListViewController : NSViewController
    {
		/// <summary>
		/// Assigned only in Init. ShowList, GetID and the add, edit and delete handlers read it, so
		/// Init must run before the list is used.
		/// </summary>
		clsProject cProject;
		/// <summary>
		/// Decides which source, column titles, ID lookup and editor the handlers use. It starts as
		/// characters until Init or ShowList sets it.
		/// </summary>
		LibYW7.eRecord ShowingWhat;
		/// <summary>
		/// Mirrors the only-major checkbox and is read by FilterChars.
		/// </summary>
		bool OnlyMajor;

		public CharacterListDataSource CharListSource;
		public CharacterListDataSource CharListSourceForScene;
        public ItemListDataSource ItemListSource;
        public ItemListDataSource ItemListSourceForScene;
        public LocationListDataSource LocationListSource;
        public LocationListDataSource LocationListSourceForScene;

        public event EventHandler PrintList;

        #region Constructors
        // Called when created from unmanaged code
        public ListViewController(IntPtr handle) : base(handle)
        {
            this.ShowingWhat = LibYW7.eRecord.eCharacter;
        }
		#endregion

		#region Public Stuff
		public void Init(LibYW7.clsProject ProjectClass, LibYW7.eRecord RecordType)
		{
			cProject = ProjectClass;
			ShowingWhat = RecordType;
			// From here on, every project change refilters the characters and reloads the table
			// through cProject_DidSomething.
			cProject.DidSomething += cProject_DidSomething;
			// Each source is built once here and reused by every later ShowList call.
			CharListSource = new CharacterListDataSource(cProject);
            ItemListSource = new ItemListDataSource(cProject);
            LocationListSource = new LocationListDataSource(cProject);
			ShowList(RecordType);
        }
		#endregion

		#region Project Events
		private void cProject_DidSomething(LibYW7.eDidWhat DidWhat, LibYW7.eRecord ToWhat, int ID)
		{
			// Filtering runs before the reload so the character source already holds the current
			// set, including characters added or marked major since the last filter.
			FilterChars();
			this.ListView.ReloadData();
        }
        #endregion

        #region Internal Routines
        public void ShowList(LibYW7.eRecord RecordType)
        {
            this.ShowingWhat = RecordType;
			// Only the first three columns are retitled, so the table must have at least three.
			// The window title also needs the view to be inside a window already.
			NSTableColumn[] Columns = this.ListView.TableColumns();
            switch (ShowingWhat) {
				case LibYW7.eRecord.eCharacter:
                    Columns[0].Title = "Character";
                    Columns[1].Title = "Full Name";
                    Columns[2].Title = "AKA";
                    this.View.Window.Title = "Characters in " + this.cProject.Title;
                    this.ListView.DataSource = this.CharListSource;
					// A new delegate is made on each switch and is tied to the same source as the
					// data source.
					this.ListView.Delegate = new CharacterListDelegate(this.CharListSource);
					break;
                case LibYW7.eRecord.eItem:
                    Columns[0].Title = "Item";
                    Columns[1].Title = "AKA";
                    Columns[2].Title = "Tags";
                    this.View.Window.Title = "Items in " + this.cProject.Title;
                    this.ListView.DataSource = this.ItemListSource;
                    this.ListView.Delegate = new ItemListDelegate(this.ItemListSource);
                    break;
                case LibYW7.eRecord.eLocation:
                    Columns[0].Title = "Location";
                    Columns[1].Title = "AKA";
                    Columns[2].Title = "Tags";
                    this.View.Window.Title = "Locations in " + this.cProject.Title;
                    this.ListView.DataSource = this.LocationListSource;
                    this.ListView.Delegate = new LocationListDelegate(this.LocationListSource);
                    break;
            }
			// Marks the header for redraw so the new column titles are shown.
			this.ListView.HeaderView.NeedsDisplay = true;
        }

        private void EditSelectedItem(NSTableView Table)
        {
            // SelectedRow is -1 when nothing is selected, which leads to the message below.
            int Row = (int)Table.SelectedRow;
            if (Row >= 0)
            {
                int ID = GetID(ShowingWhat, Table, Row);
                // GetID returns -1 for any other record type, so a non-positive ID opens nothing.
                if (ID > 0)
                {
                    OpenEditor(ShowingWhat, ID);
                }
            }
            else
            {
                LibLorbetoMac.modGlobals.MsgBox("Select something to edit first");
            }
        }

        private int GetID(LibYW7.eRecord Showing, NSTableView Table, int SelectedRow)
        {
            switch (ShowingWhat)
            {
                case LibYW7.eRecord.eCharacter:
                    // Rows are 0-based but the collections are indexed from 1, so row 0 reads
                    // index 1. Characters come from the list source, which may be the major-only
                    // collection, so the row matches what the table shows. Items and locations are
                    // read straight from the project.
                    return CharListSource.Characters.get_ByIndex(SelectedRow + 1).ID;
                case LibYW7.eRecord.eItem:
                    return (cProject.Items.ByIndex(SelectedRow + 1)).ID;
                case LibYW7.eRecord.eLocation:
                    return (cProject.Locations.ByIndex(SelectedRow + 1)).ID;
                default:
                    return -1;
            }
        }
        #endregion

        #region Form Load
        public override void ViewDidAppear()
        {
        }
        #endregion

        #region Editor Handler

        private void OpenEditor(LibYW7.eRecord WhatType, int ID)
        {
            switch (ShowingWhat)
            {
                case LibYW7.eRecord.eCharacter:
                    cProject.EditChar(ID);
                    break;
                case LibYW7.eRecord.eItem:
                    cProject.EditItem(ID);
					break;
                case LibYW7.eRecord.eLocation:
                    cProject.EditLoc(ID);
                    break;
            }
        }
        #endregion

        partial void cmdAdd_Clicked(NSButton sender)
        {
            switch (this.ShowingWhat)
            {
                case LibYW7.eRecord.eCharacter:
                    // The new record is added first, and its returned ID opens the editor at once.
                    int Ch = cProject.AddNewChar();
                    cProject.EditChar(Ch);
                    break;
                case LibYW7.eRecord.eLocation:
                    int Loc = cProject.AddNewLocation(false);
                    cProject.EditLoc(Loc);
                    break;
                case LibYW7.eRecord.eItem:
                    int Item = cProject.AddNewItem(false);
                    cProject.EditItem(Item);
                    break;
            }
        }

        partial void chkOnlyMajor(NSButton sender)
        {
            // Refilters and then switches to characters, since the checkbox only affects the
            // character list.
            OnlyMajor = sender.State == NSCellStateValue.On;
            FilterChars();
            this.ShowList(eRecord.eCharacter);
        }

        /// <summary>
        /// With only-major ticked, the character list holds a copy of the major characters.
        /// </summary>
        private void FilterChars()
        {
            // Unticked, the source shares the project's own character collection. Ticked, with
            // characters A (major), B and C (major), the new collection holds A then C in project
            // order.
            CharListSource.Characters = OnlyMajor ? new LibLorbeto.clsCollection<clsCharacter>() : cProject.Chars.colChars;
            if (OnlyMajor)
                foreach (clsCharacter Ch in cProject.Chars)
                    if (Ch.Major) CharListSource.Characters.Add(Ch);
        }

        partial void cmdCancel_Clicked(NSButton sender)
        {
            this.View.Window.Close();
        }

        partial void cmdCharList_Clicked(NSButton sender)
        {
            this.ShowList(eRecord.eCharacter);
        }

        partial void cmdDelete_Clicked(NSButton sender)
        {
            // An empty list or no selection returns silently, unlike Edit, which shows a message.
            if (ListView.DataSource.GetRowCount(ListView) == 0)
            {
                return;
            }
            int Row = (int)ListView.SelectedRow;
            if (Row < 0)
            {
                return;
            }
            int ID = GetID(ShowingWhat, ListView, Row);
            switch (ShowingWhat)
            {
                case LibYW7.eRecord.eCharacter:
                    // Characters used as a viewpoint anywhere are refused. Items and locations are
                    // removed without a check.
                    if (cProject.IsViewpointSomewhere(ID))
                    {
                        LibLorbetoMac.modGlobals.MsgBox("You can't delete viewpoint characters. Change them to non-viewpoint first.");
                    }
                    else
                    {
                        cProject.RemoveCharByID(ID);
                    }
                    break;
                case LibYW7.eRecord.eLocation:
                    cProject.RemoveLocationByID(ID);
                    break;
                case LibYW7.eRecord.eItem:
                    cProject.RemoveItemByID(ID);
                    break;
            }
            // Reloads so the table drops the removed row.
            this.ListView.ReloadData();            
        }

        partial void cmdEdit_Clicked(NSButton sender)
        {
            EditSelectedItem(this.ListView);
        }

        partial void cmdHelp_Clicked(NSButton sender)
        {
            
        }

        partial void cmdItemList_Clicked(NSButton sender)
        {
            this.ShowList(LibYW7.eRecord.eItem);
        }

        partial void cmdLocationList_Clicked(NSButton sender)
        {
            this.ShowList(LibYW7.eRecord.eLocation);
        }

        partial void cmdOk_Clicked(NSButton sender)
        {
            this.View.Window.Close();
        }

        partial void cmdPrint_Clicked(NSButton sender)
        {
            // The current record type goes out as the sender, so the subscriber can tell which
            // list is shown.
            this.PrintList(this.ShowingWhat, EventArgs.Empty);
        }        

        partial void ListView_DblClick(NSTableView sender)
        {
            // A double-click edits through the same path as the Edit button.
            EditSelectedItem(sender);            
        }
    }
}
