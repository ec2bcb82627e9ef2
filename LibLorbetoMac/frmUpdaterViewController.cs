/*
 * Runs the updater window. The constructor routes events from the updater and internet objects to
 * the window's labels. CheckForUpdate stores the URLs, file name, folder, program name and version
 * in fields, and the Check Again, Download and Show Details buttons reuse those fields, so
 * CheckForUpdate must run before any of them. The download buttons set mvarInstall before starting
 * a download, and the downloaded-file handler reads it to decide whether to run the saved file.
 */
using System;
using AppKit;
using Foundation;
using LibLorbeto;
using LibLorbeto.Updater;
using System.Linq;
using System.Reflection;
using System.IO;
using System.Security.Cryptography;

namespace LibLorbetoMac
{
	[Register("frmUpdaterViewController")]
	public class frmUpdaterViewController : NSViewController
	{
		clsUpdater cUpdater = new clsUpdater();
		clsInternet cInternet = new clsInternet();
		bool mvarShowDonationReminder;
		string mvarAppName = "";
		string mvarAppVersion = "";
		string mvarUpdateFileURL = "";
		string mvarDetailsURL = "";
		string mvarDownloadURL = "";
		string mvarUpdateFilename = "";
		string mvarSaveToFolder = "";
		bool mvarInstall;

		public event EventHandler Status;

		public event EventHandler InstallFile;

		public event EventHandler fClosed;

		public event EventHandler SaveSettings;

		public event EventHandler NewVersionAvailable;

		#region Constructors

		// Called when created from unmanaged code
		public frmUpdaterViewController(IntPtr handle) : base(handle)
		{
			// Progress messages from the internet object appear in the details box, which is made
			// visible for them.
			cInternet.Progress += cInternet_ErrorMsg;
			cUpdater.DownloadedFile += cUpdater_DownloadedFile;
			cUpdater.ShowOnStatus += cUpdater_ShowOnStatus;
			cUpdater.BringFormToFront += cUpdater_BringFormToFront;
			cUpdater.Progress += cUpdater_ShowProgress;
			cUpdater.ShowOnLatest += cUpdater_ShowOnLatest;
		}
		#endregion

		void cUpdater_DownloadedFile()
		{
			// The saved path is rebuilt from the same folder and file name that the download
			// buttons used.
			if (mvarInstall) modGlobals.cFile.RunFile(Path.Combine(mvarSaveToFolder, mvarUpdateFilename));
		}

		void cInternet_ErrorMsg(string Message, InternetState State)
		{
			txtDetails.StringValue = Message;
			txtDetails.Hidden = false;
		}

		bool CheckAgain(bool SuppressForm, string CurrentVersion, string CurrentAppName)
		{
			return CheckForUpdate(SuppressForm, mvarUpdateFileURL, mvarDetailsURL, mvarUpdateFilename, mvarSaveToFolder, CurrentVersion, CurrentAppName);
		}

		void cUpdater_BringFormToFront()
		{
			try
			{
				this.View.Window.DisplayIfNeeded();
			}
			catch (Exception E)
			{
				modGlobals.cLog.AddAction(E,
												MethodBase.GetCurrentMethod());
			}
		}

		void cUpdater_ShowOnLatest(string Message)
		{
			lblLatest.StringValue = Message;
		}

		void cUpdater_ShowOnStatus(string Message, bool IsImportant)
		{
			ShowStatus(Message, IsImportant);
		}

		void cUpdater_ShowProgress(string Message, bool IsError)
		{
			if (IsError)
			{
				lblStatus.TextColor = NSColor.SystemRedColor;
			}
			else
			{
				lblStatus.TextColor = NSColor.SystemGreenColor;
			}
			lblStatus.StringValue = Message;
		}

		void ShowStatus(string Message, bool inGreen)
		{
			if (inGreen)
			{
				lblStatus.TextColor = NSColor.SystemGreenColor;
			}
			else
			{
				lblStatus.TextColor = NSColor.Text;
			}
			// The message goes to both the main status label and the tssStatus field, and then to
			// the Status subscribers with the message as sender.
			lblStatus.StringValue = Message;
			tssStatus.StringValue = Message;

			try
			{
				// Any exception raised while firing Status, including the case where no handler is
				// attached, is logged and does not reach the updater.
				Status.Invoke(Message, EventArgs.Empty);
			}
			catch (Exception E)
			{
				modGlobals.cLog.AddAction(E,
												MethodBase.GetCurrentMethod());
			}
		}

