/*
 * Edits one named set of e-book export settings for a project, kept in a settings file in the
 * project's EBKFolder. Init needs the view already loaded because it fills the outlets. It either
 * loads an existing file into the form or starts blank with the project's title, author and
 * description filled in. DataToForm and FormToData copy values between the form and cExporter, but
 * the ebook-convert path lives in the shared cSettings, so every exporter sees the same one. Save
 * writes the file; OK also saves and then closes the window, which ends the modal session.
 */
using System;
using System.Timers;
using AppKit;
using CoreFoundation;
using Foundation;
using LibLorbeto;
using LibYW7;
using LibLorbetoMac;

using static LibLorbetoMac.modGlobals;

namespace yWriterMac
{
	public partial class MobiEpubViewController : NSViewController
	{
		#region // Properties
        /// <summary>
        /// The `as` cast yields null if the window's controller is not a MobiEpubWindowController.
        /// </summary>
        MobiEpubWindowController Parent
        {
            get { return View.Window.WindowController as MobiEpubWindowController; }
        }

        public string SelectedFile = "";
        public string ChapterHeading = "Chapter";
        /// <summary>
        /// Set to OK only by cmdOk_Clicked; any other way of closing leaves the default value.
        /// </summary>
        public DialogResult dialogResult;

        // local variables
        clsSettings cExporter;
        /// <summary>
        /// Both fields are set by Init: cProject directly, and cExporter through LoadExporter or
        /// NewExporter. The save, load and form-copy methods all need them, so Init must run before
        /// any button is used.
        /// </summary>
        clsProject cProject;
        #endregion

        #region ****************************** Constructors ****************************

        public MobiEpubViewController(IntPtr handle) : base(handle)
        {
		
		}
		#endregion

		#region ****************************** Initialization ******************************
		public override void ViewDidLoad()
		{
			// The handlers are attached here, after the outlets exist, so each button and the
			// Calibre label is wired once per loaded view.
			base.ViewDidLoad();
            cmdSave.Activated += cmdSave_Clicked;
            cmdOk.Activated += cmdOk_Clicked;
            lblCalibre.Activated += lblCalibre_Click;
            cmdTitleToSort.Activated += cmdTitleSort_Click;
            cmdPickCover.Activated += cmdPickCover_Click;
            cmdAuthorToSort.Activated += cmdAuthorSort_Click;
            cmdPickCalibre.Activated += cmdCalibrePath_Click;
		}

		/// <summary>
		/// ExporterName must not be null because its Length is read; an empty name starts a new
		/// exporter.
		/// </summary>
		public void Init(clsProject ProjectClass, string ExporterName)
		{
			cProject = ProjectClass;

			// name passed in
			if (ExporterName.Length > 0)
            {
                // LoadExporter builds the file path from cProject, which is why cProject is
                // assigned first.
                LoadExporter(ExporterName);
			}
			else
			{
				// new setup with some stuff pre-selected
				NewExporter();
            }
		}
        #endregion

        #region ****************************** Top Control Buttons *******************************

        /// <summary>
        /// The name is cleaned only to build the file name; FormToData still stores the raw text of
        /// txtExportName as ExportName.
        /// </summary>
        private void cmdSave_Clicked(Object sender, EventArgs e)
        {
            string s = txtExportName.StringValue;
            cFile.CleanString(ref s);
            if (s.Length > 0)
            {
                // If cleaning leaves nothing, for example a name made only of characters that
                // CleanString strips, the user is asked for a name and nothing is written.
                SaveExporter(s);
            }
            else
            {
                MsgBox("Please specify a name for this exporter.");
            }
            return;
        }
        #endregion

