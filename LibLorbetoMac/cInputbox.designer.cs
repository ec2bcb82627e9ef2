using Foundation;
using AppKit;

namespace LibLorbetoMac
{
    [Register("InputBoxWindowController")]
    partial class InputBoxWindowController
    {
        void ReleaseDesignerOutlets()
        {
        }
    }

    [Register("InputBoxViewController")]
    partial class InputBoxViewController
    {
        [Outlet]
        AppKit.NSTextField lblPrompt { get; set; }

        [Outlet]
        AppKit.NSTextField txtEntry { get; set; }

        [Action("cmdCancel_Clicked:")]
        partial void cmdCancel_Clicked(AppKit.NSButton sender);

        [Action("cmdOk_Clicked:")]
        partial void cmdOk_Clicked(AppKit.NSButton sender);

        void ReleaseDesignerOutlets()
        {
            if (txtEntry != null)
            {
                txtEntry.Dispose();
                txtEntry = null;
            }

            if (lblPrompt != null)
            {
                lblPrompt.Dispose();
                lblPrompt = null;
            }
        }
    }
}
