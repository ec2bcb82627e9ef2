/*
 * Backs a modal dialog where the user chooses what to export. The choice is a first-to-last
 * chapter range, one saved preset, or all presets, along with ebook (mobi/epub) and LaTeX exporter
 * settings and tag and viewpoint filters. The caller must call Init with a project and a
 * clsPickOpts before running the window. Init fills the combo boxes, then shows or hides controls
 * according to the Enable flags in the options. OK writes the choices back into that same options
 * object and into the project, sets dialogResult and closes the window. Cancel only sets
 * dialogResult and closes. Closing triggers ViewWillDisappear, which stops the modal session.
 */
using System;
using System.IO;

using Foundation;
using AppKit;
using LibYW7;
using LibLorbeto;
using LibLorbetoMac;
using modGlobals = LibLorbetoMac.modGlobals;

namespace yWriterMac
{
	[Register("PickChaptersViewController")]
	public class PickChaptersViewController : NSViewController
	{
		#region "Declarations"
		/// <summary>
		/// Set to OK by cmdOk_Clicked and to Cancel by cmdCancel_Clicked; closing the window any
		/// other way leaves it unchanged.
		/// </summary>
		public DialogResult dialogResult;
		/// <summary>
		/// Options object shared with the caller: its Enable flags decide which controls appear,
		/// and cmdOk_Clicked writes the user's choices back into it.
		/// </summary>
		clsPickOpts cOpt;
		/// <summary>
		/// Source of chapters, characters, presets and the exporter folder; SaveChapterExporter
		/// also writes the ebook settings back into it.
		/// </summary>
		clsProject cProject;
        bool SuppressEbookExporterUpdate;
        bool SuppressLatexExporterUpdate;
        #endregion

        #region "Constructors, Destructors, Loaders"
        /// <summary>
        /// Wraps the native controller when the view is loaded; setup happens in ViewDidLoad and
        /// Init.
        /// </summary>
        public PickChaptersViewController (IntPtr handle) : base (handle)
		{

		}

		/// <summary>
		/// The order of calls at the end matters: ProcessPickOpts may select a preset by name and
		/// an ebook exporter, so the preset and exporter combos must already be filled.
		/// </summary>
		public void Init(clsProject ProjectClass, clsPickOpts PickOpts)
		{
			cProject = ProjectClass;
			cOpt = PickOpts;
			// A failure while filling the chapter or character combos is logged, and the rest of
			// Init still runs.
			try
			{
				// Fill the chapter comboboxes
				cmbFirstChapter.UsesDataSource = true;
				this.cmbFirstChapter.DataSource = new ChapterComboDataSource(this.cProject);
				// With zero chapters the combos stay empty, and nothing is selected.
				if (this.cProject.ChapterCount > 0)
				{
					this.cmbFirstChapter.SelectItem(0);
				}

				cmbLastChapter.UsesDataSource = true;
				this.cmbLastChapter.DataSource = new ChapterComboDataSource(this.cProject);
				if (this.cProject.ChapterCount > 0)
				{
					// Defaults the range to the whole book: with 12 chapters, items 0 and 11 are
					// selected.
					this.cmbLastChapter.SelectItem(this.cProject.ChapterCount - 1);
				}

				cmbViewPoint.UsesDataSource = true;
				// No character is selected, so the viewpoint filter applies only once the user picks one.
				this.cmbViewPoint.DataSource = new CharacterComboDataSource(this.cProject);
			}
			catch (Exception e)
			{
                modGlobals.cLog.AddAction(e, System.Reflection.MethodBase.GetCurrentMethod());
			}
			this.LoadPresets();
			this.FillEbookExporterCombo();
			this.FillLatexExporterCombo();
			this.ProcessPickOpts();
		}
		#endregion

