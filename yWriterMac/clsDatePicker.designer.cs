namespace yWriterMac
{
	partial class clsDatePicker
	{
		void ReleaseDesignerOutlets ()
		{
		}
	}
}
