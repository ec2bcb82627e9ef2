/*
 * Each test instance saves a sample project with one added chapter into its own temp folder. Run
 * starts the app through Driver.Start on that file, with the events read from a StringReader, and
 * returns the transcript, which the tests search for what reopening a closed project or editor
 * shows.
 */
using LibYW7;

namespace Mac.Tests
{
	// Windows the app keeps registered by key: a project by the file it was opened from, a chapter editor by the chapter it was opened for.
	public class LooseEndsTests
	{
		string Data = Directory.CreateTempSubdirectory("ledata").FullName;
		string Folder = Directory.CreateTempSubdirectory("leproj").FullName;
		string File7 { get { return Path.Combine(Folder, "Novel.yw7"); } }

		public LooseEndsTests()
		{
			clsProject P = LibYW7.modGlobals.SampleProject();
			P.FileWithPath = File7;
			P.AddMultipleChaptersToProject(1);
			Assert.True(P.CriticalSave());
		}

		string Run(string events)
		{
			return Driver.Start(Data, new StringReader(events), "", false, File7);
		}

		[Fact]
		public void ProjectClosedAfterAVersionChangeIsLoadedAgainWhenReopened()
		{
			// Switching the project to the yw6 format writes Novel.yw6. Reopening through the open
			// panel on the folder must list the yw7 file again as a recent document, without the
			// "projects open" warning.
			string shown = Run("menu mnuProjectSettings\ncheck optYW6 on\nclick cmdOk_Clicked\nclose\nmenu openDocument\nfile " + Folder + "\nclose\nquit");
			Assert.True(File.Exists(Path.Combine(Folder, "Novel.yw6")));
			Assert.Contains("recent document: " + File7, shown.Substring(shown.IndexOf("open panel:")));
			Assert.DoesNotContain("You still have projects open.", shown);
		}

		[Fact]
		public void ChapterEditorClosedOnAnotherChapterOpensAgainOnItsOwn()
		{
			// cmdNext moves the editor on to the next chapter before it is closed; reopening from
			// the project window must show chapter 1 again.
			string shown = Run("menu mnuEditSelectedChapter\nclick cmdNext_Clicked\nclose\nmenu mnuEditSelectedChapter\nshow\nclose\nclose");
			Assert.Contains("txtTitle: Chapter 1", shown.Substring(shown.LastIndexOf("front:")));
		}
	}
}
