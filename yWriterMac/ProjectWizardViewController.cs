/*
 * Runs a five-page new-project wizard whose pages are five stacked boxes, with one visible at a
 * time. CurrentPage drives everything. Next asks ConfirmPageOK to validate the current page before
 * moving on, while Back steps back without any check. DisplayCurrentPage then resets the buttons
 * and visibility for the new page. Pressing Finish on the last page sets dialogResult to OK and
 * closes the window, and the public properties give back the entered values, trimmed.
 */
using System;
using System.IO;
using System.Linq;

using System.Reflection;
using Foundation;
using AppKit;
using CoreGraphics;
using LibLorbetoMac;

namespace yWriterMac
{
	[Register ("ProjectWizardViewController")]
	public class ProjectWizardViewController : NSViewController
	{
		string DefaultPath = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal),"yWriter Projects");
		/// <summary>
		/// Pages run from 1 to LastPage, and DisplayCurrentPage clamps CurrentPage back into that
		/// range.
		/// </summary>
		int CurrentPage = 1;
		int LastPage = 5;

		public string NewProjectFilename
		{
			get 
			{
				// Joins the trimmed folder field with CleanFileRoot plus ".yw7". For example,
				// folder "/Users/x/Books" and title "My Novel", with nothing stripped, give
				// "/Users/x/Books/My Novel.yw7".
				return Path.Combine(this.txtProjectFolder.StringValue.Trim(), CleanFileRoot() + ".yw7");
			}
		}

		public string AuthorName
		{
			get { return this.txtAuthorName.StringValue.Trim();}
		}

		public string ProjectTitle
		{
			get { return this.txtProjectTitle.StringValue.Trim();}
		}

		/// <summary>
		/// Stays Cancel unless Finish is pressed on the last page, so closing the window any other
		/// way reports Cancel.
		/// </summary>
		public DialogResult dialogResult = DialogResult.Cancel;

		#region "Constructors"

		// Called when created via storyboard
		public ProjectWizardViewController (IntPtr handle) : base (handle)
		{
		}
			
		#endregion

		private void cmdPickFolder_Clicked (object sender, EventArgs e)
		{
			string fp = LibLorbetoMac.cFileSel.GetFolder(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Choose or create an empty folder", true);
			// Only a non-empty result replaces the field and re-enables Next, which
			// DisplayCurrentPage turns off on page 4. Otherwise the previous folder and button
			// state are kept.
			if (fp.Length > 0)
			{
				this.txtProjectFolder.StringValue = fp;
				this.cmdNext.Enabled = true;
			}
		}


		private void cmdCancel_Clicked (object sender, EventArgs e)
		{
			this.dialogResult = DialogResult.Cancel;
			this.View.Window.Close();
		}

		private void cmdBack_Clicked (object sender, EventArgs e)
		{
			// Back skips validation. Going below page 1 is undone by the clamp in
			// DisplayCurrentPage.
			this.CurrentPage -= 1;
			DisplayCurrentPage();
		}

		private void cmdNext_Clicked (object sender, EventArgs e)
		{
			// If the page is invalid, CurrentPage stays unchanged, and ConfirmPageOK has already
			// shown the user why.
			if (this.ConfirmPageOK())
			{
				if (this.CurrentPage == this.LastPage)
				{
					// Finish
					this.dialogResult = DialogResult.OK;
					this.View.Window.Close();
				}
				else
				{
					this.CurrentPage += 1;
					this.DisplayCurrentPage();
				}
			}
		}

		private void DisplayCurrentPage()
		{
			if (this.CurrentPage < 1)
			{
				this.CurrentPage = 1;
			}
			if (this.CurrentPage > this.LastPage)
			{
				this.CurrentPage = this.LastPage;
			}
			// The title and enabled state are reset on every page, so the Finish label set on page
			// 5 does not remain after going Back.
			this.cmdNext.SetTitleWithMnemonic("Next >>");
			this.cmdNext.Enabled = true;
			this.cmdBack.Enabled = true;
			if (this.CurrentPage == 1)
			{
				this.cmdBack.Enabled = false;  // Can't go back from page 1
			}

			// Every box is hidden first so that only the one chosen by the switch is visible
			// afterwards.
			this.groupBox1.Hidden = true;
			this.groupBox2.Hidden = true;
			this.groupBox3.Hidden = true;
			this.groupBox4.Hidden = true;
			this.groupBox5.Hidden = true;

			switch (this.CurrentPage)
			{
				case 1:
					this.groupBox1.Hidden = false;
					break;
				case 2:
					this.groupBox2.Hidden = false;
					break;
				case 3:
					this.groupBox3.Hidden = false;
					break;
				case 4:
					this.groupBox4.Hidden = false;
					// Next stays off on the folder page until a folder is picked, because the
					// folder field is read-only.
					this.cmdNext.Enabled = false;
					break;
				case 5:
					// The summary shows the raw field text, so any surrounding spaces the
					// properties would trim still appear here.
					this.lblAuthor.StringValue = "Author: " + this.txtAuthorName.StringValue;
					this.lblTitle.StringValue = "Title: " + this.txtProjectTitle.StringValue;
					this.DisplayProjectFile();
					this.cmdNext.SetTitleWithMnemonic("Finish");
					this.groupBox5.Hidden = false;
					break;
			}
		}

		public override void ViewDidLoad ()
		{
			base.ViewDidLoad ();

			try
			{
				// Do any additional setup after loading the view.
				this.txtProjectFolder.StringValue = "";
				// Read-only so the folder can only be set through the picker, which is also what
				// re-enables Next on page 4.
				this.txtProjectFolder.Editable = false;

				this.cmdCancel.Activated += cmdCancel_Clicked;
				this.cmdBack.Activated += cmdBack_Clicked;
				this.cmdNext.Activated += cmdNext_Clicked;
				this.cmdPickFolder.Activated += cmdPickFolder_Clicked;
				this.txtProjectTitle.Changed += txtProjectTitle_Changed;
				// Line up the forms:
				CGRect rBox1 = this.groupBox1.Frame;
				// Moves each page box to groupBox1's origin while keeping its own size, so all
				// pages occupy the same spot.
				this.groupBox2.Frame = new CGRect (rBox1.X, rBox1.Y, this.groupBox2.Frame.Width, this.groupBox2.Frame.Height);
				this.groupBox3.Frame = new CGRect (rBox1.X, rBox1.Y, this.groupBox3.Frame.Width, this.groupBox3.Frame.Height);
				this.groupBox4.Frame = new CGRect (rBox1.X, rBox1.Y, this.groupBox4.Frame.Width, this.groupBox4.Frame.Height);
				this.groupBox5.Frame = new CGRect (rBox1.X, rBox1.Y, this.groupBox5.Frame.Width, this.groupBox5.Frame.Height);
		
				this.DisplayCurrentPage();
			}
			catch (Exception ex)
			{
				// Setup failures are logged instead of rethrown, which can leave the later
				// handlers unattached or the boxes unaligned.
				modGlobals.cLog.AddAction(ex,MethodBase.GetCurrentMethod());
			}
		}

		private void txtProjectTitle_Changed(Object sender,EventArgs e)
		{
			// Don't do anything
		}

		private bool ConfirmPageOK()
		{
			switch(this.CurrentPage)
			{
				case 1:
					// Splash page OK
					return true;
				case 2:
					// Check that there is a project title
					if (this.txtProjectTitle.StringValue.Length == 0)
					{
						modGlobals.MsgBox("Please specify a project title");
						return false;
					}
					else
					{
						return true;
					}
				case 3:
					// Check that there is an author name
					if (this.txtAuthorName.StringValue.Length == 0)
					{
						modGlobals.MsgBox("Please specify the author's name");
						return false;
					}
					else
					{
						return true;
					}
				case 4:
					// Check that there is a path & it exists
					if (this.txtProjectFolder.StringValue.Length <= 5)
					{
						modGlobals.MsgBox("Please specify a path to store the project in");
						return false;
					}
					else if (!modGlobals.cFile.FolderExists(this.txtProjectFolder.StringValue))
					{
						// Answering Yes creates the folder and lets the page pass. Answering No
						// keeps the user on page 4.
						if (modGlobals.MsgBox("The project folder does not exist. Create it?","Create folder?",MsgBoxStyle.YesNo) == MsgBoxResult.Yes)
						{
							modGlobals.cFile.MkMissingDir(this.txtProjectFolder.StringValue);
						}
						else 
						{
							return false;
						}
					}
					return true;
				case 5:
					// Nothing to check
					return true;
				default:
					// Shouldn't really get here
					return false;
			}
		}

		private void DisplayProjectFile()
		{
			// Preview path for the summary page. It is built like NewProjectFilename, but the
			// folder text is not trimmed.
			this.lblPath.StringValue = Path.Combine(this.txtProjectFolder.StringValue,this.CleanFileRoot().Trim() + ".yw7");
		}

		private string CleanFileRoot()
		{
			// This value is returned if StripBadFileChar throws, because the assignment below
			// never completes.
			string strRoot = "NewProject";

			// An empty title yields "", so the file name would be just ".yw7". Page 2 validation
			// normally prevents this case.
			if (this.txtProjectTitle.StringValue.Length == 0)
			{
				// Shouldn't happen, but just in case...
				return "";
			}
			else
			{
				try
				{
					// Remove disallowed characters
					strRoot = modGlobals.cFile.StripBadFileChar(this.txtProjectTitle.StringValue).Trim();
					// Make sure it's not too long
					if (strRoot.Length > 30)
					{
						strRoot = strRoot.Substring(0,30);
					}
				}
				catch (Exception ex)
				{
					modGlobals.cLog.AddAction(ex,MethodBase.GetCurrentMethod());
				}
				return strRoot.Trim();
			}
		}

		public override void ViewDidDisappear ()
		{
			base.ViewDidDisappear ();

			// Ends the application's modal session when the wizard view goes away, whether Finish
			// or Cancel closed it.
			NSApplication.SharedApplication.StopModal();
		}

		[Outlet]
		NSButton cmdBack { get; set; }

		[Outlet]
		NSButton cmdCancel { get; set; }

		[Outlet]
		NSButton cmdNext { get; set; }

		[Outlet]
		NSButton cmdPickFolder { get; set; }

		[Outlet]
		NSBox groupBox1 { get; set; }

		[Outlet]
		NSBox groupBox2 { get; set; }

		[Outlet]
		NSBox groupBox3 { get; set; }

		[Outlet]
		NSBox groupBox4 { get; set; }

		[Outlet]
		NSBox groupBox5 { get; set; }

		[Outlet]
		NSTextField lblAuthor { get; set; }

		[Outlet]
		NSTextField lblPath { get; set; }

		[Outlet]
		NSTextField lblTitle { get; set; }

		[Outlet]
		NSTextField txtAuthorName { get; set; }

		[Outlet]
		NSTextField txtProjectFolder { get; set; }

		[Outlet]
		NSTextField txtProjectTitle { get; set; }

		void ReleaseDesignerOutlets ()
		{
			// Each outlet is disposed and set to null, and the null checks make a second call do
			// nothing.
			if (cmdBack != null) {
				cmdBack.Dispose ();
				cmdBack = null;
			}

			if (cmdCancel != null) {
				cmdCancel.Dispose ();
				cmdCancel = null;
			}

			if (cmdNext != null) {
				cmdNext.Dispose ();
				cmdNext = null;
			}

			if (cmdPickFolder != null) {
				cmdPickFolder.Dispose ();
				cmdPickFolder = null;
			}

			if (groupBox1 != null) {
				groupBox1.Dispose ();
				groupBox1 = null;
			}

			if (groupBox2 != null) {
				groupBox2.Dispose ();
				groupBox2 = null;
			}

			if (groupBox3 != null) {
				groupBox3.Dispose ();
				groupBox3 = null;
			}

			if (groupBox4 != null) {
				groupBox4.Dispose ();
				groupBox4 = null;
			}

			if (groupBox5 != null) {
				groupBox5.Dispose ();
				groupBox5 = null;
			}

			if (txtAuthorName != null) {
				txtAuthorName.Dispose ();
				txtAuthorName = null;
			}

			if (txtProjectFolder != null) {
				txtProjectFolder.Dispose ();
				txtProjectFolder = null;
			}

			if (txtProjectTitle != null) {
				txtProjectTitle.Dispose ();
				txtProjectTitle = null;
			}

			if (lblAuthor != null) {
				lblAuthor.Dispose ();
				lblAuthor = null;
			}

			if (lblTitle != null) {
				lblTitle.Dispose ();
				lblTitle = null;
			}

			if (lblPath != null) {
				lblPath.Dispose ();
				lblPath = null;
			}
		}
	}
}