        #region *********************************** Support ************************************
        /// <summary>
        /// Each sGet supplies the fallback shown when the key is missing, so a blank cExporter
        /// fills the form with placeholders. An exception stops the copy and leaves the remaining
        /// fields as they were, and it is only logged.
        /// </summary>
        private void DataToForm()
        {
            try
            {
                txtExportName.StringValue = cExporter.sGet("ExportName", "");

                // first we pull from the DB
                txtTitle.StringValue = cExporter.sGet("Title", "The Book Title");
                txtTitleSort.StringValue = cExporter.sGet("TitleSort", "Book Title,The");
                txtAuthor.StringValue = cExporter.sGet("Author", "First Last");
                txtAuthorSort.StringValue = cExporter.sGet("AuthorSort", "Last,First");
                // This must come after txtAuthor is filled: with no stored Publisher, the author
                // just shown becomes the publisher.
                txtPublisher.StringValue = cExporter.sGet("Publisher", txtAuthor.StringValue);
                txtMobiISBN.StringValue = cExporter.sGet("MobiISBN", "");
                txtEpubISBN.StringValue = cExporter.sGet("EpubISBN", "");
                txtBlurb.StringValue = cExporter.sGet("Blurb", "");
                txtEpubParam.StringValue = cExporter.sGet("EpubParam", clsEpub.strDefaultEpubParam);
                txtMobiParam.StringValue = cExporter.sGet("MobiParam", clsEpub.strDefaultMobiParam);

                txtCoverFile.StringValue = cExporter.sGet("CoverFile", "");
                txtLanguage.StringValue = cExporter.sGet("Language", "English");
                txtSeriesName.StringValue = cExporter.sGet("SeriesName", "");
                txtSeriesNumber.StringValue = cExporter.sGet("SeriesNumber", "");
                txtTags.StringValue = cExporter.sGet("Tags", "");
                txtMobiPrefix.StringValue = cExporter.sGet("MobiVarPrefix", "MOBI_");
                txtEpubPrefix.StringValue = cExporter.sGet("EpubVarPrefix", "EPUB_");

                // With no stored date, the publication date defaults to today with the time cut
                // off.
                DatePickerPubDate.DateTime = cExporter.sGet("PubDate", DateTime.Now.Date);



                // Read from the shared cSettings rather than cExporter, so switching exporters
                // does not change this path.
                txtCalibrePath.StringValue = cSettings.sGet("CalibrePath", "/Applications/calibre.app/Contents/MacOS/ebook-convert");
            }
            catch (Exception e)
            {
                cLog.AddAction(e, System.Reflection.MethodBase.GetCurrentMethod());
            }
        }

        private void SaveExporter(string ExportName)
        {
            // Uses the same path helper as LoadExporter, so a saved name reloads from the same
            // file.
            string strRequiredFileName = clsEpub.CreateFilenameFromExportName(cProject.EBKFolder, ExportName);

            // The form must be copied into cExporter first, or the file would hold the values from
            // the last load.
            FormToData();
            cExporter.SaveSettings(strRequiredFileName);
        }

        private void NewExporter()
        {
            // DeleteAllSettings empties the new object so every sGet in DataToForm falls back to
            // its default.
            cExporter = new clsSettings();

            // blank database entry
            cExporter.DeleteAllSettings();

            // load from db to form
            DataToForm();

            // override/additional setup for new item
            txtBlurb.StringValue = cProject.DescText;
            txtAuthor.StringValue = cProject.AuthorName;
            txtTitle.StringValue = cProject.Title;
            // NameToSort returns its argument unchanged, so the sort field starts as a copy of the
            // project author.
            txtAuthorSort.StringValue = NameToSort(txtAuthor.StringValue);
        }

        #endregion

        #region ********************************* UI Wiring ********************************
        private void lblCalibre_Click(Object sender, EventArgs e)
        {
            cWWW.WebSiteVisit("https://calibre-ebook.com/");
        }

        private void cmdTitleSort_Click(Object sender, EventArgs e)
        {
            txtTitleSort.StringValue = txtTitle.StringValue;
        }

        private void cmdAuthorSort_Click(Object sender, EventArgs e)
        {
            // Both branches give the trimmed author: NameToSort returns it as is. For example, "
            // First Last " becomes "First Last".
            string s = txtAuthor.StringValue.Trim();
            if (s.Contains(" "))
            {
                txtAuthorSort.StringValue = NameToSort(s);
            }
            else
            {
                txtAuthorSort.StringValue = s;
            }
            return;
        }

        private string NameToSort(string strAuthor)
        {
            return strAuthor;
        }

