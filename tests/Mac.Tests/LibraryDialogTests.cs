/*
 * Queues typed events with Driver.Type before calling a library dialog or helper, then checks what
 * it returns: a Yes/No message box, the search for a single file with an extension, the time
 * picker and HTML-to-text conversion.
 */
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
			// The events are queued first because MsgBox reads its answer as it runs: "answer
			// 1001" gives Yes and "answer 1000" gives No.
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
			// notes.txt is always present as a file that must not match; no .yw7 files or two of
			// them both give an empty result.
			string folder = Directory.CreateTempSubdirectory().FullName;
			File.WriteAllText(Path.Combine(folder, "notes.txt"), "");
			foreach (string n in names.Split(',', StringSplitOptions.RemoveEmptyEntries)) File.WriteAllText(Path.Combine(folder, n), "");
			string found = cFileSel.FindSoleFileWithExtensionInFolder(folder, new List<string> { ".yw7" });
			Assert.Equal(expected == "" ? "" : Path.Combine(folder, expected), found);
		}

		[Theory]
		[InlineData("set TimePicker 2026-03-04 14:45:00\nclick cmdOk", 14, 45)]
		[InlineData("set TimePicker 2026-03-04 14:45:00\nclick cmdCancel", -1, 0)]
		[InlineData("close", -1, 0)]
		public void TimePickerGivesBackTheTimeSet(string events, int hour, int minute)
		{
			Driver.Type(events);
			DateTime result = cGetTime.GetTime(new DateTime(2026, 3, 4, 9, 30, 0, DateTimeKind.Local), false, "Start");
			// Cancelling or closing the picker returns DateTime(0), zero ticks, instead of a time.
			if (hour < 0) Assert.Equal(new DateTime(0), result);
			else Assert.Equal((hour, minute), (result.Hour, result.Minute));
		}

		// A default built without a kind, as the one-day worksheet builds it, is offered as the local time it names.
		[Fact]
		public void TimePickerOffersTheDefaultAsLocalTime()
		{
			string tz = Environment.GetEnvironmentVariable("TZ");
			// TZ is set to a zone away from UTC and the cache is cleared, so a default read with
			// the wrong kind would shift the hour; the finally block restores both.
			Environment.SetEnvironmentVariable("TZ", "Asia/Tokyo");
			TimeZoneInfo.ClearCachedData();
			try
			{
				Driver.Type("click cmdOk");
				Assert.Equal(new DateTime(2026, 3, 4, 9, 0, 0), cGetTime.GetTime(new DateTime(2026, 3, 4, 9, 0, 0), false, "Start"));
			}
			finally { Environment.SetEnvironmentVariable("TZ", tz); TimeZoneInfo.ClearCachedData(); }
		}

		[Fact]
		public void HtmlKeepsAccentedLetters()
		{
			// Both converters must keep the accented letter intact.
			Assert.Equal("Café", new clsRTF().HTMtoNS("<p>Café</p>").ToString());
			Assert.Equal("Café", MacRtf.HTMtoNS("<p>Café</p>").ToString());
		}
	}
}
