using Foundation;

namespace yWriterMac
{
	[Register ("ProjectSettingsViewController")]
	partial class ProjectSettingsViewController
	{
		[Outlet]
		AppKit.NSButton chkConvertDoubleQuotes { get; set; }

		[Outlet]
		AppKit.NSButton chkHtmlUnicode { get; set; }

		[Outlet]
		AppKit.NSButton chkPassword { get; set; }

		[Outlet]
		AppKit.NSButton chkSuppressChapterTitles { get; set; }

		[Outlet]
		AppKit.NSComboBox cmbHtmlEncoding { get; set; }

		[Outlet]
		AppKit.NSComboBox cmbHtmlSceneDivider { get; set; }

		[Outlet]
		AppKit.NSComboBox cmbLatexSceneDivider { get; set; }

		[Outlet]
		clsDatePicker dtpDL1Begin { get; set; }

		[Outlet]
		clsDatePicker dtpDL1End { get; set; }

		[Outlet]
		clsDatePicker dtpDL2Begin { get; set; }

		[Outlet]
		clsDatePicker dtpDL2End { get; set; }

		[Outlet]
		clsDatePicker dtpDL3Begin { get; set; }

		[Outlet]
		clsDatePicker dtpDL3End { get; set; }

		[Outlet]
		clsDatePicker dtpDL4Begin { get; set; }

		[Outlet]
		clsDatePicker dtpDL4End { get; set; }

		[Outlet]
		clsDatePicker dtpDL5Begin { get; set; }

		[Outlet]
		clsDatePicker dtpDL5End { get; set; }

		[Outlet]
		AppKit.NSTextField lblDeadline1 { get; set; }

		[Outlet]
		AppKit.NSTextField lblDeadline2 { get; set; }

		[Outlet]
		AppKit.NSTextField lblDeadline3 { get; set; }

		[Outlet]
		AppKit.NSTextField lblDeadline4 { get; set; }

		[Outlet]
		AppKit.NSButton optYW5 { get; set; }

		[Outlet]
		AppKit.NSButton optYW6 { get; set; }

		[Outlet]
		AppKit.NSButton optYW7 { get; set; }

		[Outlet]
		AppKit.NSTextField txtAppendToEbookExportPath { get; set; }

		[Outlet]
		AppKit.NSTextField txtAuthorBio { get; set; }

		[Outlet]
		AppKit.NSTextField txtAuthorName { get; set; }

		[Outlet]
		AppKit.NSTextField txtField1 { get; set; }

		[Outlet]
		AppKit.NSTextField txtField2 { get; set; }

		[Outlet]
		AppKit.NSTextField txtField3 { get; set; }

		[Outlet]
		AppKit.NSTextField txtField4 { get; set; }

		[Outlet]
		AppKit.NSTextField txtLatexHeaderFile { get; set; }

		[Outlet]
		AppKit.NSTextField txtPassword { get; set; }

		[Outlet]
		AppKit.NSTextField txtPassword2 { get; set; }

		[Outlet]
		AppKit.NSTextField txtProjectDesc { get; set; }

		[Outlet]
		AppKit.NSTextField txtTitle { get; set; }

		[Action ("cmdCancel_Clicked:")]
		partial void cmdCancel_Clicked (AppKit.NSButton sender);

		[Action ("cmdCreateCSS:")]
		partial void cmdCreateCSS (AppKit.NSButton sender);

		[Action ("cmdDefaultLatexHeader_Clicked:")]
		partial void cmdDefaultLatexHeader_Clicked (AppKit.NSButton sender);

		[Action ("cmdLatexEdit_Clicked:")]
		partial void cmdLatexEdit_Clicked (AppKit.NSButton sender);

		[Action ("cmdLatexHelp_Clicked:")]
		partial void cmdLatexHelp_Clicked (AppKit.NSButton sender);

		[Action ("cmdOk_Clicked:")]
		partial void cmdOk_Clicked (AppKit.NSButton sender);

		[Action ("cmdSelectLatexHeader_Clicked:")]
		partial void cmdSelectLatexHeader_Clicked (AppKit.NSButton sender);
		
