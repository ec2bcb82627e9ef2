/*
 * Edits one chapter of a project in a window. DataToForm loads the chapter's fields into the
 * outlets, FormToData copies them back, and Save on the chapter commits them. OK saves and closes,
 * and Cancel closes without copying. Prev and Next save the current chapter, then reload the form
 * with the neighbouring chapter by position, so one window can walk through the chapters. The
 * window title is refreshed from the chapter title after each load and each copy.
 */
using System;

using AppKit;
using Foundation;
using LibLorbetoMac;
using modGlobals = LibLorbetoMac.modGlobals;
using LibYW7;
using LibLorbeto;
using LibLorbeto.XMLClasses;
using CoreGraphics;

namespace yWriterMac
{
    [Register("EditChapterViewController")]
    public class EditChapterViewController : NSViewController
    {
        /// <summary>
        /// Stays None until a button sets it; ViewWillDisappear uses None to detect a close without
        /// a button.
        /// </summary>
        private DialogResult dialogResult;
        private clsProject cProject;
        private clsChapter cCh;

        public EditChapterViewController(IntPtr handle) : base(handle)
        {
        }
        public void DataToForm(clsProject ProjectClass, int ChapterID)
        {
            //Fills the own form from the project class and ID
            // Get the chapter
            this.cProject = ProjectClass;
            // Prev and Next call DataToForm again on the same controller, so cCh is replaced and
            // every outlet is rewritten.
            this.cCh = cProject.get_ChapterByID(ChapterID);
            // Fill it
            this.txtDesc.Value = cCh.DescText;
            this.txtTitle.StringValue = cCh.Title;
            // Summary built from the chapter's scenes; FormToData never writes it back.
            this.lblSceneSummaries.StringValue = LibYW7.modChapterScenes.MakeSceneSummary(cProject, cCh);

            modGlobals.SetState(chkSuppressChapterBreak, cCh.SuppressChapterBreak);
            modGlobals.SetState(chkSuppressChapterTitle, cCh.SuppressChapterTitle);
            modGlobals.SetState(chkBeginsNewSection, cCh.SectionStart);
            // The "do not export" box is on for an unused or non-normal chapter.
            modGlobals.SetState(this.chkDoNotExport, !cCh.RegularChapter());

            UpdateTitle();
        }


        private void FormToData()
        {
            // Fill data with values from form
            cCh.DescText = txtDesc.Value;
            cCh.Title = txtTitle.StringValue;
            cCh.SuppressChapterBreak = modGlobals.IsChecked(chkSuppressChapterBreak);
            cCh.SuppressChapterTitle = modGlobals.IsChecked(chkSuppressChapterTitle);
            cCh.SectionStart = modGlobals.IsChecked(chkBeginsNewSection);
            // Only a change of the box sets or clears Unused.
            if (modGlobals.IsChecked(chkDoNotExport) == cCh.RegularChapter())
            {
                // The box is shown as !RegularChapter, so IsChecked equal to RegularChapter means
                // the user flipped it, and only then is Unused written. Example: a regular chapter
                // loads unchecked; the user checks it, true == true, so Unused becomes true. A
                // chapter that is irregular for another reason loads checked, and if left so,
                // Unused is untouched.
                cCh.Unused = modGlobals.IsChecked(chkDoNotExport);
            }

            // Keeps the window title in step with an edited title.
            UpdateTitle();
        }


        /// <summary>
        /// As in the character editor, closing without a button copies the form but does not save.
        /// FinishedEditing is reported with the ID the window was opened for, its key in the
        /// project window, even after Prev or Next moved it to another chapter.
        /// </summary>
        public override void ViewWillDisappear()
        {
            if (dialogResult == DialogResult.None)
            {
                FormToData();
                dialogResult = DialogResult.OK;

            }
            // The cast relies on the window being run by an EditChapterWindowController, whose ID
            // is set in its Init.
            this.cProject.FinishedEditing(LibYW7.eRecord.eChapter, (View.Window.WindowController as EditChapterWindowController).ID);

        }

