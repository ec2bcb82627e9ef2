/*
 * Shows the registration window modally and checks the saved name and serial against the shared
 * registration object.
 */
using AppKit;
using Foundation;

namespace LibLorbetoMac
{
	public static class Register
	{
		public static void Show(string ProgramPrefix, string ProgramName, NSObject sender)
		{
			var frmReg = modGlobals.GetWindowController("frmReg", "Register") as frmRegWindowController;
			var frmRegView = frmReg.ContentViewController as frmRegViewController;
			frmRegView.strPrefix = ProgramPrefix;
			frmRegView.strProgram = ProgramName;
			// This call blocks until the view controller calls StopModal as its view disappears;
			// the prefix and program must be set first, because the view reads them as it appears.
			NSApplication.SharedApplication.RunModalForWindow(frmReg.Window);
		}

		public static bool PassedReg(string ProgramPrefix)
		{
			string Name;
			string Serial;
			Name = modGlobals.cDecrypt.DecryptWithUnwrapW(modGlobals.cSettings.sGet("RegName", ""));
			Serial = modGlobals.cDecrypt.DecryptWithUnwrapW(modGlobals.cSettings.sGet("RegSer", ""));
			return modGlobals.cReg.PassedReg(ProgramPrefix, Name, Serial);
		}

	}
}
