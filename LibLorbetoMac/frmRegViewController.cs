/*
 * Drives the registration dialog. It shows the saved name and serial, checks new entries against
 * the shared registration object, saves entries that pass in encrypted form, and opens the
 * ordering page. Register.Show sets strPrefix and strProgram before the view appears.
 */
using System;
using System.Linq;

using AppKit;
using Foundation;

namespace LibLorbetoMac
{
	[Register("frmRegViewController")]
	public class frmRegViewController : NSViewController
	{
		/// <summary>
		/// Set to OK only after a successful check, and to Cancel by the cancel button.
		/// </summary>
		public DialogResult dialogResult;
		public string strPrefix;
		public string strProgram;

		#region Constructors

		// Called when created from unmanaged code
		public frmRegViewController(IntPtr handle) : base(handle)
		{
		}
		#endregion

		public override void ViewWillAppear()
		{
			base.ViewWillAppear();
			// The label's text holds "SOFTWARE" as a placeholder, which is replaced by the program
			// name.
			lblAbout.StringValue = lblAbout.StringValue.Replace("SOFTWARE", strProgram);
			txtName.StringValue = modGlobals.cDecrypt.DecryptWithUnwrapW(modGlobals.cSettings.sGet("RegName", ""));
			txtSerial.StringValue = modGlobals.cDecrypt.DecryptWithUnwrapW(modGlobals.cSettings.sGet("RegSer", ""));
		}

		public override void ViewWillDisappear()
		{

		}

		public override void ViewDidDisappear()
		{
			// Ends the modal loop started in Register.Show, whichever way the window was closed.
			NSApplication.SharedApplication.StopModal();
		}

		[Outlet]
		NSTextField lblAbout { get; set; }

		[Outlet]
		NSTextField txtName { get; set; }

		[Outlet]
		NSTextField txtSerial { get; set; }

		[Action("cmdCancel_Clicked:")]
		void cmdCancel_Clicked(NSButton sender)
		{
			dialogResult = DialogResult.Cancel;
			this.View.Window.Close();
		}

		[Action("cmdGetCode_Clicked:")]
		void cmdGetCode_Clicked(NSButton sender)
		{
			// Names that start with "FCharts", in any letter case, go to ProOrder.html; all other
			// names go to their own "<name>_Register.html" page.
			if ( strProgram.StartsWith("FCharts", StringComparison.CurrentCultureIgnoreCase ))
			{
				modGlobals.cWWW.VisitLorbetoCom("ProOrder.html");
				return;
			}
			modGlobals.cWWW.VisitLorbetoCom(strProgram + "_Register.html");
		}

		[Action("cmdOkay_Clicked:")]
		void cmdOkay_Clicked(NSButton sender)
		{
			if (!modGlobals.cReg.PassedReg(strPrefix, txtName.StringValue, txtSerial.StringValue))
			{
				if (modGlobals.cReg.IsTrial)
				{
					modGlobals.MsgBox("Your trial code has expired");
				}
				else
				{
					modGlobals.MsgBox("Invalid registration. Please try again.");
				}
				// After a failed attempt, the calling thread sleeps for five seconds before the
				// dialog responds again.
				modGlobals.cDelay(5);
			}
			else
			{
				// Saved under the same keys that ViewWillAppear and Register.PassedReg decrypt.
				modGlobals.cSettings.sSet("RegName", modGlobals.cEncrypt.EncryptThenWrapW(txtName.StringValue));
				modGlobals.cSettings.sSet("RegSer", modGlobals.cEncrypt.EncryptThenWrapW(txtSerial.StringValue));
				dialogResult = DialogResult.OK;
				this.View.Window.Close();
			}
		}

		void ReleaseDesignerOutlets()
		{
			if (txtName != null)
			{
				txtName.Dispose();
				txtName = null;
			}

			if (txtSerial != null)
			{
				txtSerial.Dispose();
				txtSerial = null;
			}

			if (lblAbout != null)
			{
				lblAbout.Dispose();
				lblAbout = null;
			}
		}
	}
}
