using System.Collections.Generic;
using LibLorbetoMac;

namespace Mac.Tests
{
	// 001's dialogs driven through the host stand-in with typed events.
	public class LibraryDialogTests
	{
		[Theory]
		[InlineData("answer 1001", MsgBoxResult.Yes)]
		[InlineData("answer 1000", MsgBoxResult.No)]
		public void YesNoMessageBoxGivesTheAnswerTyped(string events, MsgBoxResult expected)
		{
			var shown = Driver.Type(events);
			Assert.Equal(expected, modGlobals.MsgBox("Remove the scene?", "Remove", MsgBoxStyle.YesNo));
			Assert.Contains("Remove the scene?", shown.ToString());
		}

		[Theory]
		[InlineData("", "")]
		[InlineData("a.yw7", "a.yw7")]
		[InlineData("a.yw7,b.yw7", "")]
		public void FindSoleFileNeedsExactlyOneMatch(string names, string expected)
		{
			string folder = Directory.CreateTempSubdirectory().FullName;
			File.WriteAllText(Path.Combine(folder, "notes.txt"), "");
			foreach (string n in names.Split(',', StringSplitOptions.RemoveEmptyEntries)) File.WriteAllText(Path.Combine(folder, n), "");
			string found = cFileSel.FindSoleFileWithExtensionInFolder(folder, new List<string> { ".yw7" });
			Assert.Equal(expected == "" ? "" : Path.Combine(folder, expected), found);
		}

		// The window checks when opened; its check button reads the version file again.
		[Theory]
		[InlineData("2.0.1", true)]
		[InlineData("1.5.0", false)]
		public void UpdaterWindowTellsNewerVersionFromSame(string latest, bool expected)
		{
			string folder = Directory.CreateTempSubdirectory().FullName;
			string current = Path.Combine(folder, "versions", "App_current.txt");
			Directory.CreateDirectory(Path.GetDirectoryName(current));
			File.WriteAllText(current, latest + "\n");
			File.WriteAllText(Path.Combine(folder, "versions", "App_details.txt"), "What is new");
			using (var server = new UpdateServer.Server(folder))
			{
				string before = Environment.GetEnvironmentVariable("UPDATE_SERVER");
				Environment.SetEnvironmentVariable("UPDATE_SERVER", server.BaseURL);
				var shown = Driver.Type("show\nclick cmdCheckAgain\nclick cmdShowDetail\nshow\nclose");
				var wc = modGlobals.GetWindowController("frmUpdater") as frmUpdaterWindowController;
				wc.ShowWindow(null);
				Assert.Equal(expected, wc.CheckForUpdate(false, modGlobals.cWWW.GenVersionLink("App", false), modGlobals.cWWW.GenDetailsLink("App", false), "App.pkg", folder, "1.5.0", "App"));
				File.WriteAllText(current, "1.6.0\n");
				NSApplication.SharedApplication.RunModalForWindow(wc.Window);
				Environment.SetEnvironmentVariable("UPDATE_SERVER", before);
				Assert.Contains("lblStatus: " + (expected ? "A new version of App" : "You are using the latest version"), shown.ToString());
				Assert.Contains("lblLatest: Latest version: 1.6.0", shown.ToString());
				Assert.Contains("txtDetails: What is new", shown.ToString());
			}
		}

		[Theory]
		[InlineData("set TimePicker 2026-03-04 14:45:00\nclick cmdOk", 14, 45)]
		[InlineData("click cmdOk", 9, 30)]
		[InlineData("set TimePicker 2026-03-04 14:45:00\nclick cmdCancel", -1, 0)]
		[InlineData("close", -1, 0)]
		public void TimePickerGivesBackTheTimeSet(string events, int hour, int minute)
		{
			Driver.Type(events);
			DateTime result = cGetTime.GetTime(new DateTime(2026, 3, 4, 9, 30, 0, DateTimeKind.Local), false, "Start");
			if (hour < 0) Assert.Equal(new DateTime(0), result);
			else Assert.Equal((hour, minute), (result.Hour, result.Minute));
		}

		// markup -> clsRTF -> stand-in attributed string -> its RTF -> clsRTF; a centred last paragraph keeps its centring.
		[Theory]
		[InlineData("[b]bold[/b] [i]italic[/i] [u]under[/u] [s]strike[/s] plain")]
		[InlineData("[c]Chapter 1[/c]\r\nbody\r\n[pb]\r\n[c]Chapter 2[/c]")]
		public void EditorRichTextRoundTripKeepsMarkup(string markup)
		{
			var box = new clsRichTextBox(IntPtr.Zero);
			box.SetRTFFromMarkup(markup, 0, new LibLorbeto.RTB.Font("Palatino", 14));
			Assert.Equal(markup, box.GetMarkup());
		}
	}
}
