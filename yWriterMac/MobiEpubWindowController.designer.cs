using Foundation;

namespace yWriterMac
{
	[Register ("MobiEpubWindowController")]
	partial class MobiEpubWindowController
	{
		void ReleaseDesignerOutlets ()
		{
		}
	}
}