		#region "Visibility Methods"
		/// <summary>
		/// Turns each Enable flag of the options into shown or hidden controls.
		/// </summary>
		void ProcessPickOpts()
		{
            // Presets
			if (this.cOpt.EnableAllPresets)
			{
				EnableAllPresets();
			}
			else
			{
                DisableAllPresets();
			}

            // MobiEpub select
			if (this.cOpt.EnableMobiEpubSelect)
			{
				EnableMobiEpubSelect();
				// Either Mobi/Epub select is enabled or Latex
				// but not both because Calibre and Latex are
				// not compatible.
				DisableLatexSelect();
			}
			else
			{
				DisableMobiEpubSelect();
			}

            // Latex select
			if (this.cOpt.EnableLatexSelect)
			{
				// If both the Mobi/Epub and LaTeX flags are set, this block runs second, so LaTeX
				// ends up visible and Mobi/Epub hidden.
				EnableLatexSelect();
				// Either Mobi/Epub select is enabled or Latex
				// but not both because Calibre and Latex are
				// not compatible.
				DisableMobiEpubSelect();
			}
			else
			{
				DisableLatexSelect();
			}

            // Printer select
			if (this.cOpt.EnablePrinterSelect)
			{
				EnablePrinterSelect();
			}
			else
			{
				DisablePrinterSelect();
			}

            // Tag filter
			if (this.cOpt.EnableTagFilter)
			{
				EnableTagFilter();
			}
			else
			{
				DisableTagFilter();
			}

            // Viewpoint filter
			if (this.cOpt.EnableVPFilter)
			{
				EnableVPFilter();
			}
			else
			{
				DisableVPFilter();
			}

            // Summaries
			if (this.cOpt.EnableSceneSummaries)
			{
				EnableSceneSummaries();
			}
			else
			{
				DisableSceneSummaries();
			}

            // Comments
			if (this.cOpt.EnableComments)
			{
				EnableComments();
			}
			else
			{
				DisableComments();
			}

			// Restores the preset chosen last time and checks its radio button; this shows the All
			// Presets option even when EnableAllPresets is false.
			if (cOpt.UsePreset)
			{
				this.SetCurrentPreset(cOpt.SelectedPresetName);
				optPresets.Checked = true;
				EnableAllPresets();
            }
            
        }

        /// <summary>
        /// Showing the checkbox also clears it, so comments start unselected.
        /// </summary>
        public void EnableComments()
		{
			chkIncludeComments.Hidden = false;
			chkIncludeComments.Checked = false;
		}

		public void DisableComments()
		{
			chkIncludeComments.Visible = false;
		}

		public void EnableSceneSummaries()
		{
			chkIncludeSummaries.Visible = true;
		}

		/// <summary>
		/// Unchecking here makes cmdOk_Clicked report SaveSummaries as false whenever summaries are
		/// disabled.
		/// </summary>
		public void DisableSceneSummaries()
		{
			chkIncludeSummaries.Visible = false;
            chkIncludeSummaries.Checked = false;
		}

		public void EnableTagFilter()
		{
			lblTags.Hidden = false;
			txtTags.Hidden = false;
		}

		public void DisableTagFilter()
		{
			lblTags.Hidden = true;
			txtTags.Hidden = true;
		}

		public void EnableVPFilter()
		{
			lblVP.Hidden = false;
			cmbViewPoint.Hidden = false;
		}

		public void EnableAllPresets()
		{
			optAllPresets.Hidden = false;
		}

		public void DisableAllPresets()
		{
			optAllPresets.Hidden = true;
		}

		public void DisableVPFilter()
		{
			lblVP.Hidden = true;
			cmbViewPoint.Hidden = true;
		}

		public void EnablePrinterSelect()
		{
			
		}

		public void DisablePrinterSelect()
		{
			
		}


		public void DisableMobiEpubSelect()
		{
			chkShowMobiEpubSelect.Hidden = true;
			fraMobiEpub.Hidden = true;
		}

		/// <summary>
		/// InitChapterExporter then overwrites the checkbox with the project's saved
		/// MobiEpubEnabled value, so the saved value wins over the true set just before.
		/// </summary>
		public void EnableMobiEpubSelect()
		{
			chkShowMobiEpubSelect.Hidden = false;
			chkShowMobiEpubSelect.Checked = true;
			fraMobiEpub.Hidden = false;
			InitChapterExporter();
		}

		public void EnableLatexSelect()
		{
			fraLatex.Hidden = false;
		}

		public void DisableLatexSelect()
		{
			fraLatex.Hidden = true;
		}
        #endregion

        #region "Event Handlers"
        /// <summary>
        /// Attached in ViewDidLoad; keeps the file-name label in step with the selected LaTeX
        /// header.
        /// </summary>
        void cmbLatexHeaderFile_Changed(object sender, EventArgs e)
		{
			ShowCurrentLatexHeader();
		}