        private void UpdateTitle()
        {
            View.Window.Title = "Chapter - " + cCh.Title;
        }

        [Action("cmdCancel_Clicked:")]
        private void cmdCancel_Clicked(NSButton sender)
        {
            // Cancel is set before Close so ViewWillDisappear skips FormToData, and edits made
            // since the last Prev, Next or OK are dropped.
            dialogResult = DialogResult.Cancel;
            View.Window.Close();
        }
        [Action("cmdNext_Clicked:")]
        private void cmdNext_Clicked(NSButton sender)
        {
            // The current chapter is copied and saved before the form is reloaded; otherwise its
            // edits would be lost when DataToForm replaces cCh.
            FormToData();
            cCh.Save();

            // Determine next
            var i = cProject.ChapterIndex(cCh.ID);

            // ChapterIndex runs from 1 to ChapterCount, so on the last chapter nothing moves and
            // the form keeps showing it. Example: with 5 chapters and the form on index 3, the
            // chapter at index 4 is loaded.
            if (i < cProject.ChapterCount)
            {
                // Increment up
                i += 1;
                // Get ID of index chapter
                var cID = cProject.Chapters.ChapterID(i);
                // Refill form
                this.DataToForm(this.cProject, cID);
            }

        }
        [Action("cmdOk_Clicked:")]
        private void cmdOk_Clicked(NSButton sender)
        {
            // OK is set first so that ViewWillDisappear, triggered by Close, does not copy the
            // form a second time.
            dialogResult = DialogResult.OK;
            FormToData();
            cCh.Save();
            View.Window.Close();
        }
        [Action("cmdPrev_Clicked:")]
        private void cmdPrev_Clicked(NSButton sender)
        {
            // Save
            FormToData();
            cCh.Save();

            // Determine previous
            var i = cProject.ChapterIndex(cCh.ID);

            // Move back
            if (i > 1)
            {
                // Reached only when i > 1, so Prev on the first chapter just saves.
                i -= 1;
                // Get ID of index chapter
                var cID = cProject.Chapters.ChapterID(i);
                // Refill form
                DataToForm(cProject, cID);
            }
        }

        #region Outlets
        [Outlet]
        private NSButton chkBeginsNewSection { get; set; }

        [Outlet]
        private NSButton chkDoNotExport { get; set; }

        [Outlet]
        private NSButton chkSuppressChapterBreak { get; set; }

        [Outlet]
        private NSButton chkSuppressChapterTitle { get; set; }

        [Outlet]
        private NSTextField lblSceneSummaries { get; set; }

        [Outlet]
        private NSTextView txtDesc { get; set; }

        [Outlet]
        private NSTextField txtTitle { get; set; }

        /// <summary>
        /// Disposes each outlet that is set and clears the reference.
        /// </summary>
        private void ReleaseDesignerOutlets()
        {
            if (chkBeginsNewSection != null)
            {
                chkBeginsNewSection.Dispose();
                chkBeginsNewSection = null;
            }
            if (chkSuppressChapterBreak != null)
            {
                chkSuppressChapterBreak.Dispose();
                chkSuppressChapterBreak = null;
            }
            if (chkSuppressChapterTitle != null)
            {
                chkSuppressChapterTitle.Dispose();
                chkSuppressChapterTitle = null;
            }
            if (lblSceneSummaries != null)
            {
                lblSceneSummaries.Dispose();
                lblSceneSummaries = null;
            }
            if (txtDesc != null)
            {
                txtDesc.Dispose();
                txtDesc = null;
            }
            if (txtTitle != null)
            {
                txtTitle.Dispose();
                txtTitle = null;
            }
            if (chkDoNotExport != null)
            {
                chkDoNotExport.Dispose();
                chkDoNotExport = null;
            }
        }
        #endregion
    }
}