		public bool CheckForUpdate(bool SuppressForm, string UpdateURL, string DetailsURL, string UpdateFilename, string SaveToFolder, string CurrentVersion, string CurrentAppName)
		{
			try
			{
				// Restores the saved check-frequency choice, which defaults to index 0;
				// ViewDidDisappear saves it under the same key. A failure in this block is logged
				// and the check still continues.
				cmbFrequency.SelectItem(modGlobals.cSettings.sGet("UpdateCheckV2Frequency", 0));
				this.View.Window.Title = cSubs.AppName() + " Updater";
				// Both buttons stay disabled while the check runs, and are enabled again both on
				// success and on an exception.
				cmdCheckAgain.Enabled = false;
				cmdShowDetail.Enabled = false;
			}
			catch (Exception E)
			{
				modGlobals.cLog.AddAction(E,
												MethodBase.GetCurrentMethod());
			}




			try
			{
				txtDetails.StringValue = "";
				lblStatus.StringValue = "";
				this.mvarAppVersion = CurrentVersion;
				this.mvarAppName = CurrentAppName;
				this.mvarUpdateFileURL = UpdateURL;
				this.mvarDetailsURL = DetailsURL;
				this.mvarUpdateFilename = UpdateFilename;
				// Keeps everything up to and including the last slash:
				// ".../versions/App_current.txt" with "App.dmg" gives ".../versions/App.dmg". With
				// no slash, LastIndexOf returns -1, and only the file name remains.
				this.mvarDownloadURL = UpdateURL.Substring(0, UpdateURL.LastIndexOf('/') + 1) + UpdateFilename;
				this.mvarSaveToFolder = SaveToFolder;
				// This fallback runs after mvarAppVersion has been stored, so Check Again passes
				// the empty version again and repeats the fallback.
				if (CurrentVersion.Length == 0)
				{
					CurrentVersion = cSubs.AppVersion();
				}
				lblProgram.StringValue = mvarAppName + " version " + CurrentVersion;
				// All arguments pass through unchanged, and the updater's answer becomes this
				// method's result.
				bool Newer = cUpdater.NewVersionAvailable(SuppressForm, UpdateURL, DetailsURL, UpdateFilename, SaveToFolder, CurrentVersion, CurrentAppName);
				cmdCheckAgain.Enabled = true;
				cmdShowDetail.Enabled = true;
				return Newer;

			}
			catch (Exception E)
			{
				cmdCheckAgain.Enabled = true;
				cmdShowDetail.Enabled = true;
				// The exception text is shown on the status line, and the method reports that no
				// newer version exists.
				ShowStatus(E.Message, true);
				return false;
			}

		}

		public override void ViewWillAppear()
		{
		}

		public override void ViewDidAppear()
		{
		}

		public override void ViewDidDisappear()
		{
			base.ViewDidDisappear();
			// Saves the frequency index that CheckForUpdate restored, then ends the application's
			// current modal session.
			modGlobals.cSettings.sSet("UpdateCheckV2Frequency", (int)cmbFrequency.SelectedIndex);
			NSApplication.SharedApplication.StopModal();
		}

		[Outlet]
		NSComboBox cmbFrequency { get; set; }

		[Outlet]
		NSComboBox cmdCheck_Clicked { get; set; }

		[Outlet]
		NSButton cmdCheckAgain { get; set; }

		[Outlet]
		NSButton cmdShowDetail { get; set; }

		[Outlet]
		NSTextField lblLatest { get; set; }

		[Outlet]
		NSTextField lblProgram { get; set; }

		[Outlet]
		NSTextField lblStatus { get; set; }

		[Outlet]
		NSTextField tssFreeware { get; set; }

		[Outlet]
		NSTextField tssStatus { get; set; }

		[Outlet]
		NSTextField txtDetails { get; set; }

		[Action("cmdCheckAgain_Clicked:")]
		void cmdCheckAgain_Clicked(NSButton sender)
		{
			CheckAgain(false, mvarAppVersion, mvarAppName);
		}

		[Action("cmdDownloadAndInstall_Clicked:")]
		void cmdDownloadAndInstall_Clicked(NSObject sender)
		{
			string LocalFilename = Path.Combine(mvarSaveToFolder, mvarUpdateFilename);
			// Set before the download starts, so the completion handler sees the choice.
			mvarInstall = true;
			cUpdater.StartDownloadAsync(mvarDownloadURL, LocalFilename);
		}

		[Action("cmdDownloadOnly_Clicked:")]
		void cmdDownloadOnly_Clicked(NSButton sender)
		{
			mvarInstall = false;
			string LocalFilename = Path.Combine(mvarSaveToFolder, mvarUpdateFilename);
			cUpdater.StartDownloadAsync(mvarDownloadURL, LocalFilename);

		}

		[Action("cmdExit_Clicked:")]
		void cmdExit_Clicked(NSButton sender)
		{
			this.View.Window.Close();
		}

		[Action("cmdProxy_Clicked:")]
		void cmdProxy_Clicked(NSButton sender)
		{
		}

		[Action("cmdShowDetails_Clicked:")]
		void cmdShowDetails_Clicked(NSButton sender)
		{
			try
			{
				txtDetails.Hidden = false;
				txtDetails.StringValue = "Retrieving info...";
				// The placeholder text is replaced as soon as ReadVersionInfo returns; any
				// exception from it is shown in a message box.
				txtDetails.StringValue = cUpdater.ReadVersionInfo(mvarDetailsURL);
			}
			catch (Exception E)
			{
				modGlobals.MsgBox(E.Message);
			}
		}

		void ReleaseDesignerOutlets()
		{
			if (cmbFrequency != null)
			{
				cmbFrequency.Dispose();
				cmbFrequency = null;
			}

			if (cmdCheck_Clicked != null)
			{
				cmdCheck_Clicked.Dispose();
				cmdCheck_Clicked = null;
			}

			if (cmdCheckAgain != null)
			{
				cmdCheckAgain.Dispose();
				cmdCheckAgain = null;
			}

			if (cmdShowDetail != null)
			{
				cmdShowDetail.Dispose();
				cmdShowDetail = null;
			}

			if (lblLatest != null)
			{
				lblLatest.Dispose();
				lblLatest = null;
			}

			if (lblStatus != null)
			{
				lblStatus.Dispose();
				lblStatus = null;
			}

			if (lblProgram != null)
			{
				lblProgram.Dispose();
				lblProgram = null;
			}

			if (tssFreeware != null)
			{
				tssFreeware.Dispose();
				tssFreeware = null;
			}

			if (tssStatus != null)
			{
				tssStatus.Dispose();
				tssStatus = null;
			}

			if (txtDetails != null)
			{
				txtDetails.Dispose();
				txtDetails = null;
			}
		}
	}
}
