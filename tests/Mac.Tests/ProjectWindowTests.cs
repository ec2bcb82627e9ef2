/*
 * Each test instance saves into a temp folder a sample project with two added chapters and a third
 * scene in chapter 1. Run starts the app on that file with events from a Capturing reader, whose
 * "capture" line records the window in front. Rows parses a table from the transcript, and Xml
 * rereads the saved file, so tests check what reached disk as well as what was shown. Tests whose
 * events leave a window open close it themselves, since the application is one per process.
 */
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Threading;
using LibYW7;
using yWriterMac;

namespace Mac.Tests
{
	// The project window's jobs J16-J43, run from the app's start with typed events on a project of
	// three chapters; chapter 1 holds "Scene 1 Title", "Scene 2 title" and "New Scene 1".
	public class ProjectWindowTests
	{
		string Data = Directory.CreateTempSubdirectory("pwdata").FullName;
		string Folder = Directory.CreateTempSubdirectory("pwproj").FullName;
		string File7 { get { return Path.Combine(Folder, "Novel.yw7"); } }

		public ProjectWindowTests()
		{
			clsProject P = LibYW7.modGlobals.SampleProject();
			P.FileWithPath = File7;
			P.AddMultipleChaptersToProject(2);
			// The added scene lands in chapter 1, where the tables show it as "3:New Scene 1"
			// after scenes 1 and 2.
			P.AddMultipleScenesToChapter(P.Chapters.ChapterByIndex(1).ID, 1);
			Assert.True(P.CriticalSave());
		}

		NSWindow Captured;

		// A reader whose "capture" line keeps the window that is in front at that point.
		class Capturing : StringReader
		{
			ProjectWindowTests Test;
			public Capturing(string s, ProjectWindowTests t) : base(s) { Test = t; }
			/// <summary>
			/// A "capture" line stores the main window at that point in the events and passes "#
			/// captured" on in its place; every other line passes through unchanged.
			/// </summary>
			public override string ReadLine() { string l = base.ReadLine(); if (l == "capture") { Test.Captured = NSApplication.SharedApplication.MainWindow; return "# captured"; } return l; }
		}

		string Run(string events)
		{
			return Driver.Start(Data, new Capturing(events, this), "", true, File7);
		}

		// The rows of the last shown table named Table, as "ID:Title" from the rendered columns.
		static string Rows(string shown, string table)
		{
			// Starts at the last dump of the named table. It skips the two lines after the
			// heading, then takes the indented lines that hold " | " cell separators. A leading
			// '*' is dropped, and the last cell is paired with the first, so "    *Scene 2 title |
			// ... | 2" gives "2:Scene 2 title".
			string block = shown.Substring(shown.LastIndexOf("  " + table + ":"));
			var rows = block.Split('\n').Skip(2).TakeWhile(l => l.StartsWith("    ") && l.Contains(" | "))
				.Select(l => l.Trim().TrimStart('*').Split(" | ")).Select(c => c.Last().Trim() + ":" + c[0].Trim());
			return string.Join(",", rows);
		}

		string Xml { get { return File.ReadAllText(File7); } }

		[Theory]
		[InlineData("SaveProject", true)]
		[InlineData("FullBackup", false)]
		public void SaveWritesTheProjectAndEitherWayABackupZipHoldsIt(string menu, bool saved)
		{
			// SaveProject writes the new goal into the yw7 file while FullBackup does not, yet
			// either way one full-backup zip under Autobackups holds Novel.yw7.
			Run("pick ListScenes 1\nset txtGoal Find the key\nmenu " + menu);
			Assert.Equal(saved, Xml.Contains("Find the key"));
			string zip = Directory.GetFiles(Path.Combine(Folder, "Autobackups"), "*Full Backup.zip", SearchOption.AllDirectories).Single();
			using (var z = ZipFile.OpenRead(zip)) Assert.Contains(z.Entries, e => e.Name == "Novel.yw7");
			NSApplication.SharedApplication.MainWindow.Close();
		}

