/*
 * Shows the application log in a text view. On load it has cLog write out its actions, reads the
 * current log file into one string and displays it. Closing the view ends the modal session that
 * shows it.
 */
using System;
using Foundation;
using AppKit;
using LibLorbeto.Globals;
using LibLorbeto.Compat;

namespace LibLorbetoMac
{
	public partial class LogViewerWindowController : NSWindowController
	{
		public LogViewerWindowController (IntPtr handle) : base (handle)
		{
		}
	}

    public partial class LogViewerViewController : NSViewController
    {
        public LogViewerViewController(IntPtr handle) : base(handle)
        {

        }

        public override void ViewDidLoad()
        {
            base.ViewDidLoad();

            string CompleteFile = "";

            try
            {
                modGlobals.cLog.WriteActionsToLog();
                modGlobals.cFile.ReadTextAuto(modGlobals.cLog.CurrentLogFilename, ref CompleteFile, true);



                txtLog.Value = CompleteFile;
            }

            catch (Exception ex)
            {
                // If writing or reading the file fails, the in-memory log joined with CR-LF line
                // breaks is shown instead, and the error message is reported in a message box.
                txtLog.Value = modGlobals.cLog.EntireLog(modCompatGlobals.vbCrLf);

                modGlobals.MsgBox(ex.Message);
            }

        }

        public override void ViewDidDisappear()
        {
            NSApplication.SharedApplication.StopModal();
        }

    }
}