		void ShowCurrentLatexHeader()
		{
            // The label shows only the file-name part of the combo's text.
            lblLatexFile.StringValue = modGlobals.cFile.FileOnly(cmbLatexHeaderFile.StringValue);
		}

		void chkShowMobiEpub_Clicked(object sender, EventArgs e)
		{
			// The frame is hidden whenever the checkbox is unchecked and shown when it is checked.
			if (chkShowMobiEpubSelect.Checked)
			{
				fraMobiEpub.Hidden = false;
			}
			else
			{
				fraMobiEpub.Hidden = true;
			}
		}

		#endregion

		#region "Misc Functions"
		/// <summary>
		/// Creates a fresh data source on each call, so calling it again after editing picks up
		/// added or renamed presets; the first preset is selected if any exist.
		/// </summary>
		void LoadPresets()
		{
			try
			{
				cmbPresets.UsesDataSource = true;
				this.cmbPresets.DataSource = new PresetComboDataSource(this.cProject);
				if (cProject.cExports.Count > 0)
				{
					this.cmbPresets.SelectItem(0);
				}
			}
			catch (Exception e)
			{
                modGlobals.cLog.AddAction(e, System.Reflection.MethodBase.GetCurrentMethod());
			}
		}

		/// <summary>
		/// Lists the *.ybtex files in the project's EBKFolder, then puts the project's current
		/// LaTeX exporter name in the combo text. It runs again after a profile is saved, so new
		/// files appear.
		/// </summary>
		void FillLatexExporterCombo()
		{
			clsCollection<string> cCol = this.cProject.cFields.get_Collection("LatexExporters");
			cmbLatexHeaderFile.UsesDataSource = true;
			string[] strExporters = modGlobals.cFile.FilesInFolder(cProject.EBKFolder, false, "*.ybtex");
			this.cmbLatexHeaderFile.DataSource = new LatexProfilesSource(strExporters);
			this.cmbLatexHeaderFile.StringValue = cProject.CurrentLatexExporter;               
			ShowCurrentLatexHeader();
		}

		/// <summary>
		/// The name is looked up through the data source; a negative result (name not found) leaves
		/// the current selection as it is.
		/// </summary>
		void SetCurrentPreset(string PresetName)
		{
			nint SelectedIndex;
			SelectedIndex = cmbPresets.DataSource.IndexOfItem(cmbPresets, PresetName);
			if (SelectedIndex >= 0)
			{
				cmbPresets.SelectItem(SelectedIndex);
			}
			
		}

        /// <summary>
        /// Copies the project's saved ebook settings into the checkboxes and the exporter combo; it
        /// is the reverse of SaveChapterExporter.
        /// </summary>
        void InitChapterExporter()
        {
			chkExportMobi.Checked = cProject.MobiExport;
			chkExportEpub.Checked = cProject.EpubExport;

			chkShowMobiEpubSelect.Checked = cProject.MobiEpubEnabled;

			//Set index of combobox to saved value
			SelectCurrentExporter();	
        }

		void SaveChapterExporter()
		{
			cProject.MobiEpubEnabled = chkShowMobiEpubSelect.Checked;
			cProject.MobiExport = chkExportMobi.Checked;
			cProject.EpubExport = chkExportEpub.Checked;
			cProject.ExporterName = cmbEbookExporters.StringValue;
		}


