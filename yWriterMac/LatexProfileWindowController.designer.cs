using Foundation;

namespace yWriterMac
{
	[Register("LatexProfileWindowController")]
	partial class LatexProfileWindowController
	{
		void ReleaseDesignerOutlets()
		{
		}
	}
}
