/*
 * Builds a saved sample project with three extra chapters and a preset, opens it in a project
 * window, then types menu, pick, check, set, click, answer and file events through Driver. Those
 * events run the RTF, text, LaTeX and ebook exports, proofing round trips and the HTML reports,
 * and each test checks the files written or the text shown. Project and Window give each test a
 * fresh project. Run turns "|"-separated event strings into one event per line. Report reads back
 * the last HTML file the code opened. The last test drives the chapter picker directly and checks
 * the clsPickOpts it fills. Several tests change G.cSettings, which is shared by every test in the
 * process.
 */
using System.Linq;
using LibYW7;
using yWriterMac;

namespace Mac.Tests
{
	// Exports, proofing and reports, driven through the project window's menus and the chapter picker with typed events.
	public class ExportReportTests
	{
		// Ch1: sample scenes 1 (Edmund) and 2 (Bob); Ch2: "Fight at dawn" (Bob, tag fight, Draft); Ch3: "Night walk" (Edmund, tag night);
		// Ch4 unused: "Old draft". Preset "Part Two" = chapters 2;3.
		static clsProject Project()
		{
			// The sample gives chapter 1 with scenes 1 and 2, so the loop's scenes get IDs 3, 4
			// and 5 in chapters 2, 3 and 4; the tests below rely on scene 3 being "Fight at dawn"
			// and chapter 4 holding "Old draft".
			clsProject p = LibYW7.modGlobals.SampleProject();
			// Each tuple holds the title, the tag and the viewpoint character ID. The empty tag
			// leaves "Old draft" untagged. The "Text of ..." markup is what the proofing test
			// edits, and the notes and chapter descriptions feed the scene-notes and
			// chapter-description reports.
			foreach (var (title, tag, vp) in new[] { ("Fight at dawn", "fight", 2), ("Night walk", "night", 1), ("Old draft", "", 1) })
			{
				int ch = p.AddNewChapter();
				clsScene sc = p.get_SceneByID(p.AddNewScene(ch));
				sc.Title = title; sc.Tags = tag; sc.Notes = "Note of " + title; sc.Markup = "Text of " + title + ".";
				sc.AddCharByID(vp);
				p.get_ChapterByID(ch).DescText = "About " + title;
			}
			// Scene 3's status is what the status report selects with "mnuPrintOnStatus: 2", and
			// its heading reads "Draft".
			p.get_SceneByID(3).Status = 2;
			// Chapter 4 stays out of the RTF exports and reports unless chkIncludeUnused is
			// ticked, though the plain-text export still writes it.
			p.get_ChapterByID(4).Unused = true;
			// The preset's AKA field holds semicolon-separated chapter IDs, so "2;3" picks
			// chapters 2 and 3 whenever optPresets is chosen.
			p.cExports.CreateFromXML("<PROJECTEXPS><PROJECTEXP><ID>1</ID><Title><![CDATA[Part Two]]></Title><AKA><![CDATA[2;3]]></AKA></PROJECTEXP></PROJECTEXPS>");
			return Driver.Saved(p);
		}

		static ProjectWindowController Window(clsProject p = null)
		{
			// A null argument builds a new project, so every call without one opens a window on
			// fresh files.
			return Driver.OpenProject(p ?? Project());
		}

		// Types the events at the project window; returns what was shown, with files the code opened ("open: ...") included.
		static string Run(ProjectWindowController pwc, string events)
		{
			// InlineData strings cannot hold one event per line comfortably, so "|" stands for the
			// line break. console: true is what puts the "open: ..." lines into the returned text.
			return Driver.Run(pwc.Window, events.Replace("|", "\n"), console: true);
		}

		// The text of the last report the code opened, tags dropped.
		static string Report(string shown)
		{
			// Takes the last shown line that starts with "open: " and ends with ".html", then cuts
			// the six-character prefix: "open: /tmp/p/Report.html" gives "/tmp/p/Report.html". If
			// no report was opened, Last throws and the test fails.
			string file = shown.Split('\n').Last(l => l.StartsWith("open: ") && l.EndsWith(".html")).Substring(6);
			// Each tag becomes a space rather than nothing, so neighbouring table cells stay
			// apart; the daily-target test then collapses the runs of whitespace.
			return System.Text.RegularExpressions.Regex.Replace(File.ReadAllText(file), "<[^>]*>", " ");
		}

