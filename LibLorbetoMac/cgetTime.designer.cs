using Foundation;
using AppKit;

namespace LibLorbetoMac
{
    [Register("GetTimeWindowController")]
    partial class GetTimeWindowController
    {
        void ReleaseDesignerOutlets()
        {
        }
    }

    [Register("GetTimeViewController")]
    partial class GetTimeViewController
    {
        [Outlet]
        AppKit.NSButton cmdCancel { get; set; }

        [Outlet]
        AppKit.NSButton cmdOk { get; set; }

        [Outlet]
        AppKit.NSDatePicker TimePicker { get; set; }

        void ReleaseDesignerOutlets()
        {
            if (TimePicker != null)
            {
                TimePicker.Dispose();
                TimePicker = null;
            }

            if (cmdCancel != null)
            {
                cmdCancel.Dispose();
                cmdCancel = null;
            }

            if (cmdOk != null)
            {
                cmdOk.Dispose();
                cmdOk = null;
            }
        }
    }
}
