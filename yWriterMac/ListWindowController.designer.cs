using Foundation;

namespace yWriterMac
{
	[Register ("ListWindowController")]
	partial class ListWindowController
	{
		void ReleaseDesignerOutlets ()
		{
		}
	}
}
