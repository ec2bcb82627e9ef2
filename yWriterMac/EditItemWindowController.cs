using System;

using AppKit;
using Foundation;
using LibYW7;

namespace yWriterMac
{
    [Register("EditItemWindowController")]
    public class EditItemWindowController : NSWindowController
    {
        private clsProject cProject;
        private int ID;
        public EditItemWindowController(IntPtr handle) : base(handle)
        {
        }

        /// <summary>
        /// Fills the item form before showing the window. The content view controller must be an
        /// EditItemViewController, or cEditor is null.
        /// </summary>
        public void ShowWindow(NSObject sender, LibYW7.clsProject ProjectClass, int ItemID)
        {
            // Item window needs the project
            // to access the list of items
            // And the ID of the item to edit
            this.cProject = ProjectClass;
            this.ID = ItemID;

            var cEditor = Window.ContentViewController as EditItemViewController;

            cEditor.DataToForm(this.cProject, ID);
            base.ShowWindow(sender);
        }

        private void ReleaseDesignerOutlets()
        {
        }
    }
}