		[Theory]
		[InlineData("", "Chapter 1|Fight at dawn|Night walk", "Old draft")]
		[InlineData("pick cmbFirstChapter 1|pick cmbLastChapter 1", "Fight at dawn", "Chapter 1|Night walk")]
		[InlineData("pick cmbFirstChapter 2|check chkIncludeUnused on|check chkIncludeSummaries on", "Night walk|Desc: |Old draft", "Fight at dawn")]
		[InlineData("click optPresets", "Fight at dawn|Night walk", "Chapter 1|Old draft")]
		public void RtfExportWritesThePickedChaptersLastOneIncluded(string picks, string has, string hasNot)
		{
			var pwc = Window();
			string rtf = Path.Combine(pwc.cProject.ProjectPath(), "out.rtf");
			// The picks run between opening the chapter picker and pressing OK, and the "file"
			// event answers the save panel with the path. Combo index 1 is chapter 2, so picking 1
			// for both ends exports chapter 2 alone. Picking index 2 as first chapter starts at
			// chapter 3, and with unused chapters and summaries ticked it adds "Old draft" and the
			// "Desc: " lines.
			Run(pwc, "menu mnuExportToRTF:|" + picks + "|click cmdOk_Clicked:|file " + rtf);
			string text = File.ReadAllText(rtf);
			// has and hasNot are split on "|", so each InlineData string can list several texts to
			// check.
			Assert.All(has.Split('|'), s => Assert.Contains(s, text));
			Assert.All(hasNot.Split('|'), s => Assert.DoesNotContain(s, text));
		}

		[Fact]
		public void RtfExportOfAllPresetsWritesOneFilePerPresetAndCancelWritesNothing()
		{
			var pwc = Window();
			// The first export is cancelled in the picker and asks for no file. The second exports
			// all presets into ExportFolder, and the "file" answer names a folder that does not
			// exist. The next assert shows that ExportFolder ends up holding only Novel.rtf, so
			// the cancelled run wrote nothing.
			Run(pwc, "menu mnuExportToRTF:|click cmdCancel_Clicked:|menu mnuExportToRTF:|click optAllPresets|click cmdOk_Clicked:|file /nonexistent/x.rtf");
			Assert.Equal(new[] { "Novel.rtf" }, Directory.GetFiles(pwc.cProject.ExportFolder).Select(Path.GetFileName));
			Assert.Contains("Night walk", File.ReadAllText(Path.Combine(pwc.cProject.ExportFolder, "Novel.rtf")));
		}

		[Theory]
		[InlineData("cancel", false)]
		[InlineData("file {0}|answer 1000|answer 1001", true)]
		public void TextExportAsksOnlyAfterAFileIsChosen(string answers, bool written)
		{
			var pwc = Window();
			string txt = Path.Combine(pwc.cProject.ProjectPath(), "out.txt");
			// string.Format puts the path into "{0}"; "cancel" has no placeholder and passes
			// through unchanged. With a file chosen, the first answer meets the summaries question
			// and the second answers a further prompt.
			string shown = Run(pwc, "menu mnuExportToText:|" + string.Format(answers, txt));
			Assert.Equal(written, shown.Contains("Save summaries to file as well?"));
			// The written text file has to hold both the formatting instructions and the unused
			// chapter's scene.
			Assert.Equal(written, File.Exists(txt) && File.ReadAllText(txt).Contains("Formatting instructions") && File.ReadAllText(txt).Contains("Old draft"));
		}

		[Fact]
		public void LatexExportWritesThePickedChapters()
		{
			var pwc = Window();
			// No "file" event is typed: the .tex file lands in LatexFolder and is opened. Ending
			// at index 1 stops at chapter 2, which keeps chapter 3's "Night walk" out.
			string shown = Run(pwc, "menu mnuExportToLatex:|pick cmbLastChapter 1|click cmdOk_Clicked:");
			string tex = Directory.GetFiles(pwc.cProject.LatexFolder, "*.tex").Single();
			Assert.Contains("open: " + tex, shown);
			Assert.Contains("\\chapter{Chapter 2}", File.ReadAllText(tex));
			Assert.DoesNotContain("Night walk", File.ReadAllText(tex));
		}