		/// <summary>
		/// Resolves the preset by the title currently shown in cmbPresets. The preset's AKAArray
		/// holds chapter IDs as strings, and Convert.ToInt16 throws on an entry that is not
		/// numeric. For example, {"3", " ", "7"} with chapter 7 unused and WithUnused false yields
		/// only ID 3.
		/// </summary>
		void UsePreset(string strPresetName)
		{
			clsExport pr;
			int p_ID;

			// Cleared first so IDs from an earlier pick do not stay in the collection.
			cOpt.colPickedChIDs.Clear();
			p_ID = cProject.cExports.IDByTitle(cmbPresets.StringValue, false);
            pr = cProject.cExports.get_ByID(p_ID);
			foreach (string ch_id in pr.AKAArray)
			{
				if (ch_id.Trim().Length > 0)
				{
					if (cOpt.WithUnused || !cProject.get_ChapterByID(Convert.ToInt16(ch_id)).Unused)
					{
                        cOpt.colPickedChIDs.Add(Convert.ToInt16(ch_id), ch_id, null, null);
					}
				}
			}
			cOpt.PickedFilename = pr.ExporterFilename;
			// A non-empty EpubExporter is what turns on Calibre for the preset and names its ebook
			// profile.
			if (pr.EpubExporter.Length > 0)
			{
				cOpt.RunCalibre = true;
				cOpt.EbookProfileName = pr.EpubExporter;
			}
			else
			{
				cOpt.RunCalibre = false;
				cOpt.EbookProfileName = "";
			}
			// These preset flags replace the DoMobi and DoEpub values that cmdOk_Clicked cleared
			// just before calling this method.
			chkExportMobi.Checked = pr.ExportMobi;
			chkExportEpub.Checked = pr.ExportEpub;
			cOpt.DoMobi = pr.ExportMobi;
			cOpt.DoEpub = pr.ExportEpub;
		}

		/// <summary>
		/// Walks chapter indexes FirstFile to LastFile inclusive (FirstFile 2 and LastFile 4 visit
		/// 2, 3 and 4). Each ID is keyed by its string form, and unused chapters are skipped unless
		/// WithUnused is set.
		/// </summary>
		void FillSelectedIDs()
		{
			int ch_id;
            cOpt.colPickedChIDs.Clear();
			for (int i = cOpt.FirstFile; i <= cOpt.LastFile; i++)
			{
				ch_id = cProject.Chapters.ChapterByIndex(i).ID;
				if (cOpt.WithUnused || !cProject.get_ChapterByID(ch_id).Unused)
				{
                    cOpt.colPickedChIDs.Add(ch_id, ch_id.ToString(), null, null);
				}
			}
		}

		void SelectCurrentExporter()
		{
			// An empty saved name leaves the exporter combo's selection as it is.
			if (cProject.ExporterName.Length > 0)
			{
				SetExporterIndex(cProject.ExporterName);
			}
		}

		void SetExporterIndex(string ExporterName)
		{
			try
			{
				// Selects the item by its string value; any exception is logged rather than
				// raised.
				cmbEbookExporters.Select(NSObject.FromObject(ExporterName));
			}
			catch (Exception e)
			{
                modGlobals.cLog.AddAction(e, System.Reflection.MethodBase.GetCurrentMethod());
			}
		}
        #endregion

        public override void ViewDidLoad ()
		{
			base.ViewDidLoad ();

            // Handlers are attached here, once, when the view loads.
            chkShowMobiEpubSelect.Clicked += new EventHandler(chkShowMobiEpub_Clicked);
            cmbLatexHeaderFile.SelectionChanged += new EventHandler(cmbLatexHeaderFile_Changed);
        }


		/// <summary>
		/// Each *.ybebk file in EBKFolder is test-loaded with clsSettings. Only files that load are
		/// listed, shown by bare name without extension; failures are logged. Items are appended,
		/// so a caller that refills the list must clear it first.
		/// </summary>
		public void FillEbookExporterCombo()
		{
			bool boolLoaded;
            clsCollection<string> cCol = new clsCollection<string>();
            clsSettings cS = new clsSettings();
			modGlobals.cFile.FillFiles(cProject.EBKFolder, "*.ybebk", ref cCol);
			foreach (var ebkFile in cCol)
			{
                boolLoaded = cS.LoadSettings(Path.Combine(cProject.EBKFolder, ebkFile));
				if (boolLoaded)
				{
					cmbEbookExporters.Add(NSObject.FromObject(modGlobals.cFile.FileWithoutExt(modGlobals.cFile.FileOnly(ebkFile))));
				}
				else
				{
					modGlobals.cLog.Add("Error loading exporter settings from " + ebkFile);
				}
			}
			SelectCurrentExporter();
		}


		#region "Called as events fire during window appearance/disappearance"
		public override void ViewWillAppear()
		{
			base.ViewWillAppear();
		}

		// Called before the view is removed from the window
		public override void ViewWillDisappear()
		{
			base.ViewWillDisappear();
			// Ends the modal session, so closing the window through OK, Cancel or otherwise
			// returns control to the code that ran it.
			NSApplication.SharedApplication.StopModal();
		}
		#endregion

