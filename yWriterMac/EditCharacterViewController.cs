/*
 * Edits one character of a project. DataToForm copies the character's fields into the outlets,
 * FormToData copies them back, and cChar.Save commits them. OK copies, saves and closes; Cancel
 * closes without copying. A close by any other means copies the form into the character without
 * saving. Every close ends with FinishedEditing being called with the character's ID. The window
 * title follows the short name, which is stored as Title.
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
    [Register("EditCharacterViewController")]
    public class EditCharacterViewController : NSViewController
    {
        /// <summary>
        /// None until a button is pressed; this lets ViewWillDisappear tell a button close from any
        /// other close.
        /// </summary>
        private DialogResult dialogResult;
        private clsProject cProject;
        private clsCharacter cChar;
        public EditCharacterViewController(IntPtr handle) : base(handle)
        {
        }
        public void DataToForm(clsProject ProjectClass, int CharacterID)
        {
            //Fills the character form from the project class and character ID
            // Get the character
            this.cProject = ProjectClass;
            // Replaces cChar, so later copying, saving and FinishedEditing all use the character
            // loaded last.
            this.cChar = cProject.get_CharByID(CharacterID);
            // Fill it

            this.txtCharDesc.Value = cChar.DescText;
            this.txtFullname.StringValue = cChar.FullName;
            this.txtAlternateNames.StringValue = cChar.AKA;
            this.txtShortname.StringValue = cChar.Title;
            this.txtTags.StringValue = cChar.Tags;
            this.txtBio.Value = cChar.Bio;
            this.txtNotes.Value = cChar.Notes;
            this.txtGoals.Value = cChar.Goals;
            // Major maps to combo row 0 and minor to row 1; FormToData reads them back the same
            // way.
            if (cChar.Major)
            {
                this.cmbCharType.SelectItem(0);
            }
            else
            {
                this.cmbCharType.SelectItem(1);
            }

            UpdateTitle();
        }


        private void FormToData()
        {


            // Fill data with values from form
            cChar.DescText = txtCharDesc.Value;
            cChar.FullName = txtFullname.StringValue;
            cChar.AKA = txtAlternateNames.StringValue;
            cChar.Title = txtShortname.StringValue;
            cChar.Tags = txtTags.StringValue;
            cChar.Bio = txtBio.Value;
            cChar.Notes = txtNotes.Value;
            cChar.Goals = txtGoals.Value;


            // Any selection other than row 0, including no selection (-1), stores the character as
            // minor.
            if (cmbCharType.SelectedIndex == 0)
            {
                cChar.Major = true;
            }
            else
            {
                cChar.Major = false;
            }
            UpdateTitle();
        }


        public override void ViewWillDisappear()
        {

            // A close without OK or Cancel still copies the form into cChar, but Save is not
            // called here.
            if (dialogResult == DialogResult.None)
            {
                FormToData();
                dialogResult = DialogResult.OK;

            }
            // Runs on every close, Cancel included.
            this.cProject.FinishedEditing(LibYW7.eRecord.eCharacter, cChar.ID);


        }

        private void UpdateTitle()
        {
            View.Window.Title = "Character - " + cChar.Title;
        }

        [Action("cmdCancel_Clicked:")]
        private void cmdCancel_Clicked(NSButton sender)
        {
            // Cancel makes ViewWillDisappear skip FormToData, so the form's edits are not copied
            // into the character.
            dialogResult = DialogResult.Cancel;
            View.Window.Close();
        }
        [Action("cmdOk_Clicked:")]
        private void cmdOk_Clicked(NSButton sender)
        {
            // Set before Close so ViewWillDisappear does not copy the form again.
            dialogResult = DialogResult.OK;
            FormToData();
            cChar.Save();

            View.Window.Close();
        }

        #region Outlets
        [Outlet]
        private NSComboBox cmbCharType { get; set; }

        [Outlet]
        private NSImageView picImage { get; set; }

        [Outlet]
        private NSTextField txtAlternateNames { get; set; }

        [Outlet]
        private NSTextView txtBio { get; set; }

        [Outlet]
        private NSTextView txtCharDesc { get; set; }

        [Outlet]
        private NSTextField txtFullname { get; set; }

        [Outlet]
        private NSTextView txtGoals { get; set; }

        [Outlet]
        private NSTextView txtNotes { get; set; }

        [Outlet]
        private NSTextField txtShortname { get; set; }

        [Outlet]
        private NSTextField txtTags { get; set; }

        private void ReleaseDesignerOutlets()
        {
            if (cmbCharType != null)
            {
                cmbCharType.Dispose();
                cmbCharType = null;
            }
            if (picImage != null)
            {
                picImage.Dispose();
                picImage = null;
            }
            if (txtAlternateNames != null)
            {
                txtAlternateNames.Dispose();
                txtAlternateNames = null;
            }
            if (txtCharDesc != null)
            {
                txtCharDesc.Dispose();
                txtCharDesc = null;
            }
            if (txtFullname != null)
            {
                txtFullname.Dispose();
                txtFullname = null;
            }
            if (txtShortname != null)
            {
                txtShortname.Dispose();
                txtShortname = null;
            }
            if (txtTags != null)
            {
                txtTags.Dispose();
                txtTags = null;
            }
            if (txtBio != null)
            {
                txtBio.Dispose();
                txtBio = null;
            }
            if (txtNotes != null)
            {
                txtNotes.Dispose();
                txtNotes = null;
            }
            if (txtGoals != null)
            {
                txtGoals.Dispose();
                txtGoals = null;
            }
        }
        #endregion
    }
}
