using System.Threading;
using LibYW7;

namespace Mac.Tests
{
	// The update-server stand-in for the app's runs; at the end one last run lets every launch's update timer fire and stop.
	public class AppStartFixture : IDisposable
	{
		/// <summary>
		/// This folder is shared by every test in the class. It holds the served versions folder
		/// and the import input files, which keeps each test's project Folder free of anything but
		/// the projects it makes.
		/// </summary>
		public readonly string Root = Directory.CreateTempSubdirectory("appstart").FullName;
		public readonly UpdateServer.Server Updates;

		public AppStartFixture()
		{
			// The server is created only after these files exist, since it serves the files under
			// Root.
			Directory.CreateDirectory(Path.Combine(Root, "versions"));
			File.WriteAllText(Path.Combine(Root, "versions", "yWriterMac_current.txt"), "9.9.9.9\n");
			File.WriteAllText(Path.Combine(Root, "versions", "yWriterMac_details.txt"), "Version 9.9 brings new things.\n");
			File.WriteAllText(Path.Combine(Root, "versions", "yWriterMac.pkg"), "package 9.9");
			Updates = new UpdateServer.Server(Root);
		}

		public void Dispose()
		{
			// This run uses empty settings, so it writes a fresh settings file, and it needs the
			// server still alive so that its update timer has something to reach.
			new AppStartTests(this).Run("wait\nquit", "");
			// Driver.Start keeps any UPDATE_SERVER that is already set. Without this reset to the
			// unreachable address, runs made later in the process would call the server stopped on
			// the next line.
			Environment.SetEnvironmentVariable("UPDATE_SERVER", Driver.NoUpdates);
			Updates.Dispose();
		}
	}

	// The app's jobs J01-J15 run from its launch path (Main, DidFinishLaunching, OpenFile) with typed events.
	public class AppStartTests : IClassFixture<AppStartFixture>
	{
		readonly string Root;
		readonly UpdateServer.Server Updates;
		string Data = Directory.CreateTempSubdirectory("appdata").FullName;
		string Folder = Directory.CreateTempSubdirectory("appproj").FullName;

		public AppStartTests(AppStartFixture f) { Root = f.Root; Updates = f.Updates; }

		// A reader whose "wait" line lets the 3-second update timer fire before the next event.
		class Waiting : StringReader
		{
			public Waiting(string s) : base(s) { }
			/// <summary>
			/// The "wait" line itself is never handed on: after the five-second sleep the following
			/// line is returned, so "wait\nquit" gives quit to the app. A trailing "wait" returns
			/// null, which ends the input.
			/// </summary>
			public override string ReadLine() { string l = base.ReadLine(); if (l == "wait") { Thread.Sleep(5000); return base.ReadLine(); } return l; }
		}

		/// <summary>
		/// This path must match the one Driver.Start builds from the same data folder.
		/// </summary>
		string Ini { get { return Path.Combine(Data, "yWriterMac", "yWriterMac.ini"); } }

		internal string Run(string events, string settings = null, params string[] args)
		{
			// The variable is set on every run because the fixture's Dispose resets it to the
			// unreachable address.
			Environment.SetEnvironmentVariable("UPDATE_SERVER", Updates.BaseURL);
			// Passing true also routes Console output into the returned text, so app lines written
			// to the console can be asserted on.
			return Driver.Start(Data, new Waiting(events), settings, true, args);
		}

		string SampleProject(string title)
		{
			// The sample project has one chapter with two scenes, which is why the startup test
			// expects "ListScenes: 2 rows".
			clsProject P = LibYW7.modGlobals.SampleProject();
			P.Title = title;
			P.FileWithPath = Path.Combine(Folder, title + ".yw7");
			Assert.True(P.CriticalSave());
			return P.FileWithPath;
		}

		[Fact]
		public void NewEmptyProjectIsSavedAsYw7AndRemembered()
		{
			string shown = Run("menu newDocument\nfile " + Folder + "/Novel\nclose\nquit", "");
			string file = Path.Combine(Folder, "Novel.yw7");
			Assert.True(File.Exists(file));
			Assert.Contains("recent document: " + file, shown);
			Assert.Contains("MostRecentProject=" + file, File.ReadAllText(Ini));
		}

		[Fact]
		public void WizardCreatesTheSampleProjectAndRefusesAnExistingOne()
		{
			string wizard = "menu mnuNewProjectWizard\nclick cmdNext\nset txtProjectTitle My Novel\nclick cmdNext\nset txtAuthorName Ann Author\nclick cmdNext\n"
				+ "click cmdBack\nclick cmdNext\nclick cmdPickFolder\nfile " + Folder + "\nclick cmdNext\nclick cmdNext\nanswer 1000\n";
			// The same wizard events run twice with the same title and folder, so the second pass
			// meets the file made by the first and must report that it exists. The Back then Next
			// pair checks that stepping back keeps the entered values.
			string shown = Run(wizard + "close\n" + wizard + "quit", "");
			string xml = File.ReadAllText(Path.Combine(Folder, "My Novel.yw7"));
			Assert.Contains("window: My Novel", shown);
			Assert.Contains("Hint: start by adding", shown);
			Assert.Contains("Project already exists.", shown);
			Assert.Contains("Ann Author", xml);
			Assert.Contains("<SCENE>", xml);
		}

