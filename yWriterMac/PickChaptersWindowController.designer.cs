using Foundation;

namespace yWriterMac
{
	[Register ("PickChaptersWindowController")]
	partial class PickChaptersWindowController
	{
		void ReleaseDesignerOutlets ()
		{
		}
	}
}
