using System;

using AppKit;
using Foundation;
using LibYW7;

namespace yWriterMac
{
    [Register("EditChapterWindowController")]
    public class EditChapterWindowController : NSWindowController
    {
        private clsProject cProject;
        public int ID;
        public EditChapterWindowController(IntPtr handle) : base(handle)
        {
        }
        /// <summary>
        /// Only fills the form and does not show the window, so the caller must show it. The window
        /// must be loaded for ContentViewController to be set.
        /// </summary>
        public void Init(LibYW7.clsProject ProjectClass, int ChapterID)
        {
            // Chapter window needs the project
            // to access the list of chapters
            // And the ID of the chapter to edit
            this.cProject = ProjectClass;
            this.ID = ChapterID;
            EditChapterViewController cEditor = Window.ContentViewController as EditChapterViewController;
            cEditor.DataToForm(cProject, ID);
        }

        private void ReleaseDesignerOutlets()
        {
        }
    }
}
