/*
 * Gives the progress table one row per word-log entry; ProgressListDelegate fills the cells.
 */
using System;
using AppKit;
using Foundation;

namespace yWriterMac
{
	public class ProgressListDataSource : NSTableViewDataSource
	{
		public LibYW7.clsProject cProject;

		public ProgressListDataSource(LibYW7.clsProject ProjectClass)
		{
			cProject = ProjectClass;
		}

		public override nint GetRowCount(NSTableView tableView)
		{
			return cProject.WordLogs.Col.Count();
		}
	}
}