		#region Outlets
		[Outlet]
		clsCheckBox chkExportEpub { get; set; }

		[Outlet]
		clsCheckBox chkExportMobi { get; set; }

		[Outlet]
		clsCheckBox chkIncludeComments { get; set; }

		[Outlet]
		clsCheckBox chkIncludeSummaries { get; set; }

		[Outlet]
		clsCheckBox chkIncludeUnused { get; set; }

		[Outlet]
		clsCheckBox chkShowMobiEpubSelect { get; set; }

		[Outlet]
		NSComboBox cmbEbookExporters { get; set; }

		[Outlet]
		NSComboBox cmbFirstChapter { get; set; }

		[Outlet]
		NSComboBox cmbLastChapter { get; set; }

		[Outlet]
		NSComboBox cmbLatexHeaderFile { get; set; }

		[Outlet]
		NSComboBox cmbPresets { get; set; }

		[Outlet]
		NSComboBox cmbViewPoint { get; set; }

		[Outlet]
		NSButton cmdAll { get; set; }

		[Outlet]
		NSBox fraLatex { get; set; }

		[Outlet]
		NSBox fraMobiEpub { get; set; }

		[Outlet]
		NSBox GroupBoxChapters { get; set; }

		[Outlet]
		NSBox GroupBoxPresets { get; set; }

		[Outlet]
		NSTextField lblLatexFile { get; set; }

		[Outlet]
		NSTextField lblTags { get; set; }

		[Outlet]
		NSTextField lblVP { get; set; }

		[Outlet]
		clsRadioButton optAllPresets { get; set; }

		[Outlet]
		clsRadioButton optChapter { get; set; }

		[Outlet]
		clsRadioButton optPresets { get; set; }

		[Outlet]
		NSTextField txtTags { get; set; }
		#endregion

		#region Actions

		/// <summary>
		/// Opens the LaTeX profile editor for the profile named in the combo. Only an OK result
		/// saves the edited profile and refills the header list.
		/// </summary>
		[Action("cmdAddLatexHeader_Clicked:")]
		void cmdAddLatexHeader_Clicked(NSButton sender)
		{
            try
            {
				// An empty result means no profile of that name yet: the editor starts a new one.
				string CurrentExporter = LibYW7.modLatex.ReadLatexExporter(cProject, cmbLatexHeaderFile.StringValue);
				{
					LatexProfileWindowController myWindow = modGlobals.GetWindowController("frmLatexProfile", "LatexProfile") as LatexProfileWindowController;
					LatexProfileViewController latexView = myWindow.ContentViewController as LatexProfileViewController;
					latexView.Init(CurrentExporter);
                    NSApplication.SharedApplication.RunModalForWindow(myWindow.Window);
					if (latexView.dialogResult == DialogResult.OK)
                    {
						CurrentExporter = latexView.FormToData();
                        LibYW7.modLatex.SaveLatexExporter(cProject, CurrentExporter);
                        FillLatexExporterCombo();
                    }
				}

            }
			catch (Exception e) 
            {
                modGlobals.cLog.AddAction(e, System.Reflection.MethodBase.GetCurrentMethod());
			}
        }

        /// <summary>
        /// Closing the window leads to ViewWillDisappear, which stops the modal session.
        /// </summary>
        [Action("cmdCancel_Clicked:")]
        void cmdCancel_Clicked (NSButton sender)
		{
			dialogResult = DialogResult.Cancel;
			this.View.Window.Close();
		}

		/// <summary>
		/// The exporter list is rebuilt however the editor closes. RemoveAll is needed because
		/// FillEbookExporterCombo only appends.
		/// </summary>
		[Action("cmdEditMobiEpub_Clicked:")]
		void cmdEditMobiEpub_Clicked (NSButton sender)
		{
            try
            {
				MobiEpubWindowController myWindow = modGlobals.GetWindowController("frmMobiEpub","MobiEpub") as MobiEpubWindowController;
				MobiEpubViewController MobiEpubView = myWindow.ContentViewController as MobiEpubViewController;
				MobiEpubView.Init(cProject, cmbEbookExporters.StringValue);
				NSApplication.SharedApplication.RunModalForWindow(myWindow.Window);
				cmbEbookExporters.RemoveAll();
				FillEbookExporterCombo();
			}
			catch (Exception e)
			{
                modGlobals.cLog.AddAction(e, System.Reflection.MethodBase.GetCurrentMethod());
			}
        }

