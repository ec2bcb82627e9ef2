using System;

using AppKit;
using Foundation;
using LibYW7;

namespace yWriterMac
{
    [Register("EditCharacterWindowController")]
    public class EditCharacterWindowController : NSWindowController
    {
        private clsProject cProject;
        private int ID;
        public EditCharacterWindowController(IntPtr handle) : base(handle)
        {
        }

        /// <summary>
        /// The view controller is filled before the window is shown, so it opens already populated.
        /// </summary>
        public void ShowWindow(NSObject sender, LibYW7.clsProject ProjectClass, int CharacterID)
        {
            // Character window needs the project window
            // to access the list of characters
            // And the character ID particular to the character to edit
            this.cProject = ProjectClass;
            this.ID = CharacterID;

            var cEditor = Window.ContentViewController as EditCharacterViewController;
            cEditor.DataToForm(this.cProject, ID);
            base.ShowWindow(sender);
        }

        private void ReleaseDesignerOutlets()
        {
        }
    }
}
