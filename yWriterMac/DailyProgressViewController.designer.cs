using Foundation;
using AppKit;

namespace yWriterMac
{
	[Register("DailyProgressViewController")]
	partial class DailyProgressViewController
	{
		[Outlet]
		AppKit.NSButton cmdCopy { get; set; }

		[Outlet]
		AppKit.NSButton cmdOk { get; set; }

		[Outlet]
		AppKit.NSButton cmdResetCount { get; set; }

		[Outlet]
		AppKit.NSButton cmdWipeLog { get; set; }

		[Outlet]
		AppKit.NSTableView ListProgress { get; set; }

		void ReleaseDesignerOutlets()
		{
			if (cmdOk != null)
			{
				cmdOk.Dispose();
				cmdOk = null;
			}

			if (cmdCopy != null)
			{
				cmdCopy.Dispose();
				cmdCopy = null;
			}

			if (cmdResetCount != null)
			{
				cmdResetCount.Dispose();
				cmdResetCount = null;
			}

			if (cmdWipeLog != null)
			{
				cmdWipeLog.Dispose();
				cmdWipeLog = null;
			}

			if (ListProgress != null)
			{
				ListProgress.Dispose();
				ListProgress = null;
			}
		}
	}
}
