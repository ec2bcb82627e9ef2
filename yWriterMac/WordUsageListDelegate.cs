using System;
using System.Collections.Generic;
using Foundation;
using AppKit;
using LibYW7;

namespace yWriterMac
{
	/// <summary>
	/// WordUsageListDelegate handles the actual data display for the word usage sheet
	/// </summary>
	/// <remarks>
	/// The DataSource is responsible for sorting. The Delegate is responsible for display
	/// </remarks>
	public class WordUsageListDelegate : NSTableViewDelegate
	{
		/// <summary>
		/// Cells are reused under this identifier, so any setup done here carries over to recycled
		/// cells.
		/// </summary>
		private const string CellIdentifier = "WordUsageCell";
		private WordUsageListDataSource DataSource;
		private List<HashRec> LH;

		//The WordUsageListDelegate is created in the WordUsageViewController
		public WordUsageListDelegate (WordUsageListDataSource datasource)
		{
			this.DataSource = datasource;
			// This is the same list object as the data source's, not a copy, so it follows every
			// sort.
			this.LH = datasource.LH;
		}

		public override NSView GetViewForItem (NSTableView tableView, NSTableColumn tableColumn, nint row)
		{
			// This pattern allows you reuse existing views when they are no-longer in use.
			// If the returned view is null, you instance up a new view
			// If a non-null view is returned, you modify it enough to reflect the new data
			NSTextField view = (NSTextField)tableView.MakeView(CellIdentifier, this);   // Reusable
			// A new cell is made only when none can be reused; reused cells already have their
			// style set.
			if (view == null)
			{
				view = new NSTextField ();
				view.Identifier = CellIdentifier;
				view.BackgroundColor = NSColor.Clear;
				view.Bordered = false;
				view.Selectable = false;
				view.Editable = false;
			}

			HashRec hrCur = this.LH [(int)row];
			// Columns are matched by their header title, which must be "Word" or "Count"; any
			// other title leaves the cell text unchanged.
			switch (tableColumn.Title)
			{
				case "Word":
					view.StringValue = hrCur.Word;
					break;

				case "Count":
					view.StringValue = hrCur.Count.ToString();
					break;
			}
			return view;
		}
	}
}