		void ReleaseDesignerOutlets ()
		{
			if (chkConvertDoubleQuotes != null) {
				chkConvertDoubleQuotes.Dispose ();
				chkConvertDoubleQuotes = null;
			}

			if (chkHtmlUnicode != null) {
				chkHtmlUnicode.Dispose ();
				chkHtmlUnicode = null;
			}

			if (chkPassword != null) {
				chkPassword.Dispose ();
				chkPassword = null;
			}

			if (chkSuppressChapterTitles != null) {
				chkSuppressChapterTitles.Dispose ();
				chkSuppressChapterTitles = null;
			}

			if (cmbHtmlEncoding != null) {
				cmbHtmlEncoding.Dispose ();
				cmbHtmlEncoding = null;
			}

			if (cmbHtmlSceneDivider != null) {
				cmbHtmlSceneDivider.Dispose ();
				cmbHtmlSceneDivider = null;
			}

			if (cmbLatexSceneDivider != null) {
				cmbLatexSceneDivider.Dispose ();
				cmbLatexSceneDivider = null;
			}

			if (dtpDL1Begin != null) {
				dtpDL1Begin.Dispose ();
				dtpDL1Begin = null;
			}

			if (dtpDL1End != null) {
				dtpDL1End.Dispose ();
				dtpDL1End = null;
			}

			if (dtpDL2Begin != null) {
				dtpDL2Begin.Dispose ();
				dtpDL2Begin = null;
			}

			if (dtpDL2End != null) {
				dtpDL2End.Dispose ();
				dtpDL2End = null;
			}

			if (dtpDL3Begin != null) {
				dtpDL3Begin.Dispose ();
				dtpDL3Begin = null;
			}

			if (dtpDL3End != null) {
				dtpDL3End.Dispose ();
				dtpDL3End = null;
			}

			if (dtpDL4Begin != null) {
				dtpDL4Begin.Dispose ();
				dtpDL4Begin = null;
			}

			if (dtpDL4End != null) {
				dtpDL4End.Dispose ();
				dtpDL4End = null;
			}

			if (dtpDL5Begin != null) {
				dtpDL5Begin.Dispose ();
				dtpDL5Begin = null;
			}

			if (dtpDL5End != null) {
				dtpDL5End.Dispose ();
				dtpDL5End = null;
			}

			if (lblDeadline1 != null) {
				lblDeadline1.Dispose ();
				lblDeadline1 = null;
			}

			if (lblDeadline2 != null) {
				lblDeadline2.Dispose ();
				lblDeadline2 = null;
			}

			if (lblDeadline3 != null) {
				lblDeadline3.Dispose ();
				lblDeadline3 = null;
			}

			if (lblDeadline4 != null) {
				lblDeadline4.Dispose ();
				lblDeadline4 = null;
			}

			if (optYW5 != null) {
				optYW5.Dispose ();
				optYW5 = null;
			}

			if (optYW6 != null) {
				optYW6.Dispose ();
				optYW6 = null;
			}

			if (optYW7 != null) {
				optYW7.Dispose ();
				optYW7 = null;
			}

			if (txtAuthorBio != null) {
				txtAuthorBio.Dispose ();
				txtAuthorBio = null;
			}

			if (txtAuthorName != null) {
				txtAuthorName.Dispose ();
				txtAuthorName = null;
			}

			if (txtField1 != null) {
				txtField1.Dispose ();
				txtField1 = null;
			}

			if (txtField2 != null) {
				txtField2.Dispose ();
				txtField2 = null;
			}

			if (txtField3 != null) {
				txtField3.Dispose ();
				txtField3 = null;
			}

			if (txtField4 != null) {
				txtField4.Dispose ();
				txtField4 = null;
			}

			if (txtLatexHeaderFile != null) {
				txtLatexHeaderFile.Dispose ();
				txtLatexHeaderFile = null;
			}

			if (txtPassword != null) {
				txtPassword.Dispose ();
				txtPassword = null;
			}

			if (txtPassword2 != null) {
				txtPassword2.Dispose ();
				txtPassword2 = null;
			}

			if (txtProjectDesc != null) {
				txtProjectDesc.Dispose ();
				txtProjectDesc = null;
			}

			if (txtTitle != null) {
				txtTitle.Dispose ();
				txtTitle = null;
			}

			if (txtAppendToEbookExportPath != null) {
				txtAppendToEbookExportPath.Dispose ();
				txtAppendToEbookExportPath = null;
			}
		}
	}
}
