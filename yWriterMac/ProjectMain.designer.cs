using Foundation;

namespace yWriterMac
{
	[Register("ProjectMain")]
	partial class ProjectMain
	{
		void ReleaseDesignerOutlets()
		{
		}
	}
}
