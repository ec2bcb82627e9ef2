/*
 * Window controller for the updater. It hands update checks to its content view controller, which
 * WindowDidLoad captures.
 */
using System;
using System.Reflection;
using AppKit;
using Foundation;

namespace LibLorbetoMac
{
	[Register("frmUpdaterWindowController")]
	public class frmUpdaterWindowController : NSWindowController
	{
		public frmUpdaterViewController Updater;
		public frmUpdaterWindowController(IntPtr handle) : base(handle)
		{
		}

		public bool CheckForUpdate(bool SuppressForm, string UpdateURL, string DetailsURL, string UpdateFilename, string SaveToFolder, string CurrentVersion, string CurrentAppName)
		{
			try
			{
				// With SuppressForm set, the window is hidden before the check runs.
				if (SuppressForm)
				{
					Updater.View.Window.IsVisible = false;
				}
				return Updater.CheckForUpdate(SuppressForm, UpdateURL, DetailsURL, UpdateFilename, SaveToFolder, CurrentVersion, CurrentAppName);
			}
			catch (Exception E)
			{
				modGlobals.cLog.AddAction(E,
					MethodBase.GetCurrentMethod());
				// Any exception, including one caused by Updater still being null before
				// WindowDidLoad, is logged and reported as no update.
				return false;
			}
		}

		public override void WindowDidLoad()
		{
			Updater = this.Window.ContentViewController as frmUpdaterViewController;
		}

		void ReleaseDesignerOutlets()
		{
		}
	}
}
