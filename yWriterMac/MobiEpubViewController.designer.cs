using Foundation;

namespace yWriterMac
{
	[Register ("MobiEpubViewController")]
	partial class MobiEpubViewController
	{
		[Outlet]
		AppKit.NSButton cmdAuthorToSort { get; set; }

		[Outlet]
		AppKit.NSButton cmdOk { get; set; }

		[Outlet]
		AppKit.NSButton cmdPickCalibre { get; set; }

		[Outlet]
		AppKit.NSButton cmdPickCover { get; set; }

		[Outlet]
		AppKit.NSButton cmdSave { get; set; }

		[Outlet]
		AppKit.NSButton cmdTitleToSort { get; set; }

		[Outlet]
		clsDatePicker DatePickerPubDate { get; set; }

		[Outlet]
		AppKit.NSTextField lblCalibre { get; set; }

		[Outlet]
		AppKit.NSTextField txtAuthor { get; set; }

		[Outlet]
		AppKit.NSTextField txtAuthorSort { get; set; }

		[Outlet]
		AppKit.NSTextField txtBlurb { get; set; }

		[Outlet]
		AppKit.NSTextField txtCalibrePath { get; set; }

		[Outlet]
		AppKit.NSTextField txtCoverFile { get; set; }

		[Outlet]
		AppKit.NSTextField txtEpubISBN { get; set; }

		[Outlet]
		AppKit.NSTextField txtEpubParam { get; set; }

		[Outlet]
		AppKit.NSTextField txtEpubPrefix { get; set; }

		[Outlet]
		AppKit.NSTextField txtExportName { get; set; }

		[Outlet]
		AppKit.NSTextField txtLanguage { get; set; }

		[Outlet]
		AppKit.NSTextFieldCell txtMobiISBN { get; set; }

		[Outlet]
		AppKit.NSTextField txtMobiParam { get; set; }

		[Outlet]
		AppKit.NSTextFieldCell txtMobiPrefix { get; set; }

		[Outlet]
		AppKit.NSTextField txtPublisher { get; set; }

		[Outlet]
		AppKit.NSTextField txtSeriesName { get; set; }

		[Outlet]
		AppKit.NSTextField txtSeriesNumber { get; set; }

		[Outlet]
		AppKit.NSTextField txtTags { get; set; }

		[Outlet]
		AppKit.NSTextField txtTitle { get; set; }

		[Outlet]
		AppKit.NSTextField txtTitleSort { get; set; }

		void ReleaseDesignerOutlets ()
		{
			if (cmdAuthorToSort != null) {
				cmdAuthorToSort.Dispose ();
				cmdAuthorToSort = null;
			}

			if (cmdOk != null) {
				cmdOk.Dispose ();
				cmdOk = null;
			}

			if (cmdPickCalibre != null) {
				cmdPickCalibre.Dispose ();
				cmdPickCalibre = null;
			}

			if (cmdPickCover != null) {
				cmdPickCover.Dispose ();
				cmdPickCover = null;
			}

			if (cmdSave != null) {
				cmdSave.Dispose ();
				cmdSave = null;
			}

			if (cmdTitleToSort != null) {
				cmdTitleToSort.Dispose ();
				cmdTitleToSort = null;
			}

			if (DatePickerPubDate != null) {
				DatePickerPubDate.Dispose ();
				DatePickerPubDate = null;
			}

			if (lblCalibre != null) {
				lblCalibre.Dispose ();
				lblCalibre = null;
			}

			if (txtAuthor != null) {
				txtAuthor.Dispose ();
				txtAuthor = null;
			}

			if (txtAuthorSort != null) {
				txtAuthorSort.Dispose ();
				txtAuthorSort = null;
			}

			if (txtBlurb != null) {
				txtBlurb.Dispose ();
				txtBlurb = null;
			}

			if (txtCalibrePath != null) {
				txtCalibrePath.Dispose ();
				txtCalibrePath = null;
			}

			if (txtCoverFile != null) {
				txtCoverFile.Dispose ();
				txtCoverFile = null;
			}

			if (txtEpubISBN != null) {
				txtEpubISBN.Dispose ();
				txtEpubISBN = null;
			}

			if (txtEpubPrefix != null) {
				txtEpubPrefix.Dispose ();
				txtEpubPrefix = null;
			}

			if (txtExportName != null) {
				txtExportName.Dispose ();
				txtExportName = null;
			}

			if (txtMobiISBN != null) {
				txtMobiISBN.Dispose ();
				txtMobiISBN = null;
			}

			if (txtMobiPrefix != null) {
				txtMobiPrefix.Dispose ();
				txtMobiPrefix = null;
			}

			if (txtPublisher != null) {
				txtPublisher.Dispose ();
				txtPublisher = null;
			}

			if (txtSeriesName != null) {
				txtSeriesName.Dispose ();
				txtSeriesName = null;
			}

			if (txtSeriesNumber != null) {
				txtSeriesNumber.Dispose ();
				txtSeriesNumber = null;
			}

			if (txtTags != null) {
				txtTags.Dispose ();
				txtTags = null;
			}

			if (txtTitle != null) {
				txtTitle.Dispose ();
				txtTitle = null;
			}

			if (txtTitleSort != null) {
				txtTitleSort.Dispose ();
				txtTitleSort = null;
			}

			if (txtLanguage != null) {
				txtLanguage.Dispose ();
				txtLanguage = null;
			}

			if (txtEpubParam != null) {
				txtEpubParam.Dispose ();
				txtEpubParam = null;
			}

			if (txtMobiParam != null) {
				txtMobiParam.Dispose ();
				txtMobiParam = null;
			}
		}
	}
}
