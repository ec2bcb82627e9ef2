/*
 * Builds the text cells for the character, item and location tables. Each delegate takes its rows
 * from a collection on the data source it was constructed with and maps the zero-based table row
 * onto that one-based collection. It then tags the cell with the entry's ID and fills it according
 * to the column title. Cells are reused through MakeView under one identifier per table, and a
 * transparent read-only label is created only when none is free.
 */
using AppKit;
using Foundation;
using System;
using LibYW7;
namespace yWriterMac
{
    /// <summary>
    /// Reads characters from the data source's Characters collection, so rows follow the order of
    /// that collection.
    /// </summary>
    public class CharacterListDelegate : NSTableViewDelegate
    {
        private const string CellIdentifier = "CharCell";
        private CharacterListDataSource DataSource;
        private clsProject cProject;

        public CharacterListDelegate(CharacterListDataSource datasource)
        {
            DataSource = datasource;
            cProject = datasource.cProject;
        }

        public override NSView GetViewForItem(NSTableView tableView, NSTableColumn tableColumn, nint row)
        {
            // A null from MakeView means no cell is free for reuse, so a new label is created and
            // given the identifier that makes it reusable.
            NSTextField View = (NSTextField)tableView.MakeView(CellIdentifier, this);
            if (View == null)
            {
                View = new NSTextField();
                View.Identifier = CellIdentifier;
                View.BackgroundColor = NSColor.Clear;
                View.Bordered = false;
                View.Selectable = false;
                View.Editable = false;
            }
            // Row 0 maps to index 1, the first character in the collection.
            clsCharacter cChar = DataSource.Characters.get_ByIndex((int)row + 1);
            View.Tag = (nint)cChar.ID;
            // Columns are matched on their titles. An unmatched title leaves a reused cell's
            // earlier text in place.
            switch (tableColumn.Title)
            {
                case "Character":
                    View.StringValue = cChar.Title;
                    break;

                case "Full Name":
                    View.StringValue = cChar.FullName;
                    break;

                case "AKA":
                    View.StringValue = cChar.AKA;
                    break;

                case "Tags":
                    View.StringValue = cChar.Tags;
                    break;

                case "ID":
                    View.IntValue = cChar.ID;
                    break;
            }
            return View;
        }
    }
    /// <summary>
    /// Uses the same scheme for items, with rows taken from the data source's Items collection.
    /// </summary>
    public class ItemListDelegate : NSTableViewDelegate
    {
        private const string CellIdentifier = "ItemCell";
        private ItemListDataSource DataSource;
        private clsProject cProject;

        public ItemListDelegate(ItemListDataSource datasource)
        {
            DataSource = datasource;
            cProject = datasource.cProject;
        }

        public override NSView GetViewForItem(NSTableView tableView, NSTableColumn tableColumn, nint row)
        {
            NSTextField View = (NSTextField)tableView.MakeView(CellIdentifier, this);
            if (View == null)
            {
                View = new NSTextField();
                View.Identifier = CellIdentifier;
                View.BackgroundColor = NSColor.Clear;
                View.Bordered = false;
                View.Selectable = false;
                View.Editable = false;
            }
            // One-based lookup: row n shows the item at index n + 1.
            clsItem cItem = DataSource.Items.get_ByIndex((int)row + 1);
            View.Tag = (nint)cItem.ID;
            switch (tableColumn.Title)
            {
                case "Item":
                    View.StringValue = cItem.Title;
                    break;

                case "AKA":
                    View.StringValue = cItem.AKA;
                    break;

                case "Tags":
                    View.StringValue = cItem.Tags;
                    break;

                case "ID":
                    View.IntValue = cItem.ID;
                    break;
            }
            return View;
        }
    }
    /// <summary>
    /// Uses the same scheme for locations, reading the data source's Locations collection.
    /// </summary>
    public class LocationListDelegate : NSTableViewDelegate
    {
        private const string CellIdentifier = "LocCell";
        private LocationListDataSource DataSource;
        private clsProject cProject;

        public LocationListDelegate(LocationListDataSource datasource)
        {
            DataSource = datasource;
            cProject = datasource.cProject;
        }

        public override NSView GetViewForItem(NSTableView tableView, NSTableColumn tableColumn, nint row)
        {
            NSTextField View = (NSTextField)tableView.MakeView(CellIdentifier, this);
            if (View == null)
            {
                View = new NSTextField();
                View.Identifier = CellIdentifier;
                View.BackgroundColor = NSColor.Clear;
                View.Bordered = false;
                View.Selectable = false;
                View.Editable = false;
            }
            clsLocation cLocation = DataSource.Locations.get_ByIndex((int)row + 1);
            View.Tag = (nint)cLocation.ID;
            switch (tableColumn.Title)
            {
                case "Location":
                    View.StringValue = cLocation.Title;
                    break;

                case "AKA":
                    View.StringValue = cLocation.AKA;
                    break;

                case "Tags":
                    View.StringValue = cLocation.Tags;
                    break;

                case "ID":
                    // The ID is set as a number through IntValue rather than as formatted text.
                    View.IntValue = cLocation.ID;
                    break;
            }
            return View;
        }
    }
}