		[Theory]
		[InlineData(true, "window: Opened")]
		[InlineData(false, "Failed to find yw7 file in folder")]
		public void OpenFolderLoadsItsSoleProject(bool withProject, string expected)
		{
			// Without a project the folder holds no .yw7 file at all, which gives the failure
			// message.
			if (withProject) SampleProject("Opened");
			string shown = Run("menu openDocument\nfile " + Folder + "\nclose\nquit", "");
			Assert.Contains(expected, shown);
		}

		[Fact]
		public void FileNamedAtStartIsOpened()
		{
			string file = SampleProject("Finder");
			// The project path goes in as a program argument, the way a file opened from Finder
			// reaches Main.
			string shown = Run("show\nclose\nquit", "", file);
			Assert.Contains("window: Finder", shown);
			Assert.Contains("ListScenes: 2 rows", shown);
		}

		[Fact]
		public void LastProjectReopensAtStartOnceTheMenuTurnsItOn()
		{
			string file = SampleProject("Again");
			// The first run names a recent project while the reopen setting is still off, so that
			// project must not open. The second run passes null settings, which keeps the file the
			// menu toggle just saved, so the project now reopens.
			Assert.DoesNotContain("window: Again", Run("menu mnuLoadOnStartup\nquit", "MostRecentProject=" + file + "\n"));
			Assert.Contains("LoadPreviousOnStartup=True", File.ReadAllText(Ini));
			Assert.Contains("window: Again", Run("close\nquit"));
		}

		[Theory]
		[InlineData("Book.txt", "Front matter\r\nChapter 1\r\nIt was a dark night.\r\n* * *\r\nNext morning.\r\nChapter 2\r\nThe end.\r\n", "CDATA[It was a dark night.]]")]
		[InlineData("Book.rtf", @"{\rtf1\ansi{\fonttbl{\f0 Times;}}\f0 Intro\par Chapter 1\par It was a {\b dark} night.\par * * *\par Next morning.\par Chapter 2\par The end.\par}", "It was a [b]dark[/b] night.")]
		public void ImportedWorkLandsInTheChosenFolderUnderItsName(string name, string content, string scene)
		{
			string input = Path.Combine(Root, name);
			// The input lives in Root, so Book.yw7 can only have come from the import. The text
			// case splits chapters at "Chapter" lines and scenes at "* * *". The RTF case also
			// checks that bold survives as markup.
			File.WriteAllText(input, content);
			Run("menu mnuImportWIP\nclick cmdPickFile_Clicked\nfile " + input + "\nclick cmdOk_Clicked\nfile " + Folder + "\nclose\nquit", "");
			string xml = File.ReadAllText(Path.Combine(Folder, "Book.yw7"));
			Assert.Contains(scene, xml);
			Assert.Contains("Chapter 2", xml);
			Assert.Contains("Next morning.", xml);
		}

		[Theory]
		[InlineData("set txtChapterHeading \nclick cmdPickFile_Clicked\nfile BOOK\nclick cmdOk_Clicked", "You need to supply a filename and specify the chapter heading.")]
		[InlineData("click cmdPickFile_Clicked\nfile BOOK\nclick cmdOk_Clicked\ncancel", "Import cancelled - no project file given.")]
		[InlineData("set txtChapterHeading Part\nclick cmdPickFile_Clicked\nfile BOOK\nclick cmdOk_Clicked\nfile FOLDER", "Import failed - no 'Part' headings found")]
		public void ImportWithoutFileHeadingOrFolderMakesNoProject(string events, string message)
		{
			string input = Path.Combine(Root, "Plain.txt");
			File.WriteAllText(input, "Chapter 1\nText\n");
			// BOOK and FOLDER in the event text are replaced with real paths. The three cases are:
			// an empty chapter heading, a cancelled folder panel, and a heading ("Part") that the
			// file doesn't contain.
			string shown = Run("menu mnuImportWIP\n" + events.Replace("BOOK", input).Replace("FOLDER", Folder) + "\nquit", "");
			Assert.Contains(message, shown);
			Assert.Empty(Directory.GetFiles(Folder, "*.yw7"));
		}

		[Theory]
		[InlineData("cmdOk", "/ebk")]
		[InlineData("cmdCancel", "")]
		public void SettingsDialogStoresThePathsOnOk(string button, string expected)
		{
			Run("menu mnuSettings\nset txtIncludesPath /inc\nset txtEbookExportPath /ebk\nclick " + button + "\nquit", "");
			Assert.Equal(expected, LibYW7.modGlobals.EBOOK_EXPORT_PATH);
			// For OK, expected is "/ebk", so the settings file must contain the line. For Cancel,
			// expected is "", so the line must be absent.
			Assert.Equal(expected != "", File.ReadAllText(Ini).Contains("EbookExportPath=/ebk"));
		}

