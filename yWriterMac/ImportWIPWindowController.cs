/*
 * Window controller for the import dialog; it adds no behaviour of its own, since the dialog's
 * logic lives in ImportWIPViewController.
 */
using System;
using LibLorbetoMac;

using Foundation;
using AppKit;
using LibYW7;

namespace yWriterMac
{
    [Register("ImportWIPWindowController")]
    public class ImportWIPWindowController : NSWindowController
    {
        #region Constructors

        // Called when created from unmanaged code
        public ImportWIPWindowController(IntPtr handle) : base(handle)
        {
        }

        #endregion

        void ReleaseDesignerOutlets()
        {
        }
    }
}
