using Foundation;

namespace yWriterMac
{
	[Register("frmMain")]
	partial class frmMain
	{
		void ReleaseDesignerOutlets()
		{
		}
	}
}
