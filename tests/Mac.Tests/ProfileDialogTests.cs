/*
 * Builds a three-chapter project with preset "Old" holding chapter 1 and opens it. The tests then
 * drive the picker's ebook-exporter, LaTeX-profile and preset editors with "|"-separated events,
 * and check the files and preset fields those editors save.
 */
using LibYW7;
using yWriterMac;

namespace Mac.Tests
{
	// The picker's profile and preset dialogs (J57-J59), driven from the project window's export menus with typed events.
	public class ProfileDialogTests
	{
		// Chapters 1-3; preset "Old" = chapter 1.
		static ProjectWindowController Window()
		{
			clsProject p = LibYW7.modGlobals.SampleProject();
			p.AddNewChapter();
			p.AddNewChapter();
			p.cExports.CreateFromXML("<PROJECTEXPS><PROJECTEXP><ID>1</ID><Title><![CDATA[Old]]></Title><AKA><![CDATA[1]]></AKA></PROJECTEXP></PROJECTEXPS>");
			return Driver.OpenProject(Driver.Saved(p));
		}

		static string Run(ProjectWindowController pwc, string events)
		{
			return Driver.Run(pwc.Window, events.Replace("|", "\n"));
		}

		[Fact]
		public void ConverterPathSetInTheEbookProfileIsTheOneRun()
		{
			var pwc = Window();
			string data = Directory.CreateTempSubdirectory().FullName, exe = Path.Combine(data, "ebook-convert");
			// Reflection swaps the static DATAPATH of cLocalVar for a temp folder, so the
			// converter script is written where the test can read it; the old value is put back
			// after the run.
			var DataPath = typeof(AppDelegate).Assembly.GetType("yWriterMac.cLocalVar").GetField("DATAPATH");
			object before = DataPath.GetValue(null);
			DataPath.SetValue(null, data);
			// An empty file at the chosen path is enough for the converter to be found.
			File.WriteAllText(exe, "");
			string shown = Run(pwc, "menu mnuExportToEbook:|check chkShowMobiEpubSelect on|click cmdEditMobiEpub_Clicked:|set txtExportName Kobo|set txtCalibrePath "
				+ exe + "|click cmdOk|check chkExportEpub on|click cmdOk_Clicked:");
			DataPath.SetValue(null, before);
			Assert.DoesNotContain("not found", shown);
			// The script must start with the path set in the Kobo profile followed by a space,
			// which shows that path is the one run.
			Assert.StartsWith(exe + " ", File.ReadAllText(Path.Combine(data, "ConvertToEpub.sh")));
		}

		[Fact]
		public void LatexProfileIsMadeNewThenReopenedAndSaved()
		{
			var pwc = Window();
			// Creates a LaTeX profile titled Book, saves it, then reopens it from the picker; the
			// two dumps must show the title and the combo naming it.
			string shown = Run(pwc, "menu mnuExportToLatex:|click cmdAddLatexHeader_Clicked:|set txtTitle Book|click cmdOk_Clicked:"
				+ "|click cmdAddLatexHeader_Clicked:|show|click cmdOk_Clicked:|show");
			Assert.Contains("txtTitle: Book", shown);
			Assert.Contains("cmbLatexHeaderFile: Book", shown);
			// The saved exporter is read back by name to confirm its title reached disk.
			Assert.Equal("Book", G.cXML.ExtractString(modLatex.ReadLatexExporter(pwc.cProject, "Book"), "Title"));
		}

		[Fact]
		public void CancelledLatexProfileIsNotSaved()
		{
			var pwc = Window();
			Run(pwc, "menu mnuExportToLatex:|click cmdAddLatexHeader_Clicked:|set txtTitle Book|click cmdCancel_Clicked:");
			// Cancelling the new profile leaves no .ybtex file in EBKFolder.
			Assert.Empty(Directory.GetFiles(pwc.cProject.EBKFolder, "*.ybtex"));
		}

		[Fact]
		public void PresetChaptersDraggedInTheEditorAreSaved()
		{
			var pwc = Window();
			// A new preset starts with all three chapters not exported. Dragging rows 0 and 2 to
			// the export list takes chapters 1 and 3 and leaves one row, chapter 2. Saving adds a
			// second preset after "Old".
			string shown = Run(pwc, "menu mnuExportToRTF:|click optPresets|click cmdEditPresets_Clicked:|set txtExportName Ends|set txtExportFilename ends"
				+ "|drag ListNoExport 0,2 ListExport 0 above|show|click cmdSavePreset|click cmdOk|show");
			Assert.Contains("ListNoExport: 1 rows", shown);
			Assert.Contains("cmbPresets: Old (item 0 of 2)", shown);
			clsExport e = pwc.cProject.cExports.get_ByID(pwc.cProject.cExports.IDByTitle("Ends", false));
			// Trim(';') strips any leading or trailing separators before comparing the chapter IDs
			// with "1;3".
			Assert.Equal(new[] { "1;3", "ends" }, new[] { e.ChIDsSemiColonSeparated.Trim(';'), e.ExporterFilename });
		}

		[Fact]
		public void PresetPickedAgainKeepsItsEbookExporterWhenSaved()
		{
			var pwc = Window();
			pwc.cProject.cExports.get_ByID(1).EpubExporter = "Kobo";
			// An exporter named Kobo is edited and saved, then preset 0 is picked again and saved;
			// its EpubExporter must still read Kobo.
			Run(pwc, "menu mnuExportToRTF:|click cmdEditPresets_Clicked:|click cmdEdit|set txtExportName Kobo|click cmdOk|pick cmbFilter 0|click cmdSavePreset|click cmdOk");
			Assert.Equal("Kobo", pwc.cProject.cExports.get_ByID(pwc.cProject.cExports.IDByTitle("Old", false)).EpubExporter);
		}

		[Theory]
		[InlineData("click cmdSavePreset|answer 1000", "Please set the export name first", 1)]
		[InlineData("pick cmbFilter 0|click cmdDelete", "txtExportName: Old", 0)]
		[InlineData("drag ListNoExport 0 ListNoExport 0 above", "drop refused", 1)]
		public void PresetEditorRefusesAndDeletes(string events, string shownText, int presets)
		{
			var pwc = Window();
			// Saving without a name is refused and keeps one preset. Picking "Old" and deleting
			// leaves none. Dropping a row onto its own list is refused.
			string shown = Run(pwc, "menu mnuExportToRTF:|click cmdEditPresets_Clicked:|" + events + "|show");
			Assert.Contains(shownText, shown);
			Assert.Equal(presets, pwc.cProject.cExports.Count);
		}
	}
}
