/*
 * Edits two stored paths, IncludesPath and EbookExportPath, in a modal dialog. ViewDidLoad fills
 * the fields from modGlobals.cSettings, using empty text when a setting is unset. OK writes both
 * values back and Cancel closes without writing anything. dialogResult records which of the two
 * buttons closed the dialog.
 */
using System;

using Foundation;
using AppKit;
using LibLorbetoMac;

namespace yWriterMac
{
	[Register ("SettingsViewController")]
	public class SettingsViewController : NSViewController
	{
		public SettingsViewController (IntPtr handle) : base (handle)
		{
		}

		/// <summary>
		/// Stays Cancel unless OK is pressed, so closing the window any other way also reports
		/// Cancel.
		/// </summary>
		public DialogResult dialogResult = DialogResult.Cancel;

		private void cmdCancel_Clicked (object sender, EventArgs e)
		{
			this.dialogResult = DialogResult.Cancel;
			// Don't do any updates, just go
			View.Window.Close();
		}

		private void cmdOk_Clicked (object sender, EventArgs e)
		{
			// Save the values on the form
			modGlobals.cSettings.sSet("IncludesPath",this.txtIncludesPath.StringValue);
			// Values are stored exactly as typed, with no trimming or check that the folder
			// exists.
			modGlobals.cSettings.sSet("EbookExportPath",this.txtEbookExportPath.StringValue);
			this.dialogResult = DialogResult.OK;
			View.Window.Close();
		}

		public override void ViewDidLoad ()
		{
			base.ViewDidLoad ();

			// Do any additional setup after loading the view.
			this.cmdCancel.Activated += cmdCancel_Clicked;
			this.cmdOk.Activated += cmdOk_Clicked;
			this.txtIncludesPath.StringValue = modGlobals.cSettings.sGet("IncludesPath","");
			this.txtEbookExportPath.StringValue = modGlobals.cSettings.sGet("EbookExportPath","");
		}

		public override void ViewDidDisappear ()
		{
			base.ViewDidDisappear ();

			// Ends the modal session once the view disappears, whichever button closed it.
			NSApplication.SharedApplication.StopModal();
		}

		[Outlet]
		NSButton cmdCancel { get; set; }

		[Outlet]
		NSButton cmdOk { get; set; }

		[Outlet]
		NSTextField txtEbookExportPath { get; set; }

		[Outlet]
		NSTextField txtIncludesPath { get; set; }

		void ReleaseDesignerOutlets ()
		{
			if (cmdCancel != null) {
				cmdCancel.Dispose ();
				cmdCancel = null;
			}

			if (cmdOk != null) {
				cmdOk.Dispose ();
				cmdOk = null;
			}

			if (txtIncludesPath != null) {
				txtIncludesPath.Dispose ();
				txtIncludesPath = null;
			}

			if (txtEbookExportPath != null) {
				txtEbookExportPath.Dispose ();
				txtEbookExportPath = null;
			}
		}
	}
}
