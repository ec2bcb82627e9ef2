using Foundation;

namespace yWriterMac
{
	[Register("LatexProfileViewController")]
	partial class LatexProfileViewController
	{
		[Outlet]
		AppKit.NSTextField txtTitle { get; set; }

		void ReleaseDesignerOutlets()
		{
		}
	}
}
