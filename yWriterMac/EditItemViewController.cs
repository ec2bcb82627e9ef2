/*
 * Edits one item of a project in the same way as the character editor. DataToForm loads the item's
 * description, alternate names, title and tags into the outlets, FormToData writes them back, and
 * Save commits them. OK copies, saves and closes, and Cancel closes without copying. Any other
 * close copies without saving. FinishedEditing is called with the item's ID whenever the view
 * disappears.
 */
using System;

using AppKit;
using Foundation;
using LibLorbetoMac;
using LibYW7;
using LibLorbeto;
using LibLorbeto.XMLClasses;
using CoreGraphics;

namespace yWriterMac
{
    [Register("EditItemViewController")]
    public class EditItemViewController : NSViewController
    {

        /// <summary>
        /// None until OK or Cancel; ViewWillDisappear uses it to decide whether to copy the form.
        /// </summary>
        private LibLorbetoMac.DialogResult dialogResult;
        private clsProject cProject;
        private clsItem cItem;
        public EditItemViewController(IntPtr handle) : base(handle)
        {
        }
        public void DataToForm(LibYW7.clsProject ProjectClass, int ItemID)
        {
            //Fills the Item form from the project class and Item ID
            // Get the item
            this.cProject = ProjectClass;
            // cItem is replaced on each call, and all later copying and saving go to this item.
            this.cItem = cProject.get_ItemByID(ItemID);
            // Fill it

            this.txtDesc.Value = cItem.DescText;
            this.txtAKA.StringValue = cItem.AKA;
            this.txtTitle.StringValue = cItem.Title;
            this.txtTags.StringValue = cItem.Tags;

            UpdateTitle();
        }


        private void FormToData()
        {


            // Fill data with values from form
            cItem.DescText = txtDesc.Value;
            cItem.AKA = txtAKA.StringValue;
            cItem.Title = txtTitle.StringValue;
            cItem.Tags = txtTags.StringValue;

            UpdateTitle();
        }


        public override void ViewWillDisappear()
        {

            // Only a close without a button copies here, because OK has already copied and Cancel
            // must not.
            if (dialogResult == DialogResult.None)
            {
                FormToData();
                dialogResult = DialogResult.OK;

            }
            this.cProject.FinishedEditing(LibYW7.eRecord.eItem, cItem.ID);


        }

        private void UpdateTitle()
        {
            // Runs after both DataToForm and FormToData, so the title shows the loaded or
            // just-copied name.
            View.Window.Title = "Item - " + cItem.Title;
        }

        [Action("cmdCancel_Clicked:")]
        private void cmdCancel_Clicked(NSButton sender)
        {
            dialogResult = DialogResult.Cancel;
            View.Window.Close();
        }
        [Action("cmdOk_Clicked:")]
        private void cmdOk_Clicked(NSButton sender)
        {
            // Setting OK before Close stops ViewWillDisappear from copying the form again.
            dialogResult = DialogResult.OK;
            FormToData();
            cItem.Save();

            View.Window.Close();
        }

        #region Outlets
        [Outlet]
        private NSImageView picImage { get; set; }

        [Outlet]
        private NSTextField txtAKA { get; set; }

        [Outlet]
        private NSTextView txtDesc { get; set; }

        [Outlet]
        private NSTextField txtTags { get; set; }

        [Outlet]
        private NSTextField txtTitle { get; set; }

        private void ReleaseDesignerOutlets()
        {
            if (picImage != null)
            {
                picImage.Dispose();
                picImage = null;
            }
            if (txtAKA != null)
            {
                txtAKA.Dispose();
                txtAKA = null;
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
            if (txtTags != null)
            {
                txtTags.Dispose();
                txtTags = null;
            }
        }
        #endregion
    }
}
