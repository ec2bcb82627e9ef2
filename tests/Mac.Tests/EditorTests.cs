/*
 * These tests open editor windows straight from the app's window controllers, without starting the
 * app. Each window's modal loop is fed typed events through Driver.Run, and the project objects in
 * memory are checked afterwards. Most tests build a fresh sample project that the test itself does
 * not save. Tests that go through the project window save the project first, because that window
 * loads projects from a file. One test changes the shared global settings and restores them, reads
 * a non-public property by reflection, and waits real seconds through the Slow reader.
 */
using System.Linq;
using System.Threading;
using LibYW7;
using yWriterMac;

namespace Mac.Tests
{
	// The scene editor and the record editors, driven through the app's controllers with typed events.
	public class EditorTests
	{
		// An empty line is a pause long enough for the editor's 5-second autosave tick.
		class Slow(string events) : StringReader(events)
		{
			/// <summary>
			/// Unlike the Waiting reader, the empty line is still returned after the seven-second
			/// sleep, which is longer than the five-second tick.
			/// </summary>
			public override string ReadLine() { string l = base.ReadLine(); if (l == "") Thread.Sleep(7000); return l; }
		}

		// The sample project (chapter 1 with scenes 1 and 2, characters Edmund and Bob) plus an empty chapter 2, saved to a file.
		static clsProject Sample()
		{
			clsProject p = LibYW7.modGlobals.SampleProject();
			p.AddNewChapter();
			// Only the path is set here; the file is written when a test calls CriticalSave or the
			// editor saves.
			p.FileWithPath = Path.Combine(Directory.CreateTempSubdirectory().FullName, "Sample Project.yw7");
			return p;
		}

		static EditorViewController Editor(clsProject p, int scID, Action<string> log = null)
		{
			var wc = G.GetWindowController("frmEditor", "Editor") as EditorWindowController;
			var evc = wc.EditorView;
			// These handlers are attached before Init, so the load of the starting scene is logged
			// as "loaded N". The navigation test expects that to be the only load logged.
			evc.DismissEditor += (s, e) => log?.Invoke("dismiss " + s);
			evc.SwitchToOtherEditor += (s, e) => log?.Invoke("other " + s);
			evc.LoadedNewScene += (s, e) => log?.Invoke("loaded " + s);
			wc.Init(p, scID);
			wc.ShowWindow(null);
			return evc;
		}

		static ProjectWindowController ProjectWindow()
		{
			clsProject p = Sample();
			Assert.True(p.CriticalSave());
			return Driver.OpenProject(p);
		}

		const string Bold = "{\\rtf1\\ansi Plain \\b bold\\b0  and \\i italic\\i0 .}";

		[Fact]
		public void SceneFieldsAndFormattedTextAreSavedAndComeBackTheSame()
		{
			clsProject p = Sample();
			Driver.Run(Editor(p, 1).View.Window, "set txtMain " + Bold + "\nset txtTitle Arrival\nset txtGoal Goal\nset txtTags a;b\npick cmbRatings1 4\n"
				+ "pick cmbStatus 2\nclick optOnlyExportWhen\ncheck chkOnlyWhenRTF on\nclick optSubplot\nclick optReaction\nclick cmdSave_Clicked\nclose");
			clsScene Sc = p.get_SceneByID(1);
			Assert.Equal("Plain [b]bold[/b] and [i]italic[/i].", Sc.Markup);
			Assert.Equal(new object[] { "Arrival", "Goal", "a;b", 5, 3, true, true, true, true, false },
				new object[] { Sc.Title, Sc.Goal, Sc.Tags, Sc[1], Sc.Status, Sc.ExportCondSpecific, Sc.ExportWhenRTF, Sc.SubPlot, Sc.ReactionScene, Sc.Locked });
			// Reopening, showing and closing without edits must give back plain text in the text
			// box and leave the stored markup unchanged.
			string shown = Driver.Run(Editor(p, 1).View.Window, "show\nclose");
			Assert.Contains("txtMain: Plain bold and italic.", shown);
			Assert.Contains("cmbStatus: 1st Edit (item 2 of 5)", shown);
			Assert.Equal("Plain [b]bold[/b] and [i]italic[/i].", Sc.Markup);
		}

