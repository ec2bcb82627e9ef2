/*
 * Backs a dialog with a prompt and a text entry field. Init fills the prompt, the window title and
 * the default text. Either button stores the outcome in dialogResult, and OK also stores the typed
 * text in strEntry, before closing the window. The window's disappearance ends the modal session.
 */
using System;
using Foundation;
using AppKit;
using LibLorbeto.Globals;

namespace LibLorbetoMac
{
    public partial class InputBoxWindowController : NSWindowController
    {
        public InputBoxWindowController(IntPtr handle) : base(handle)
        {
        }

    }

    public partial class InputBoxViewController : NSViewController
    {
        /// <summary>
        /// Stays None until a button is pressed, so closing the window any other way leaves None.
        /// </summary>
        public DialogResult dialogResult;
        public string strEntry = "";

        public InputBoxViewController(IntPtr handle) : base(handle)
        {
        }

        /// <summary>
        /// View.Window must already exist, so call this only after the view has been placed in its
        /// window.
        /// </summary>
        public void Init(string Prompt, string Title, string DefaultResponse)
        {
            lblPrompt.StringValue = Prompt;
            View.Window.Title = Title;

            txtEntry.StringValue = DefaultResponse;

        }

        public override void ViewDidDisappear()
        {
            base.ViewDidDisappear();
            NSApplication.SharedApplication.StopModal();
        }

        partial void cmdCancel_Clicked(NSButton sender)
        {
            dialogResult = DialogResult.Cancel;
            View.Window.Close();
        }

        partial void cmdOk_Clicked(NSButton sender)
        {
            dialogResult = DialogResult.OK;
            strEntry = txtEntry.StringValue;
            View.Window.Close();
        }

    }

}