		/// <summary>
		/// After the presets editor closes, the presets are reloaded from the project and the
		/// selection is restored by name; a preset that no longer exists leaves the default first item.
		/// </summary>
		[Action("cmdEditPresets_Clicked:")]
		void cmdEditPresets_Clicked(NSButton sender)
		{
			PresetsWindowController myWindow = modGlobals.GetWindowController("frmPresets", "Presets") as PresetsWindowController;
			PresetsViewController PresetsView = myWindow.ContentViewController as PresetsViewController;
			PresetsView.Init(cProject, new clsExport());
			NSApplication.SharedApplication.RunModalForWindow(myWindow.Window);
			// Captured before LoadPresets, which replaces the data source and moves the selection
			// to the first item.
			string CurrentPreset = cmbPresets.StringValue;
			LoadPresets();
			SetCurrentPreset(CurrentPreset);
		}

		[Action("cmdOk_Clicked:")]
		void cmdOk_Clicked(NSButton sender)
		{
			// Runs first, so the project's ebook settings are stored even when the
			// missing-exporter check below returns without closing.
			SaveChapterExporter();
			cOpt.WithUnused = chkIncludeUnused.Checked;
			cOpt.DoMobi = chkExportMobi.Checked;
			cOpt.DoEpub = chkExportEpub.Checked;
			if (cOpt.EnableLatexSelect)
			{
				cOpt.SelectedLatexExporter = cmbLatexHeaderFile.StringValue;
			}
			cOpt.SaveSummaries = chkIncludeSummaries.Checked;
			cOpt.SaveComments = chkIncludeComments.Checked;
			// Three modes: a single preset, all presets, or otherwise the chapter range.
			if (optPresets.Checked)
			{
				// Cleared here because UsePreset sets them again from the chosen preset's own
				// flags.
				cOpt.DoEpub = false;
				cOpt.DoMobi = false;
				cOpt.UsePreset = true;
				cOpt.UseAllPresets = false;
				UsePreset(cmbPresets.StringValue);
			}
			else if (optAllPresets.Checked)
			{
				cOpt.UsePreset = true;
				cOpt.UseAllPresets = true;
			}
			else
			{
				cOpt.PickedFilename = "";
				cOpt.UsePreset = false;
				cOpt.UseAllPresets = false;
				// Each combo item is turned into its chapter's ID and then into that chapter's
				// index in the project.
				cOpt.FirstFile = cProject.ChapterIndex(((ChapterComboDataSource)cmbFirstChapter.DataSource).Chapter(cmbFirstChapter, cmbFirstChapter.SelectedIndex).ID);
				cOpt.LastFile = cProject.ChapterIndex(((ChapterComboDataSource)cmbLastChapter.DataSource).Chapter(cmbLastChapter, cmbLastChapter.SelectedIndex).ID);
				// A reversed range collapses to a single chapter: first 5 and last 2 become 5 to
				// 5.
				if (cOpt.LastFile < cOpt.FirstFile)
				{
					cOpt.LastFile = cOpt.FirstFile;
				}
				cOpt.RunCalibre = chkShowMobiEpubSelect.Checked;
				if (cOpt.RunCalibre)
				{
					// Returning here leaves the dialog open with dialogResult unchanged, so the
					// user can choose an exporter and press OK again.
					if (cmbEbookExporters.StringValue.Length == 0)
					{
                        modGlobals.MsgBox("Please select or create an ebook exporter before trying to create mobi/epub files.");
                        cOpt.RunCalibre = false;
						return;
					}
					cOpt.EbookProfileName = cmbEbookExporters.StringValue;
				}
				else
				{
					cOpt.RunCalibre = false;
					cOpt.EbookProfileName = "";
				}
				FillSelectedIDs();
			}
			// Tags are split on single spaces, so two spaces in a row produce an empty entry: "a
			// b" gives "a", "" and "b".
			cOpt.colTags = modGlobals.cCol.ArrayToCollection(txtTags.StringValue.Split(" "));
			// VPID is set only when a character is picked; otherwise it keeps its earlier value.
			// The +1 maps the zero-based combo index onto the numbering that CharByIndex uses.
			if (cOpt.EnableVPFilter && cmbViewPoint.SelectedIndex >= 0)
				cOpt.VPID = cProject.Chars.CharByIndex((int)cmbViewPoint.SelectedIndex + 1).ID;
			dialogResult = DialogResult.OK;
			this.View.Window.Close();
		}

