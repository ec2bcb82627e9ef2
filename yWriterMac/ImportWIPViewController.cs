/*
 * Modal dialog that collects a file to import and a chapter heading text. OK copies both text
 * fields into the public SelectedFile and ChapterHeading fields and sets dialogResult. Cancel sets
 * only dialogResult, leaving those fields at their previous values, which start as empty and
 * "Chapter". Either button closes the window, and the view disappearing stops the application's
 * modal loop, so the caller reads the fields after its modal run returns.
 */
using System;

using AppKit;
using Foundation;

using LibLorbetoMac;

using LibYW7;

namespace yWriterMac
{
    [Register("ImportWIPViewController")]
    public class ImportWIPViewController : NSViewController
    {
        public DialogResult dialogResult;

        private ImportWIPWindowController Parent
        {
            get
            {
                // The cast yields null if the window is owned by a different controller type.
                return View.Window.WindowController as ImportWIPWindowController;
            }
        }

        public string SelectedFile = "";
        public string ChapterHeading = "Chapter";

        [Outlet]
        NSTextField txtChapterHeading { get; set; }

        [Outlet]
        NSTextField txtImportFile { get; set; }

        #region Constructors

        // Called when created from unmanaged code
        public ImportWIPViewController(IntPtr handle) : base(handle)
        {
            // Note: this .ctor should not contain any initialization logic.
        }

        #endregion

        public override void ViewDidLoad()
        {
            // Do any additional setup after loading the view.
        }

        public override void ViewWillDisappear()
        {
            // Stopping the modal session here covers every way the window closes, including both
            // buttons.
            NSApplication.SharedApplication.StopModal();
        }

        [Action("cmdCancel_Clicked:")]
        void cmdCancel_Clicked(NSButton sender)
        {
            dialogResult = DialogResult.Cancel;
            View.Window.Close();
        }

        [Action("cmdOk_Clicked:")]
        void cmdOk_Clicked(NSButton sender)
        {
            dialogResult = DialogResult.OK;
            SelectedFile = txtImportFile.StringValue;
            ChapterHeading = txtChapterHeading.StringValue;
            View.Window.Close();
        }

        [Action("cmdPickFile_Clicked:")]
        void cmdPickFile_Clicked(NSButton sender)
        {
            string strFileIn = "";

            // An empty result means no file was picked, and the text field keeps its previous
            // contents.
            strFileIn = cFileSel.GetExistingFilename(LibYW7.modGlobals.AllowedImportTypes);

            if (strFileIn.Length > 0)
            {
                txtImportFile.StringValue = strFileIn;
            }
        }

        void ReleaseDesignerOutlets()
        {
            if (txtChapterHeading != null)
            {
                txtChapterHeading.Dispose();
                txtChapterHeading = null;
            }

            if (txtImportFile != null)
            {
                txtImportFile.Dispose();
                txtImportFile = null;
            }
        }
    }
}