		[Fact]
		public void GlobalVariableIsWrittenAndReadBackAtTheNextStart()
		{
			string file = Path.Combine(Data, "yWriterMac", "GlobalVars.XML");
			Run("menu mnuEditGlobalVar\nset txtVarName Hero\nset txtValue Ann Smith\ncheck chkConditional on\npick cmbCondition 1\nclick cmdAddVar\n"
				+ "set txtVarName Town\nset txtValue Paris\ncheck chkConditional off\nclick cmdAddVar\nset txtVarName Villain\nclick cmdAddVar\nclick cmdOk\nquit", "");
			Assert.Contains("Hero", File.ReadAllText(file));
			// OK on a picked variable keeps its condition; after deleting the first and last, OK leaves the other one as it was.
			string shown = Run("menu mnuEditGlobalVar\npick ListVar 0\nclick cmdOk\nmenu mnuEditGlobalVar\npick ListVar 0\nshow\npick ListVar 0,2\nclick cmdDelete\nclick cmdOk\nquit");
			Assert.Contains("txtVarName: Hero", shown);
			Assert.Contains("txtValue: Ann Smith", shown);
			Assert.Contains("cmbCondition: LaTeX", shown);
			Assert.DoesNotContain("Ann Smith", File.ReadAllText(file));
			Assert.Contains("Paris", File.ReadAllText(file));
			Assert.DoesNotContain("Villain", File.ReadAllText(file));
		}

		[Fact]
		public void LogViewerShowsTheLog()
		{
			Assert.Contains("Program Startup", Run("menu mnuViewLogFile\nshow\nclose\nquit", ""));
		}

		[Fact]
		public void SplashAndAboutShowUnregisteredVersion()
		{
			string shown = Run("menu mnuAbout\nshow\nquit", "");
			// Splitting on the title gives one more piece than there are matches. For example, the
			// title twice gives three pieces, so 3 - 1 = 2 windows: the splash at launch and the
			// About box.
			Assert.Equal(2, shown.Split("window: Welcome to yWriter Mac").Length - 1);
			Assert.Contains("lblRegisteredTo: Unregistered", shown);
			Assert.Contains("lblVersion: yWriter Mac version 1.0.1", shown);
		}

		[Fact]
		public void UpdateCheckFromTheMenuShowsTheServersVersionAndDetails()
		{
			// The "wait" gives the download time to finish before "show". The frequency picked in
			// the dialog must then be stored in the settings file as 2.
			string shown = Run("menu mnuCheckForUpdate_Clicked\nclick cmdShowDetails_Clicked\npick cmbFrequency 2\nclick cmdDownloadAndInstall_Clicked\nwait\nshow\nclick cmdExit_Clicked\nquit", "");
			string package = Path.Combine(Data, "yWriterMac", "yWriterMac.pkg");
			Assert.Contains("lblLatest: Latest version: 9.9.9.9", shown);
			Assert.Contains("txtDetails: Version 9.9 brings new things.", shown);
			Assert.Equal("package 9.9", File.ReadAllText(package));
			Assert.Contains("open: " + package, shown);
			Assert.Contains("UpdateCheckV2Frequency=2", File.ReadAllText(Ini));
		}

		[Fact]
		public void UpdateCheckAfterLaunchReportsOnTheSplash()
		{
			// Nothing is clicked here: the check started at launch is the only thing that can put
			// the served version onto the splash.
			Assert.Contains("txtNewVersion: A new version is available!", Run("wait\nshow\nquit", ""));
		}

		[Fact]
		public void RegistrationIsRefused()
		{
			string shown = Run("menu mnuRegister_Clicked\nset txtName Bob\nset txtSerial 1234\nclick cmdOkay_Clicked\nanswer 1000\nclick cmdCancel_Clicked\nquit", "");
			Assert.Contains("Invalid registration", shown);
			Assert.DoesNotContain("RegName=", File.ReadAllText(Ini));
		}

		[Theory]
		[InlineData("mnuWiki", "open url: https://wiki.novelhelp.example/")]
		public void WebPagesAreOpened(string menu, string expected)
		{
			Assert.Contains(expected, Run("menu " + menu + "\nquit", ""));
		}

		[Theory]
		[InlineData(1000, true)]
		[InlineData(1001, false)]
		public void QuitSavesSettingsAndAsksAboutOpenProjects(int answer, bool stillRunning)
		{
			string file = SampleProject("Open");
			// The project is open from the start, so quitting asks first. Answer 1000 keeps the
			// app running, and the following "show" and "close" still act on the project window.
			// With 1001 the app quits and those events are never read. Either way the toggled
			// setting must already be saved.
			string shown = Run("menu mnuLoadOnStartup\nquit\nanswer " + answer + "\nshow\nclose", "", file);
			Assert.Contains("You still have projects open.", shown);
			Assert.Equal(stillRunning, shown.Contains("front: Open"));
			Assert.Contains("LoadPreviousOnStartup=True", File.ReadAllText(Ini));
		}
	}
}