        private void cmdPickCover_Click(Object sender, EventArgs e)
        {
            // The dialog opens in the folder of the last chosen cover, or on the Desktop the first
            // time.
            string strDir = cSettings.sGet("CoverPathPrevious", Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory));
            string strPath = cFileSel.GetExistingFilename(strDir, "CoverFile.jpg", "Select a cover file (jpg/png)",  new string[] { "jpg", "png" });
            // An empty result, as after cancelling, leaves the field and the remembered folder
            // unchanged.
            if (strPath.Length > 0)
            {
                txtCoverFile.StringValue = strPath;
                cSettings.sSet("CoverPathPrevious", cFile.PathOnly(strPath));
            }
        }

        private void cmdCalibrePath_Click(Object sender, EventArgs e)
        {
            string strDir = cSettings.sGet("CalibrePathPrevious", Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory));
            // The filter of "*" allows any file to be picked, because the converter has no
            // extension.
            string strPath = cFileSel.GetExistingFilename(strDir, "ebook-convert", "Locate ebook-convert", new string[] { "*" });
            if (strPath.Length > 0)
            {
                txtCalibrePath.StringValue = strPath;
                cSettings.sSet("CalibrePathPrevious", cFile.PathOnly(strPath));
            }
        }

        private void FormToData()
        {
            cExporter.sSet("ExportName", txtExportName.StringValue);
            cExporter.sSet("Title", txtTitle.StringValue);
            cExporter.sSet("TitleSort", txtTitleSort.StringValue);
            cExporter.sSet("Author", txtAuthor.StringValue);
            cExporter.sSet("AuthorSort", txtAuthorSort.StringValue);
            cExporter.sSet("Publisher", txtPublisher.StringValue);
            cExporter.sSet("MobiISBN", txtMobiISBN.StringValue);
            cExporter.sSet("EpubISBN", txtEpubISBN.StringValue);
            cExporter.sSet("Blurb", txtBlurb.StringValue);
            cExporter.sSet("EpubParam", txtEpubParam.StringValue);
            cExporter.sSet("MobiParam", txtMobiParam.StringValue);
            cExporter.sSet("PubDate", DatePickerPubDate.DateTime);
            cExporter.sSet("CoverFile", txtCoverFile.StringValue);

            cExporter.sSet("Language", txtLanguage.StringValue);
            cExporter.sSet("SeriesName", txtSeriesName.StringValue);
            cExporter.sSet("SeriesNumber", txtSeriesNumber.StringValue);
            cExporter.sSet("Tags", txtTags.StringValue);
            cExporter.sSet("MobiVarPrefix", txtMobiPrefix.StringValue);
            cExporter.sSet("EpubVarPrefix", txtEpubPrefix.StringValue);

            // Written straight to the shared settings, so this path changes for all exporters even
            // if the exporter file is never saved.
            cSettings.sSet("CalibrePath", txtCalibrePath.StringValue);
            // Records the typed name on the project so the next Init can reopen this exporter.
            cProject.ExporterName = txtExportName.StringValue;
        }

        private void LoadExporter(string ExportName)
        {
            // make new settings file
            cExporter = new clsSettings();

            // load data
            string strRequiredFileName = clsEpub.CreateFilenameFromExportName(cProject.EBKFolder, ExportName);
            // The old cExporter is replaced rather than reused, so no values carry over from a
            // previous exporter.
            cExporter.LoadSettings(strRequiredFileName);

            DataToForm();

        }

        #endregion

        #region ****************************** Bottom Control Buttons *******************************
        private void cmdOk_Clicked(Object sender, EventArgs e)
        {
            // IMPORTANT: we do the same behavior as the SAVE button because the order is:
            // save settings, close, GENERATE from the form (not the database) so we need to exporter name
            // to be refreshed in the database for the next stage
            string s = txtExportName.StringValue;
            // Unlike Save, an empty cleaned name is skipped silently; the window still closes with
            // OK.
            cFile.CleanString(ref s);
            if (s.Length > 0)
            {
                SaveExporter(s);
            }

            dialogResult = DialogResult.OK;
            View.Window.Close();
        }

        #endregion

        /// <summary>
        /// Ensure we clear the Modal so parent window works
        /// </summary>
        public override void ViewDidDisappear()
        {
            // Stopping the modal run here returns control to whatever code began it.
            NSApplication.SharedApplication.StopModal();
        }
    }
}