		[Fact]
		public void EbookExportWritesHtmlAndTellsWhenTheConverterIsMissing()
		{
			var pwc = Window();
			string html = Path.Combine(pwc.cProject.ExportFolder, "Novel.html");
			// Ticking chkShowMobiEpubSelect with no exporter saved yet yields the "select or
			// create" message, and cancelling leaves no HTML behind.
			string shown = Run(pwc, "menu mnuExportToEbook:|check chkShowMobiEpubSelect on|click cmdOk_Clicked:|click cmdCancel_Clicked:");
			Assert.Contains("Please select or create an ebook exporter", shown);
			Assert.False(File.Exists(html));
			var exporter = new LibLorbeto.clsSettings();
			exporter.sSet("Title", "Novel");
			// Saving a settings file under the name "Kindle" in EBKFolder gives the picker one
			// exporter to pick at index 0.
			exporter.SaveSettings(clsEpub.CreateFilenameFromExportName(pwc.cProject.EBKFolder, "Kindle"));
			// The converter path points at nothing, so the HTML is written but the epub step
			// reports "not found" and no .epub appears. The setting stays in G.cSettings for later
			// tests.
			G.cSettings.sSet("CalibrePath", "/nonexistent/ebook-convert");
			shown = Run(pwc, "menu mnuExportToEbook:|check chkShowMobiEpubSelect on|pick cmbEbookExporters 0|check chkExportEpub on|click cmdOk_Clicked:");
			Assert.Contains("Night walk", File.ReadAllText(html));
			Assert.Contains("<STYLE>span.sup {", File.ReadAllText(html));
			Assert.Contains("ebook-convert not found", shown);
			Assert.DoesNotContain(".epub", string.Join(" ", Directory.GetFiles(pwc.cProject.ExportFolder)));
		}

		[Fact]
		public void EbookExporterMadeFromThePickerIsListedAndReopensWithItsName()
		{
			var pwc = Window();
			// The edit button opens the exporter dialog from the picker, and cmdOk saves it. The
			// first "show" dumps the picker, where the new exporter is the only item. The second
			// click reopens the dialog on that exporter, and its dump shows the saved name and
			// title.
			string shown = Run(pwc, "menu mnuExportToEbook:|click cmdEditMobiEpub_Clicked:|set txtExportName Kindle|set txtTitle My Book|click cmdOk|show|"
				+ "click cmdEditMobiEpub_Clicked:|show");
			Assert.Contains("cmbEbookExporters: Kindle (item 0 of 1)", shown);
			Assert.Contains("txtExportName: Kindle", shown);
			Assert.Contains("txtTitle: My Book", shown);
		}

		[Fact]
		public void ProofedChaptersGoOutAndComeBackIntoTheirScenes()
		{
			var pwc = Window();
			string rtf = Path.Combine(pwc.cProject.ProjectPath(), "proof.rtf");
			// ListChapters row 1 is chapter 2, whose one scene is "Fight at dawn"; "answer 1000"
			// meets the question the export asks before the save panel.
			string shown = Run(pwc, "pick ListChapters 1|menu mnuExportChapterForProofing:|answer 1000|file " + rtf);
			Assert.Contains("Exported 1 chapter(s)", shown);
			// Editing the exported RTF in place plays the part of proofing; the import must carry
			// the change back into scene 3.
			File.WriteAllText(rtf, File.ReadAllText(rtf).Replace("Text of Fight at dawn.", "Proofed fight."));
			shown = Run(pwc, "menu mnuImportProofedChapters:|answer 1001|file " + rtf);
			Assert.Contains("Imported content for 1 scenes.", shown);
			// Trim allows for whitespace the RTF round trip adds around the scene text.
			Assert.Equal("Proofed fight.", pwc.cProject.get_SceneByID(3).Markup.Trim());
		}

