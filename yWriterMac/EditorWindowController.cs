/*
 * Window controller for a scene editor. Init takes the project and a scene ID, finds the scene,
 * and hands both to the content view controller to fill its form. The current scene ID is read
 * back through that view. Init needs the window loaded, because the view is reached through
 * Window.ContentViewController.
 */
using System;
using LibYW7;

using AppKit;
using Foundation;

namespace yWriterMac
{
    [Register("EditorWindowController")]
    public class EditorWindowController : NSWindowController
    {
        clsProject cProject;

        private string mvarCurrentSearchString = "";
        /// <summary>
        /// A plain stored value that starts as an empty string.
        /// </summary>
        public string CurrentSearchString
        {
            get 
            { 
                return mvarCurrentSearchString; 
            }
            set 
            { 
                mvarCurrentSearchString = value; 
            }
        }

        public int GetScID
        {
            get
            {
                return EditorView.GetScID;
            }
        }

        #region Constructors

        // Called when created from unmanaged code
        public EditorWindowController(IntPtr handle) : base(handle)
        {
        }

        #endregion

        //strongly typed window accessor
        public EditorViewController EditorView
        {
            get
            {
                // Yields null when the window's content view controller is of another type, so
                // GetScID and Init depend on it being an EditorViewController.
                return this.Window.ContentViewController as EditorViewController;
            }
        }

        public void Init(clsProject ProjectClass, int ID)
        {
            clsScene Sc = default(clsScene);

            cProject = ProjectClass;

            Sc = cProject.Scenes.get_ByID(ID);

            EditorView.SceneToForm(cProject, Sc);
        }

        void ReleaseDesignerOutlets()
        {
        }
    }
}
