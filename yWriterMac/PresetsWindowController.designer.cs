using Foundation;

namespace yWriterMac
{
	[Register ("PresetsWindowController")]
	partial class PresetsWindowController
	{
		void ReleaseDesignerOutlets ()
		{
		}
	}
}
