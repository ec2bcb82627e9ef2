using Foundation;

namespace yWriterMac
{
	[Register ("ProjectSettingsWindowController")]
	partial class ProjectSettingsWindowController
	{
		void ReleaseDesignerOutlets ()
		{
		}
	}
}
