/*
 * Tests for the records and counts windows. Each test builds its own project from Sample() and
 * opens a window through G.GetWindowController or Driver.OpenProject. It then feeds a
 * newline-separated event script to Driver.Run and asserts on the text Driver.Run returns, on the
 * project's fields, or on what the project and controller events captured.
 */
using LibYW7;
using yWriterMac;

namespace Mac.Tests
{
	// Characters, locations, items, notes, word counts and the list window, driven through the app's controllers.
	public class RecordsAndCountsTests
	{
		// The sample project (Edmund and Bob major viewpoints, 34 words) plus minor character 3 in scene 1.
		static clsProject Sample()
		{
			clsProject p = LibYW7.modGlobals.SampleProject();
			// The added character makes the sample hold three characters. The delete test removes
			// it as list row 2, and the viewpoint test expects the count to stay at 3.
			p.get_SceneByID(1).AddCharByID(p.AddNewChar());
			return p;
		}

		static ListViewController ListWindow(clsProject p)
		{
			var lvc = G.GetWindowController("frmList", "ListWindow").ContentViewController as ListViewController;
			// The list window opens on characters, so scripts must click cmdLocationList or
			// cmdItemList before they pick rows of those records.
			lvc.Init(p, eRecord.eCharacter);
			return lvc;
		}

		[Theory]
		[InlineData("menu AddNewLocation:", "window: Location - New Location")]
		[InlineData("dblclick ListCharAll 1", "window: Character - Bob")]
		[InlineData("menu ViewEditItems:", "window: Items in Sample Project")]
		[InlineData("drag ListCharAll 1 ListCharPresent 0\nshow", "| Edmund,New Character,Bob |")]
		[InlineData("drag ListCharPresent 1 ListCharAll 0\nshow", "| Edmund | 1")]
		[InlineData("click cmdNewNote\nset txtNoteEntry Plot\nclick cmdSaveNote\nshow", "    Note\n     Plot\n")]
		[InlineData("menu mnuForceWordcount:\nshow", "*Chapter 1 | 34 |")]
		[InlineData("menu mnuWordUsageCount:\nshow", "Total words: 34 ")]
		public void ProjectWindowJobs(string events, string expected)
		{
			// The project is saved under the "Sample Project" title first, which is the name the
			// Items window expects in its title.
			var pwc = Driver.OpenProject(Driver.Saved(Sample(), "Sample Project"));
			Assert.Contains(expected, Driver.Run(pwc.Window, events));
		}

		[Theory]
		[InlineData("click cmdItemList\nclick cmdAdd", "eItem 2")]
		[InlineData("click cmdLocationList\npick ListView 0\nclick cmdEdit", "eLocation 1")]
		[InlineData("dblclick ListView 1", "eCharacter 2")]
		[InlineData("click chkOnlyMajor:\ndblclick ListView 0", "eCharacter 2")]
		[InlineData("click chkOnlyMajor:\nclick chkOnlyMajor:\ndblclick ListView 0", "eCharacter 1")]
		[InlineData("click cmdEdit", "")]
		public void ListWindowOpensTheEditorOfTheChosenRecord(string events, string expected)
		{
			clsProject p = Sample();
			// With Edmund no longer major, chkOnlyMajor filters the list. One click makes row 0
			// character 2 (Bob), and a second click restores the full list, so row 0 is character
			// 1 again.
			p.get_CharByID(1).Major = false;
			string edited = "";
			// DoEdit is captured as "kind id". The lone cmdEdit case expects an empty string, so
			// clicking Edit with nothing picked must not raise the event.
			p.DoEdit += (what, id) => edited = what + " " + id;
			Driver.Run(ListWindow(p).View.Window, events);
			Assert.Equal(expected, edited);
		}

		[Fact]
		public void ListWindowDeleteGoesThroughTheProjectSoScenesDropTheID()
		{
			clsProject p = Sample();
			// The script first deletes row 2 (the added character 3), then location row 0, then
			// item row 0, so scene 1 keeps one character and no locations or items.
			Driver.Run(ListWindow(p).View.Window, "pick ListView 2\nclick cmdDelete\nclick cmdLocationList\npick ListView 0\nclick cmdDelete\n"
				+ "click cmdItemList\npick ListView 0\nclick cmdDelete");
			Assert.Equal(new[] { 2, 0, 0 }, new[] { p.CharCount, p.LocationCount, p.ItemCount });
			clsScene Sc = p.get_SceneByID(1);
			Assert.Equal(new[] { 1, 0, 0 }, new[] { Sc.CharIDs.Count(), Sc.LocIDs.Count(), Sc.ItemIDs.Count() });
		}

