using Foundation;

namespace yWriterMac
{
	[Register ("EditLocationWindowController")]
	partial class EditLocationWindowController
	{
		void ReleaseDesignerOutlets ()
		{
		}
	}
}
