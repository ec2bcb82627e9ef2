/*
 * Builds each cell of the progress table from the project's word log, reusing cells by identifier.
 * Each row shows an entry's date and running totals, and the Daily columns show the change from
 * the entry above.
 */
using System;
using AppKit;
using CoreGraphics;
using Foundation;
using LibYW7;
using LibLorbeto;

namespace yWriterMac
{
	public class ProgressListDelegate : NSTableViewDelegate
	{
		private const string CellIdentifier = "ProgressCell";
		private ProgressListDataSource DataSource;
		LibYW7.clsProject cProject;

		public ProgressListDelegate(ProgressListDataSource datasource)
		{
			DataSource = datasource;
			cProject = datasource.cProject;
		}

		public override NSView GetViewForItem(NSTableView tableView, NSTableColumn tableColumn, nint row)
		{
			clsWordLog Log;
			clsWordLog PreviousLog;
			NSTextField cell = (NSTextField)tableView.MakeView(CellIdentifier, this);

			if (cell == null)
			{
				cell = new NSTextField();
				cell.Identifier = CellIdentifier;
				cell.BackgroundColor = NSColor.Clear;
				cell.Bordered = false;
				cell.Selectable = false;
				cell.Editable = false;
			}

			// The log collection is indexed from 1, so table row r maps to entry r+1, and its
			// previous entry is entry r.
			Log = cProject.WordLogs.Col.get_ByIndex((int)row + 1);
			if (row > 0)
			{
				PreviousLog = cProject.WordLogs.Col.get_ByIndex((int)row);
			}
			else
			{
				PreviousLog = new clsWordLog();
			}

			// Columns are matched by title text; a title matching no case leaves the cell's text
			// unchanged.
			switch(tableColumn.Title)
			{
				case "Date":
				cell.StringValue = Log.LogDate.ToString();
				break;
				case "Progressive":
				cell.StringValue = Log.WordCount.ToString();
				break;
				// For example, if row 2 holds 1500 and row 1 holds 1200, Daily shows 300; row 0
				// shows its full total.
				case "Daily":
				if (row > 0)
				{
					cell.StringValue = (Log.WordCount - PreviousLog.WordCount).ToString();
				}
				else
				{
					cell.StringValue = Log.WordCount.ToString();
				}
				break;
				case "With Unused":
				cell.StringValue = Log.TotalWordCount.ToString();
				break;
				case "(Daily)":
				if (row > 0)
				{
					cell.StringValue = (Log.TotalWordCount - PreviousLog.TotalWordCount).ToString();
				}
				else
				{
					cell.StringValue = Log.TotalWordCount.ToString();					
				}
				break;
			}

			return cell;
		}
	}
}