		[Fact]
		public void ListWindowRefusesToDeleteAViewpointCharacter()
		{
			clsProject p = Sample();
			// Row 1 is a viewpoint character, so the delete is refused and all three characters
			// remain.
			string shown = Driver.Run(ListWindow(p).View.Window, "pick ListView 1\nclick cmdDelete");
			Assert.Contains("You can't delete viewpoint characters", shown);
			Assert.Equal(3, p.CharCount);
		}

		[Theory]
		[InlineData("cmdCharList", eRecord.eCharacter)]
		[InlineData("cmdLocationList", eRecord.eLocation)]
		public void ListWindowPrintsTheListShownAndClosesOnOkOrCancel(string list, eRecord expected)
		{
			var lvc = ListWindow(Sample());
			object printed = null;
			lvc.PrintList += (s, e) => printed = s;
			Driver.Run(lvc.View.Window, "click " + list + "\nclick cmdPrint\nclick cmdCancel_Clicked");
			Assert.Equal(expected, printed);
			Assert.False(lvc.View.Window.IsVisible);
		}

		[Theory]
		[InlineData("set txtStartCount 10\nset txtWordsToWrite 1000\nshow\nclick cmdOk", 10, 1000, "lblStatus: You need to write 976 more words")]
		[InlineData("set txtWordsToWrite 0\nshow\nclick cmdOk", 0, 0, "lblStatus: Need a TARGET word count")]
		[InlineData("set txtStartCount ten\nclick cmdOk", 0, 0, "Please check the fields and try again.")]
		[InlineData("set dtpEndDate 2020-01-01\nset txtWordsToWrite 1000\nshow\nclick cmdOk", 0, 1000, "lblStatus: Please ensure the end date is ahead")]
		public void WordTargetStoresTheTypedCounts(string events, int start, int target, string expected)
		{
			clsProject p = Sample();
			// A far-future end date lets the date check pass in every case except the one that
			// sets a past date. For the first case, 1000 target minus 34 written plus 10 start
			// gives 976.
			p.WordTargetEndDate = new DateTime(2999, 1, 1);
			var wc = G.GetWindowController("WordTarget");
			(wc.ContentViewController as WordTargetViewController).Init(p);
			Assert.Contains(expected, Driver.Run(wc.Window, events));
			// Non-numeric input ("ten") leaves both stored counts at 0.
			Assert.Equal(new[] { start, target }, new[] { p.WordCountStart, p.WordTarget });
		}

		[Fact]
		public void DailyProgressResetMovesTodayOntoYesterdayAndWipeAsksFirst()
		{
			var wc = G.GetWindowController("DailyProgress");
			(wc.ContentViewController as DailyProgressViewController).FillForm(Sample());
			string shown = Driver.Run(wc.Window, "answer 1001\nclick cmdResetCount\nshow\nclick cmdCopy\nanswer 1000\nclick cmdWipeLog\nshow\nanswer 1001\nclick cmdWipeLog\nshow");
			// Carriage returns are stripped so the regex matches on any line ending. After the
			// reset the first row reads 34 in every column and the second reads 34, 0, 34, 0.
			Assert.Matches(@"ListProgress: 2 rows[^\n]*\n.*\n.*\| 34 \| 34 \| 34 \| 34\n.*\| 34 \| 0 \| 34 \| 0\n", shown.Replace("\r", ""));
			Assert.Matches("copied: [^\t\n]+\t34\t34\t34\t34\n[^\t\n]+\t34\t0\t34\t0\n", shown);
			Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(shown, "ListProgress: 2 rows").Count);
			Assert.Contains("ListProgress: 0 rows", shown);
		}

		[Fact]
		public void WordUsageCountsEveryWordAndSortsByTheClickedColumn()
		{
			clsProject p = Sample();
			// The curly "it’s" counts 1, so the straight-apostrophe form is not merged into it,
			// and the quote marks around quoted are dropped.
			p.get_SceneByID(1).Markup = "It's a test, it’s 'quoted' test.";
			LibLorbeto.clsCollection<HashRec> usage = modWordUsageCount.ShowWordUsageCount(p);
			Assert.Equal(new[] { 1, 1, 2 }, new[] { usage.get_ByKey("it’s").Count, usage.get_ByKey("quoted").Count, usage.get_ByKey("test").Count });
			var wc = G.GetWindowController("WordUsage");
			var vc = wc.ContentViewController as WordUsageViewController;
			vc.FillForm(usage, false);
			// Clicking Count twice must leave the highest counts first, as LH[0].Count being 2
			// confirms.
			string shown = Driver.Run(wc.Window, "click ListWords Count\nclick ListWords Count\nshow\nclick cmdCopy");
			Assert.Contains("Total words: " + p.Wordcount() + " ", shown);
			Assert.Equal(2, vc.ListSource.LH[0].Count);
			Assert.Matches("copied: ([^\t\n]+\t2\n){3}[^\t\n]+\t1\n", shown);
		}
	}
}
