using Foundation;

namespace yWriterMac
{
	[Register ("EditLocationViewController")]
	partial class EditLocationViewController
	{
		[Outlet]
		AppKit.NSImageView picImage { get; set; }

		[Outlet]
		AppKit.NSTextField txtAKA { get; set; }

		[Outlet]
		AppKit.NSTextView txtDesc { get; set; }

		[Outlet]
		AppKit.NSTextField txtTags { get; set; }

		[Outlet]
		AppKit.NSTextField txtTitle { get; set; }

		[Action ("cmdCancel_Clicked:")]
		partial void cmdCancel_Clicked (AppKit.NSButton sender);

		[Action ("cmdOk_Clicked:")]
		partial void cmdOk_Clicked (AppKit.NSButton sender);
		
		void ReleaseDesignerOutlets ()
		{
			if (picImage != null) {
				picImage.Dispose ();
				picImage = null;
			}

			if (txtAKA != null) {
				txtAKA.Dispose ();
				txtAKA = null;
			}

			if (txtDesc != null) {
				txtDesc.Dispose ();
				txtDesc = null;
			}

			if (txtTitle != null) {
				txtTitle.Dispose ();
				txtTitle = null;
			}

			if (txtTags != null) {
				txtTags.Dispose ();
				txtTags = null;
			}
		}
	}
}