		[Theory]
		[InlineData("menu mnuPrintOnStatus: 2", "Work Schedule: Draft|Fight at dawn", "Night walk")]
		[InlineData("menu mnuPrintSummary:|pick cmbViewPoint 1|click cmdOk_Clicked:", "Fight at dawn|Scene 2 title", "Night walk")]
		[InlineData("menu mnuPrintSynopsis:|set txtTags fight|click cmdOk_Clicked:", "Fight at dawn", "Night walk|as viewpoint character")]
		[InlineData("menu mnuPrintFullSynopsis:|pick cmbFirstChapter 1|click cmdOk_Clicked:", "Night walk|Fight at dawn", "Scene 1 Title|as viewpoint character")]
		[InlineData("menu mnuPrintChapterDescriptions:|pick cmbLastChapter 1|click cmdOk_Clicked:", "About Fight at dawn", "About Night walk")]
		[InlineData("menu mnuPrintSceneNotes:|pick cmbFirstChapter 2|click cmdOk_Clicked:", "Note of Night walk", "Note of Fight at dawn")]
		[InlineData("menu mnuPrintScenesPerTag:|pick cmbLastChapter 1|set txtTags fight night|click cmdOk_Clicked:", "Scenes per Tag|Fight at dawn|No scenes with this tag", "Night walk")]
		[InlineData("menu mnuPrintSceneList:|pick cmbFirstChapter 1|pick cmbLastChapter 2|click cmdOk_Clicked:", "Scene List|Fight at dawn|Night walk", "Scene 1 Title")]
		[InlineData("pick ListChapters 2|menu mnuPrintSelectedChapters:|answer 1001", "Night walk", "Fight at dawn")]
		[InlineData("pick ListChapters 2|pick ListScenes 0|menu mnuPrintSelectedScenes:", "Title: |Night walk", "Fight at dawn")]
		[InlineData("pick ListChapters 1|pick ListScenes 0|menu mnuPrintSceneCards:", "Viewpoint: |Fight at dawn", "Night walk")]
		[InlineData("menu mnuOneDayWritingWorksheet:|set txtEntry 1000|click cmdOk_Clicked:|click cmdOk_Clicked:|set TimePicker 2026-01-01 09:00|click cmdOk", "One day writing worksheet|1000", "1500")]
		public void ReportsShowWhatWasPicked(string events, string has, string hasNot)
		{
			// Each case opens its own fresh window. For example, the viewpoint pick at index 1
			// keeps scenes of character 2 and drops chapter 3's scene. With the range ending at
			// chapter 2, the scenes-per-tag report finds "fight" but reports no scene for "night".
			// In the scene-list case, indexes 1 to 2 cover chapters 2 and 3.
			string text = Report(Run(Window(), events));
			Assert.All(has.Split('|'), s => Assert.Contains(s, text));
			Assert.All(hasNot.Split('|'), s => Assert.DoesNotContain(s, text));
		}

		// One row a day from the start date, or from today once it has passed, through the target date, the last
		// row's cumulative target being the 6000 words still to write; once the target date has passed, a report without rows.
		[Fact]
		public void DailyWritingTargetNeedsATargetAndBothDates()
		{
			var pwc = Window();
			// WordCountStart is set to the current count so the full 6000 words remain to be
			// written.
			pwc.cProject.WordTarget = 6000;
			pwc.cProject.WordCountStart = pwc.cProject.Wordcount();
			// With a target but no dates, the menu only shows the setup message.
			Assert.Contains("you must set up the Daily Word Count Target", Run(pwc, "menu mnuDailyWritingTarget:"));
			// Start tomorrow and end in five days gives 5 rows, and 6000 / 5 = 1200 a day. Start
			// two days ago and end in two days gives rows from today only, 3 of them, and 6000 / 3
			// = 2000.
			foreach (var (start, end, daily) in new[] { (1, 5, 1200), (-2, 2, 2000) })
			{
				pwc.cProject.WordTargetStartDate = DateTime.Today.AddDays(start);
				pwc.cProject.WordTargetEndDate = DateTime.Today.AddDays(end);
				// Collapsing the whitespace turns a row's cells into "date daily cumulative "
				// separated by single spaces.
				string rows = System.Text.RegularExpressions.Regex.Replace(Report(Run(pwc, "menu mnuDailyWritingTarget:")), @"\s+", " ");
				Assert.Contains(DateTime.Today.AddDays(end).ToShortDateString() + " " + daily + " 6000 ", rows);
				Assert.DoesNotContain(DateTime.Today.AddDays(end + 1).ToShortDateString(), rows);
			}
			// An end date already passed still opens a report, per the comment above without rows.
			pwc.cProject.WordTargetEndDate = DateTime.Today.AddDays(-1);
			Assert.Contains("open: ", Run(pwc, "menu mnuDailyWritingTarget:"));
		}

