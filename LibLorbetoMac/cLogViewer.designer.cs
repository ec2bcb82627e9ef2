using Foundation;
using AppKit;

namespace LibLorbetoMac
{
	[Register ("LogViewerWindowController")]
	partial class LogViewerWindowController
	{
		void ReleaseDesignerOutlets ()
		{
		}
	}

	[Register ("LogViewerViewController")]
	partial class LogViewerViewController
	{
		[Outlet]
		AppKit.NSTextView txtLog { get; set; }

		void ReleaseDesignerOutlets ()
		{
			if (txtLog != null) {
				txtLog.Dispose ();
				txtLog = null;
			}
		}
	}
}
