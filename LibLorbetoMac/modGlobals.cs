/*
 * Holds the shared service objects and dialog helpers used by the Mac code. Most fields point to
 * the same instances as LibLorbeto.Globals.modGlobals, so settings, log, encryption and
 * registration state are shared with the core library. The file, language, collection, math, web
 * and Mac settings objects are created here. The message, input and window helpers wrap AppKit
 * alerts and storyboards.
 */
using System;
using System.Reflection;
using AppKit;
using Foundation;
using LibLorbeto;
using LibLorbeto.Globals;
using LibLorbeto.SJSpell;
using LibLorbeto.XMLClasses;

namespace LibLorbetoMac
{
	public static class modGlobals
	{
		public static clsFile cFile = new clsFile();
		public static clsLang cLang = new clsLang();
		public static clsRTF cRTF = new clsRTF();

		public static clsSettings cSettings = LibLorbeto.Globals.modGlobals.cSettings;
		public static clsLog cLog = LibLorbeto.Globals.modGlobals.cLog;
		public static clsDecrypt cDecrypt = LibLorbeto.Globals.modGlobals.cDecrypt;
		public static clsEncrypt cEncrypt = LibLorbeto.Globals.modGlobals.cEncrypt;
		public static clsText cText = LibLorbeto.Globals.modGlobals.cText;
		public static clsSpell cSpell = LibLorbeto.Globals.modGlobals.cSpell;
		public static clsReg cReg = LibLorbeto.Globals.modGlobals.cReg;
		public static clsXml cXML = LibLorbeto.Globals.modGlobals.cXML;
		public static clsCollections cCol = new clsCollections();
		public static clsMath cMath = new clsMath();
		public static clsWWW cWWW = new clsWWW();
		/// <summary>
		/// Static initializers run in declaration order, so cSettings is already assigned when this
		/// wrapper is built.
		/// </summary>
		public static clsSettingsMac cSettingsM = new clsSettingsMac( cSettings );

		public static NSColor NSColorFromColor(System.Drawing.Color C)
		{
			return NSColor.FromRgb(C.R, C.G, C.B);
		}

		public static void MsgBox(string strMessage)
		{
			// The one-argument form uses the application name as the alert's title.
			MsgBox(strMessage, cSubs.AppName());
		}

		public static void MsgBox(string strMessage, string strTitle)
		{
			try
			{
				// The title goes in MessageText, the bold heading, and the message goes in
				// InformativeText below it.
				NSAlert MsgWindow = new NSAlert()
				{
					AlertStyle = NSAlertStyle.Warning,
					InformativeText = strMessage,
					MessageText = strTitle
				};

				MsgWindow.RunModal();
			}
			catch (Exception E)
			{
				throw E;
			}
		}

		public static string InputBox(string Prompt, string Title, string DefaultResponse)
		{
			try
			{
				var frmInput = GetWindowController("InputBox") as InputBoxWindowController;
				var frmInputView = frmInput.ContentViewController as InputBoxViewController;
				frmInputView.Init(Prompt, Title, DefaultResponse);
				NSApplication.SharedApplication.RunModalForWindow(frmInput.Window);
				// Any result other than OK returns an empty string.
				if ( frmInputView.dialogResult == DialogResult.OK )
				{
					return frmInputView.strEntry;
				}
				return "";
			}
			catch (Exception E)
			{
				throw E;
			}
		}

		public static MsgBoxResult MsgBox(string strMessage, string strTitle, MsgBoxStyle Style)
		{

			try
			{
				NSAlert MsgWindow = new NSAlert()
				{
					AlertStyle = NSAlertStyle.Warning,
					InformativeText = strMessage,
					MessageText = strTitle
				};

				if (Style == MsgBoxStyle.YesNo)
				{
					// Buttons return 1000, 1001 and so on in the order they are added, so "Yes",
					// added second, returns 1001; "No", added first, is the default button.
					MsgWindow.AddButton("No");
					MsgWindow.AddButton("Yes");
					var Ans = MsgWindow.RunModal();
					if (Ans == 1001)
					{
						return MsgBoxResult.Yes;
					}
					else
					{
						return MsgBoxResult.No;
					}
				}
				else
				{
					// Only YesNo is handled; every other style throws.
					throw new Exception("Unknown msg box style");
				}
			}
			catch (Exception E)
			{
				throw E;
			}
		}

		public static bool IsChecked(NSButton Control)
		{

			// Only On counts as checked; a Mixed state reads as unchecked.
			if (Control.State == NSCellStateValue.On)
			{
				return true;
			}
			else
			{
				return false;
			}
		}

		public static void SetState(NSButton Control, bool MakeChecked)
		{

			if (MakeChecked)
			{
				Control.State = NSCellStateValue.On;
			}
			else
			{
				Control.State = NSCellStateValue.Off;
			}
		}


		// Puts the table's rows, as its delegate shows them, on the general pasteboard: one line a row, columns separated by tabs.
		public static void CopyTable(NSTableView Table)
		{
			var Lines = new System.Collections.Generic.List<string>();
			for (nint Row = 0; Row < Table.RowCount; Row++)
			{
				// Each cell is the view returned by the table's delegate, cast to NSTextField, so
				// this needs a view-based table whose cells are text fields.
				Lines.Add(string.Join("\t", System.Array.ConvertAll(Table.TableColumns(), Col => (Table.Delegate.GetViewForItem(Table, Col, Row) as NSTextField).StringValue)));
			}
			// The pasteboard is cleared before writing; rows are joined with "\n", with no
			// trailing newline.
			NSPasteboard.GeneralPasteboard.ClearContents();
			NSPasteboard.GeneralPasteboard.SetStringForType(string.Join("\n", Lines), NSPasteboard.NSPasteboardTypeString);
		}

		public static void cDelay (int Seconds)
		{
			// Blocks the calling thread; 5 seconds becomes Thread.Sleep(5000).
			System.Threading.Thread.Sleep(Seconds * 1000);
		}

		public static NSWindowController GetWindowController(string StoryBoardname, string SBIdentifier)
		{
			try
			{
				// A null bundle loads the storyboard from the main bundle. On failure, the error
				// is logged and shown, and null is returned, so callers must handle null.
				NSStoryboard sb = NSStoryboard.FromName(StoryBoardname, null);
				return sb.InstantiateControllerWithIdentifier(SBIdentifier) as NSWindowController;
			}
			catch (Exception E)
			{
				cLog.AddAction(E, MethodBase.GetCurrentMethod());
				MsgBox(E.Message);
				return null;
			}
		}




		public static NSWindowController GetWindowController(string StoryBoardname)
		{
			try
			{
				NSStoryboard sb = NSStoryboard.FromName(StoryBoardname, null);
				// Works like the overload above, but creates the storyboard's initial controller
				// instead of a named one.
				return sb.InstantiateInitialController() as NSWindowController;
			}
			catch (Exception E)
			{
				cLog.AddAction(E, MethodBase.GetCurrentMethod());
				MsgBox(E.Message);
				return null;
			}
		}




	}



}