		[Fact]
		public void TypedTextIsAutosavedAndBackedUpAndCountedEveryFiveSeconds()
		{
			clsProject p = Sample();
			// This setting is global, so the test restores it to 5 afterwards; an assertion
			// failing first would leave it at 1.
			G.cSettings.sSet("SequentialFrequency", 1);
			var evc = Editor(p, 1);
			string shown = Driver.Run(evc.View.Window, null, new Slow("set txtMain one two three\n\nshow"));
			// The text box is reached through a non-public property so that the test can check
			// that the autosave tick cleared its unsaved flag.
			var txtMain = typeof(EditorViewController).GetProperty("txtMain", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
			Assert.False(((txtEditorMain)txtMain.GetValue(evc)).Dirty);
			evc.View.Window.Close();
			Assert.Equal("one two three", p.get_SceneByID(1).Markup);
			Assert.Contains("tssSceneWordCount: Scene: 3w", shown);
			// The backup zip is searched for below the project's temporary folder, so a single
			// match comes from this run.
			Assert.Single(Directory.GetFiles(Path.GetDirectoryName(p.FileWithPath), "SequentialSceneBackups.zip", SearchOption.AllDirectories));
			G.cSettings.sSet("SequentialFrequency", 5);
		}

		[Theory]
		[InlineData("close", "Changed")]
		[InlineData("click cmdSaveAndExit_Clicked", "Changed")]
		[InlineData("answer 1001\nclick mnuExitSceneNoSave_Clicked", "Content of the scene goes here. (Scenes are where you write your novel)")]
		public void ClosingTheEditorStoresOrDropsTheTextAndLetsTheSceneOpenAgain(string events, string markup)
		{
			var pwc = ProjectWindow();
			clsProject p = pwc.cProject;
			p.EditScene(1);
			NSWindow w = NSApplication.SharedApplication.MainWindow;
			Driver.Run(w, "set txtMain Changed\n" + events);
			// Every way of leaving must hide the window, leave the project with no editor windows,
			// and release the scene's lock. Opening the scene again must then give a new window
			// that takes the lock again.
			Assert.False(w.IsVisible);
			Assert.Equal(0, pwc.WindowCount());
			Assert.Equal(markup, p.get_SceneByID(1).Markup);
			Assert.False(p.get_SceneByID(1).Locked);
			p.EditScene(1);
			Assert.NotSame(w, NSApplication.SharedApplication.MainWindow);
			Assert.True(p.get_SceneByID(1).Locked);
			Driver.Run(NSApplication.SharedApplication.MainWindow, "close");
		}

		[Theory]
		[InlineData(1, "click cmdNextScene_Clicked", 2)]
		[InlineData(2, "click cmdNextScene_Clicked", 3)]
		[InlineData(1, "click cmdPrevScene_Clicked", 3)]
		[InlineData(1, "pick cmbScenes 1", 2)]
		[InlineData(2, "pick cmbChapters 1", 3)]
		public void PrevNextAndTheCombosStoreTheSceneAndSwitchAcrossChapters(int from, string events, int to)
		{
			clsProject p = Sample();
			string log = "";
			var evc = Editor(p, from, s => log += s + ";");
			Driver.Run(evc.View.Window, "set txtTitle Moved\n" + events);
			// Scene 3 exists only after the move: whenever the target is 3, chapter 2, which
			// starts empty, has gained one scene; for other targets it stays empty.
			Assert.Equal(to, evc.GetScID);
			Assert.Equal("loaded " + from + ";", log);
			// Leaving a scene stores its edits and unlocks it, while the log still shows only the
			// first load.
			Assert.Equal("Moved", p.get_SceneByID(from).Title);
			Assert.False(p.get_SceneByID(from).Locked);
			Assert.Equal(to == 3 ? 1 : 0, p.get_ChapterByID(2).SceneCount);
			evc.View.Window.Close();
		}

		[Fact]
		public void AClosedEditorNoLongerFollowsTheProject()
		{
			clsProject p = Sample();
			NSWindow w = Editor(p, 1).View.Window;
			Driver.Run(w, "close");
			p.get_SceneByID(1).Title = "Renamed later";
			p.NotifyChanged(eRecord.eScene, 1);
			// If the closed editor still listened for project changes, the rename would reach its
			// title.
			Assert.DoesNotContain("Renamed later", w.Title);
		}

		[Fact]
		public void SwitchingToASceneOpenElsewhereHandsOverToThatEditor()
		{
			clsProject p = Sample();
			// Locking scene 2 first makes it count as open in another editor. Next must then ask
			// that editor to take over before dismissing this one, in that order.
			p.get_SceneByID(2).Lock();
			string log = "";
			var evc = Editor(p, 1, s => log += s + ";");
			Driver.Run(evc.View.Window, "click cmdNextScene_Clicked");
			Assert.Equal("other 2;dismiss 1;", log);
			Assert.False(evc.View.Window.IsVisible);
		}

		[Theory]
		[InlineData("click cmdAddVP_Clicked", "eCharacter 3")]
		[InlineData("pick cmbViewpoint 1\nclick cmdEditVP_Clicked", "eCharacter 2")]
		[InlineData("dblclick ListItemsAll 0", "eItem 1")]
		[InlineData("dblclick ListLocationsPresent 0", "eLocation 1")]
		[InlineData("menu AddNewLocation:", "eLocation 2")]
		[InlineData("menu AddNewChapter:", "eChapter 3")]
		[InlineData("pick tabViewMain 1\nmenu ctxNew:", "eItem 2")]
		[InlineData("pick tabViewMain 1\npick ListItemsAll 0\nmenu ctxEdit:", "eItem 1")]
		[InlineData("menu ctxEdit:", "")]
		[InlineData("menu ViewEditItems:", "list eItem")]
		public void EditorCreatesAndOpensRecordsAndLists(string events, string expected)
		{
			clsProject p = Sample();
			string edited = "";
			// Each case leaves the last record-edit or list request raised by the project. Ids:
			// the sample has two characters, so a new one is 3, and a new chapter is 3 after the
			// added chapter 2. "ctxEdit:" with nothing picked raises neither event, so the text
			// stays empty.
			p.DoEdit += (what, id) => edited = what + " " + id;
			p.ShowCharLocItemListEvent += what => edited = "list " + what;
			var evc = Editor(p, 1);
			Driver.Run(evc.View.Window, events + "\nclose");
			Assert.Equal(expected, edited);
		}

		[Fact]
		public void ViewpointAndDraggedRecordsBelongToTheScene()
		{
			clsProject p = Sample();
			Driver.Run(Editor(p, 1).View.Window, "pick cmbViewpoint 1\ndrag ListCharAll 0 ListCharPresent 0\ndrag ListItemsPresent 0 ListItemsAll 0\nclose");
			clsScene Sc = p.get_SceneByID(1);
			Assert.Equal(2, Sc.ViewPointID);
			// The drag into the present list must put character 2 in the scene, and the drag out
			// must remove item 1 from it.
			Assert.Equal(new[] { true, true, false }, new[] { Sc.CharIDs.Contains(1), Sc.CharIDs.Contains(2), Sc.ItemIDs.Contains(1) });
		}

		// Each record editor opened last, with the others open behind it: OK saves, Cancel drops, the title bar keeps unsaved.
		[Theory]
		[InlineData(eRecord.eCharacter, "set txtShortname Zed\nclick cmdOk_Clicked", "Zed", 1)]
		[InlineData(eRecord.eCharacter, "set txtShortname Zed\nclick cmdCancel_Clicked", "Edmund", 0)]
		[InlineData(eRecord.eLocation, "set txtTitle Zed\nclick cmdOk_Clicked", "Zed", 1)]
		[InlineData(eRecord.eItem, "set txtTitle Zed\nclose", "Zed", 0)]
		[InlineData(eRecord.eChapter, "set txtTitle Zed\nclick cmdCancel_Clicked", "Chapter 1", 0)]
		public void RecordEditorsSaveOrDropAndCloseOnlyTheirOwnWindow(eRecord kind, string events, string title, int saves)
		{
			var pwc = ProjectWindow();
			clsProject p = pwc.cProject;
			LibLorbeto.XMLClasses.clsBase rec = kind == eRecord.eCharacter ? p.get_CharByID(1) : kind == eRecord.eLocation ? p.get_LocationByID(1)
				: kind == eRecord.eItem ? p.get_ItemByID(1) : p.get_ChapterByID(1);
			int saved = 0;
			rec.Saved += id => saved++;
			var open = new System.Collections.Generic.Dictionary<eRecord, Action> { [eRecord.eCharacter] = () => p.EditChar(1),
				[eRecord.eLocation] = () => p.EditLoc(1), [eRecord.eItem] = () => p.EditItem(1), [eRecord.eChapter] = () => p.EditChapter(1) };
			// The kind under test is opened last, so it becomes the main window that receives the
			// events. The count of 3 shows that closing it left the other three editors open.
			foreach (var k in open.Keys.Where(k => k != kind).Append(kind)) open[k]();
			Driver.Run(NSApplication.SharedApplication.MainWindow, events);
			Assert.Equal(new object[] { title, saves, 3 }, new object[] { rec.Title, saved, pwc.WindowCount() });
		}

		[Theory]
		[InlineData("check chkDoNotExport on\ncheck chkSuppressChapterBreak on\ncheck chkBeginsNewSection on\nclick cmdNext_Clicked\nclick cmdOk_Clicked", true, true, true)]
		[InlineData("check chkDoNotExport on\nclick cmdNext_Clicked\ncheck chkDoNotExport off\nclick cmdPrev_Clicked\ncheck chkDoNotExport off\nclick cmdOk_Clicked", false, false, false)]
		[InlineData("click cmdNext_Clicked\nclick cmdPrev_Clicked\ncheck chkSuppressChapterTitle on\nclose", false, false, true)]
		public void ChapterEditorStepsThroughChaptersAndSetsTheirFlags(string events, bool unused1, bool breakAndSection1, bool unused2)
		{
			clsProject p = Sample();
			// Chapter 2 starts unused, so the last case can show that only stepping, with no
			// change, leaves its flag as it was.
			p.get_ChapterByID(2).Unused = true;
			var wc = G.GetWindowController("frmEditChapter", "Editor") as EditChapterWindowController;
			wc.Init(p, 1);
			wc.ShowWindow(null);
			string finished = "";
			p.FinishedEditingEvent += (what, id) => finished = what + " " + id;
			Driver.Run(wc.Window, events);
			clsChapter ch = p.get_ChapterByID(1);
			// Flags set before Next apply to chapter 1. In the second case the flag is unchecked
			// on chapter 2 and again on chapter 1 after Prev, so both end false. The title flag is
			// expected only in the case that ends with close, showing that closing keeps it.
			Assert.Equal(new[] { unused1, breakAndSection1, breakAndSection1, unused2 }, new[] { ch.Unused, ch.SuppressChapterBreak, ch.SectionStart, p.get_ChapterByID(2).Unused });
			Assert.Equal(events.EndsWith("close"), ch.SuppressChapterTitle);
			Assert.StartsWith("eChapter ", finished);
		}
	}
}