		[Theory]
		[InlineData("menu mnuPrintSummary:|click cmdCancel_Clicked:", "")]
		[InlineData("menu mnuOneDayWritingWorksheet:|set txtEntry 13000|click cmdOk_Clicked:|click cmdOk_Clicked:", "Please increase words per hour")]
		[InlineData("menu mnuOneDayWritingWorksheet:|click cmdCancel_Clicked:", "")]
		[InlineData("menu mnuPrintSceneList:|pick cmbFirstChapter 3|click cmdOk_Clicked:", "There are no scenes to print")]
		public void ReportsThatAreCancelledOrCannotRunOpenNothing(string events, string message)
		{
			var pwc = Window();
			// An empty expected message always matches, so the cancel cases only check that
			// nothing was opened. In the worksheet case, 13000 is refused with its message.
			// Chapter index 3 is the unused chapter 4, which leaves no scenes to print.
			string shown = Run(pwc, events);
			Assert.DoesNotContain("open: ", shown);
			Assert.Contains(message, shown);
		}

		[Theory]
		[InlineData(1000, 1000)]
		[InlineData(500, 790)]
		public void ReportWidthIsKeptOnlyWithinItsRange(int typed, int kept)
		{
			// The width starts from a known value because the setting is global. 1000 is kept,
			// while 500 is refused and leaves 790.
			G.cSettings.sSet("ReportWidth", 790);
			Run(Window(), "menu mnuSetReportWidth:|set txtEntry " + typed + "|click cmdOk_Clicked:");
			Assert.Equal(kept, (int)G.cSettings.sGet("ReportWidth", 0));
		}

		// What the picker hands the exporters and reports: inclusive chapter range, preset chapters kept, tags without blanks,
		// a viewpoint only when the filter is shown and a character was picked, and a preset's own Mobi choice.
		[Theory]
		[InlineData(false, "pick cmbFirstChapter 2|pick cmbLastChapter 2", "3", 0, "", false)]
		[InlineData(true, "pick cmbViewPoint 1|set txtTags  fight  night ", "1 2 3", 2, "fight night", false)]
		[InlineData(true, "click optPresets", "2 3", 0, "", true)]
		public void PickerFillsTheOptionsTheExportersRead(bool vpFilter, string picks, string chIDs, int vpID, string tags, bool mobi)
		{
			clsProject p = Project();
			// Setting ExportMobi on preset 1 lets the preset case show that DoMobi comes from the
			// picked preset.
			p.cExports.get_ByID(1).ExportMobi = true;
			var opts = new clsPickOpts { EnableVPFilter = vpFilter, EnableTagFilter = true };
			var wc = G.GetWindowController("frmPickChapters", "PickChapters") as PickChaptersWindowController;
			var vc = wc.ContentViewController as PickChaptersViewController;
			// The picker controller is fetched directly and given the project and options before
			// any event is run at its window.
			vc.Init(p, opts);
			Driver.Run(wc.Window, (picks + "|click cmdOk_Clicked:").Replace("|", "\n"));
			// All five values are compared at once. The count of blank tags must be 0 even when
			// the tags are typed with extra spaces. Case one, chapter index 2 to 2, gives chapter
			// 3 alone. Case two keeps chapters 1 2 3 and leaves unused chapter 4 out, and
			// viewpoint index 1 gives ID 2. Case three gives the preset's chapters 2 and 3.
			Assert.Equal(new object[] { chIDs, vpID, tags, opts.colTags.Count(t => t == ""), mobi },
				new object[] { string.Join(" ", opts.colPickedChIDs), opts.VPID, opts.Tags, 0, opts.DoMobi });
		}
	}
}
