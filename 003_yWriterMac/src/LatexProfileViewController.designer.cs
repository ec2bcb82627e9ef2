using Foundation;

namespace yWriterMac
{
	[Register("LatexProfileViewController")]
	partial class LatexProfileViewController
	{
		void ReleaseDesignerOutlets()
		{
		}
	}
}