		[Fact]
		public void AnEditIsAutosavedWhenTheTimerFires()
		{
			Run("pick ListScenes 1\nset txtGoal Autosaved goal");
			var w = NSApplication.SharedApplication.MainWindow;
			clsProject P = (w.WindowController as ProjectWindowController).cProject;
			Assert.DoesNotContain("Autosaved goal", Xml);
			// The private save timer is reached by reflection and shortened to 100 ms. The loop
			// then polls for at most 50 × 100 ms, five seconds, until the edit appears on disk.
			var timer = typeof(clsProject).GetField("_SaveTimer", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(P) as System.Timers.Timer;
			timer.Interval = 100;
			for (int i = 0; i < 50 && !Xml.Contains("Autosaved goal"); i++) Thread.Sleep(100);
			Assert.Contains("Autosaved goal", Xml);
			w.Close();
		}

		[Fact]
		public void ShowInFinderRevealsTheProjectFolder()
		{
			Assert.Contains("open: -R " + Folder, Run("menu ShowInFinder\nclose"));
		}

		[Fact]
		public void ClosingSavesClosesEditorsAndUnlocksSoTheProjectOpensAgain()
		{
			// The project window is captured before the scene editor opens. Closing the project
			// window must hide the editor, save the goal and remove the .lock file, so the next
			// start shows no lock warning.
			Run("capture\npick ListScenes 1\nset txtGoal Closed goal\nmenu mnuEditSelectedScene");
			NSWindow editor = NSApplication.SharedApplication.MainWindow;
			Assert.NotSame(Captured, editor);
			Captured.Close();
			Assert.False(editor.IsVisible);
			Assert.Contains("Closed goal", Xml);
			Assert.False(File.Exists(File7 + ".lock"));
			string shown = Run("show\nclose");
			Assert.DoesNotContain("LOCK", shown);
			Assert.Contains("3:New Scene 1", Rows(shown, "ListScenes"));
		}

		[Fact]
		public void SettingsReachTheProjectShowAgainAndWriteTheirFiles()
		{
			// Sets fields on several tabs, creates the CSS and the default LaTeX header, then
			// reopens the dialog; only the dump after its last "front:" line is checked.
			string shown = Run("menu mnuProjectSettings\nset txtTitle My Novel\nset txtAuthorName Ann\nset txtField1 Pace\n"
				+ "set dtpDL5End 2027-06-30\ncheck chkHtmlUnicode on\ncheck chkPassword on\nset txtPassword pw\nset txtPassword2 pw\n"
				+ "click cmdCreateCSS\nanswer 1000\nclick cmdDefaultLatexHeader_Clicked\nclick cmdLatexEdit_Clicked\ncheck optYW6 on\nclick cmdOk_Clicked\n"
				+ "menu mnuProjectSettings\nshow\nclick cmdCancel_Clicked\nclose");
			string after = shown.Substring(shown.LastIndexOf("front: Project Settings"));
			foreach (string s in new[] { "txtTitle: My Novel", "txtAuthorName: Ann", "txtField1: Pace", "dtpDL5End: 2027-06-30", "chkHtmlUnicode: on",
				"txtPassword: pw", "txtLatexHeaderFile: LaTeXDefaultHeader.txt", "optYW6: on" })
				Assert.Contains(s, after);
			Assert.Contains("open: " + Path.Combine(Folder, "LaTeXDefaultHeader.txt"), shown);
			Assert.Contains("\\documentclass", File.ReadAllText(Path.Combine(Folder, "LaTeXDefaultHeader.txt")));
			Assert.True(File.Exists(Path.Combine(Folder, "project.css")));
			Assert.Contains("<YWRITER6>", File.ReadAllText(Path.Combine(Folder, "Novel.yw6")));
		}

		[Fact]
		public void ProjectVariableIsSavedInTheProject()
		{
			Run("menu mnuEditProjectVar\nset txtVarName Hero\nset txtValue Bob\nclick cmdAddVar\nclick cmdOk\nclose");
			Assert.Contains("<![CDATA[Hero]]>", Xml);
		}

		// J23-J32: what the chapter and scene tables show after the job.
		[Theory]
		[InlineData("pick ListChapters 1", "ListScenes", "")]
		[InlineData("menu AddNewChapter\nclose", "ListChapters", "1:Chapter 1,2:Chapter 2,3:Chapter 3,4:Chapter 4")]
		[InlineData("menu AddMultipleChapters\nset txtEntry 2\nclick cmdOk_Clicked", "ListChapters", "1:Chapter 1,2:Chapter 2,3:Chapter 3,4:Chapter 4,5:Chapter 5")]
		[InlineData("pick ListChapters 0\nmenu RemoveSelectedChapter\nanswer 1001", "ListChapters", "2:Chapter 2,3:Chapter 3,4:Trash")]
		[InlineData("drag ListChapters 0 ListChapters 2 above", "ListChapters", "2:Chapter 2,1:Chapter 1,3:Chapter 3")]
		[InlineData("drag ListChapters 2 ListChapters 0 above\nmenu mnuRenumberChapters", "ListChapters", "3:Chapter 1,1:Chapter 2,2:Chapter 3")]
		[InlineData("menu AddNewChapter\nclose\nmenu AddNewChapter\nclose\ndrag ListChapters 3 ListChapters 5 above", "ListChapters", "1:Chapter 1,2:Chapter 2,3:Chapter 3,5:Chapter 5,4:Chapter 4")]
		[InlineData("drag ListScenes 0 ListScenes 2 above", "ListScenes", "2:Scene 2 title,1:Scene 1 Title,3:New Scene 1")]
		[InlineData("drag ListScenes 2 ListScenes 0 above", "ListScenes", "3:New Scene 1,1:Scene 1 Title,2:Scene 2 title")]
		[InlineData("drag ListScenes 0,1 ListScenes 3 above", "ListScenes", "3:New Scene 1,1:Scene 1 Title,2:Scene 2 title")]
		[InlineData("drag ListScenes 0,2 ListChapters 1 on\npick ListChapters 1", "ListScenes", "1:Scene 1 Title,3:New Scene 1")]
		[InlineData("pick ListScenes 0,2\nmenu RemoveSelectedScene\nanswer 1001\npick ListChapters 3", "ListScenes", "1:Scene 1 Title,3:New Scene 1")]
		[InlineData("menu AddMultipleScenes\nset txtEntry 2\nclick cmdOk_Clicked", "ListScenes", "1:Scene 1 Title,2:Scene 2 title,3:New Scene 1,4:New Scene 1,5:New Scene 2")]
		[InlineData("pick ListScenes 1\nmenu mnuInsertScene\nclose", "ListScenes", "1:Scene 1 Title,4:New Scene,2:Scene 2 title,3:New Scene 1")]
		[InlineData("pick ListScenes 1\nmenu mnuAppendScene\nclose", "ListScenes", "1:Scene 1 Title,2:Scene 2 title,4:New Scene,3:New Scene 1")]
		[InlineData("menu AddNewScene\nclose", "ListScenes", "1:Scene 1 Title,2:Scene 2 title,3:New Scene 1,4:New Scene")]
		public void ChapterAndSceneJobsShowTheirResult(string events, string table, string rows)
		{
			// Each case ends with show and close so the tables are dumped before the window goes.
			// Removing chapter 1 leaves chapters 2 and 3 plus a Trash chapter with ID 4.
			// Renumbering retitles the chapters by position and keeps their IDs. Dropping scenes
			// on a chapter moves them there.
			Assert.Equal(rows, Rows(Run(events + "\nshow\nclose"), table));
		}

		// J26, J33-J35, J38: the window a job opens or the scene it shows.
		[Theory]
		[InlineData("menu mnuEditSelectedChapter", "window: Chapter - Chapter 1")]
		[InlineData("menu mnuAddScene", "window: New Scene")]
		[InlineData("dblclick ListScenes 1", "window: Scene 2 title")]
		[InlineData("pick ListScenes 1\nshow", "txtDesc: Short description for scene 2")]
		[InlineData("pick ListScenes 0\nmenu mnuStatus_Clicked 3\nshow", "| 1st Edit |")]
		public void JobsOpenOrShowTheirScene(string events, string expected)
		{
			// Two closes cover the window a job opens and the project window.
			Assert.Contains(expected, Run(events + "\nclose\nclose"));
		}

		// J29-J31, J34, J40: what reaches the saved project.
		[Theory]
		[InlineData("pick ListChapters 1\nmenu mnuChapterTypeTodo", "<Type>2</Type>")]
		[InlineData("pick ListChapters 2\nmenu mnuToggleChapterOther", "<Type>1</Type>")]
		[InlineData("pick ListChapters 1\nmenu mnuMarkEndFrontmatter\nmenu mnuMarkStartOfMiddleSection\npick ListChapters 2\nmenu mnuMarkStartOfEndSection\nmenu mnuMarkStartBackmatter",
			"<EndFrontMatterChID>2</EndFrontMatterChID>\n\t\t<EndMiddleChID>2</EndMiddleChID>\n\t\t<EndBeginningChID>1</EndBeginningChID>")]
		[InlineData("pick ListChapters 1\nmenu mnuMarkStartBackmatter", "<Name>StartBackmatterChID</Name><Value>2</Value>")]
		[InlineData("pick ListScenes 1\nset txtConflict Door locked", "<![CDATA[Door locked]]>")]
		[InlineData("pick ListScenes 1\nmenu mnuToggleSceneUsedUnused", "<Unused>True</Unused>")]
		public void JobsReachTheSavedProject(string events, string expected)
		{
			// Closing the window saves, so the file then holds the change.
			Run(events + "\nclose");
			Assert.Contains(expected, Xml);
		}

		// Rules the jobs rest on: counts out of range, no chapter selected, a No answer, a locked project.
		[Theory]
		[InlineData("menu AddMultipleChapters\nset txtEntry 31\nclick cmdOk_Clicked", "You can only add 1 to 30 chapters at a time.")]
		[InlineData("menu AddMultipleScenes\nset txtEntry 11\nclick cmdOk_Clicked", "You can only add 1 to 10 scenes at a time.")]
		[InlineData("menu AddMultipleChapters\nset txtEntry x\nclick cmdOk_Clicked", "alert: ")]
		public void OutOfRangeCountsAddNothing(string events, string message)
		{
			// A count out of range, or one that is not a number, shows an alert and leaves three
			// chapters and three scenes.
			string shown = Run(events + "\nshow\nclose");
			Assert.Contains(message, shown);
			Assert.Equal("1:Chapter 1,2:Chapter 2,3:Chapter 3", Rows(shown, "ListChapters"));
			Assert.Equal(3, Rows(shown, "ListScenes").Split(',').Length);
		}

		[Fact]
		public void AnsweringNoRemovesNothing()
		{
			// Per the message-box test, "answer 1000" is No, so neither removal happens.
			string shown = Run("menu RemoveSelectedChapter\nanswer 1000\nmenu RemoveSelectedScene\nanswer 1000\nshow\nclose");
			Assert.Equal("1:Chapter 1,2:Chapter 2,3:Chapter 3", Rows(shown, "ListChapters"));
			Assert.Equal(3, Rows(shown, "ListScenes").Split(',').Length);
		}

		[Fact]
		public void AProjectOpenElsewhereIsNotOpenedTwice()
		{
			// The first start leaves the project open with its lock, so the second start finds the
			// lock file; the leftover window is closed afterwards.
			Run("");
			Assert.Contains("existing LOCK file", Run("close"));
			NSApplication.SharedApplication.MainWindow.Close();
		}
	}
}