		[Action("optClicked:")]
		void optClicked(clsRadioButton sender)
		{
			// The radio button's Tag picks the layout: 1 shows the chapter group, 2 shows the
			// presets group, and 3 hides both groups and cmdAll. Any other tag changes nothing.
			var tag = (int) sender.Tag;
			Console.WriteLine("Switched to {0}", tag);

			switch (tag)
			{
				case 3:
					// nothing to configure
					GroupBoxChapters.Hidden = true;
					cmdAll.Hidden = true;
					GroupBoxPresets.Hidden = true;
					break;
				case 2:
					// exports
					cmdAll.Hidden = false;
					GroupBoxChapters.Hidden = true;
					GroupBoxPresets.Hidden = false;
					break;
				case 1:
					cmdAll.Hidden = false;
					GroupBoxChapters.Hidden = false;
					GroupBoxPresets.Hidden = true;
					break;
			}
		}
		#endregion

		void ReleaseDesignerOutlets()
		{
            // Each outlet is disposed and set to null, and the null checks make a second call
            // harmless.
            if (chkExportEpub != null) {
                chkExportEpub.Dispose ();
                chkExportEpub = null;
            }

            if (chkExportMobi != null) {
                chkExportMobi.Dispose ();
                chkExportMobi = null;
            }

            if (chkIncludeComments != null) {
                chkIncludeComments.Dispose ();
                chkIncludeComments = null;
            }

            if (chkIncludeSummaries != null) {
                chkIncludeSummaries.Dispose ();
                chkIncludeSummaries = null;
            }

            if (chkIncludeUnused != null) {
                chkIncludeUnused.Dispose ();
                chkIncludeUnused = null;
            }

            if (chkShowMobiEpubSelect != null) {
                chkShowMobiEpubSelect.Dispose ();
                chkShowMobiEpubSelect = null;
            }

            if (cmbEbookExporters != null) {
                cmbEbookExporters.Dispose ();
                cmbEbookExporters = null;
            }

            if (cmbFirstChapter != null) {
                cmbFirstChapter.Dispose ();
                cmbFirstChapter = null;
            }

            if (cmbLastChapter != null) {
                cmbLastChapter.Dispose ();
                cmbLastChapter = null;
            }

            if (cmbLatexHeaderFile != null) {
                cmbLatexHeaderFile.Dispose ();
                cmbLatexHeaderFile = null;
            }

            if (cmbPresets != null) {
                cmbPresets.Dispose ();
                cmbPresets = null;
            }

            if (cmbViewPoint != null) {
                cmbViewPoint.Dispose ();
                cmbViewPoint = null;
            }

            if (cmdAll != null) {
                cmdAll.Dispose ();
                cmdAll = null;
            }

            if (fraLatex != null) {
                fraLatex.Dispose ();
                fraLatex = null;
            }

            if (fraMobiEpub != null) {
                fraMobiEpub.Dispose ();
                fraMobiEpub = null;
            }

            if (GroupBoxChapters != null) {
                GroupBoxChapters.Dispose ();
                GroupBoxChapters = null;
            }

            if (GroupBoxPresets != null) {
                GroupBoxPresets.Dispose ();
                GroupBoxPresets = null;
            }

            if (lblLatexFile != null) {
                lblLatexFile.Dispose ();
                lblLatexFile = null;
            }

            if (lblTags != null) {
                lblTags.Dispose ();
                lblTags = null;
            }

            if (lblVP != null) {
                lblVP.Dispose ();
                lblVP = null;
            }

            if (optAllPresets != null) {
                optAllPresets.Dispose ();
                optAllPresets = null;
            }

            if (optChapter != null) {
                optChapter.Dispose ();
                optChapter = null;
            }

            if (optPresets != null) {
                optPresets.Dispose ();
                optPresets = null;
            }

            if (txtTags != null) {
                txtTags.Dispose ();
                txtTags = null;
            }
        }
    }
}
