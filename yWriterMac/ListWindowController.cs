/*
 * Window controller for the list window, built from unmanaged code through its handle; it adds no
 * behaviour of its own.
 */
using System;
using System.Linq;
using Foundation;
using AppKit;
using LibYW7;

namespace yWriterMac
{
    public partial class ListWindowController : NSWindowController
    {
        clsProject cProject;

        #region Constructors

        // Called when created from unmanaged code
        public ListWindowController(IntPtr handle) : base(handle)
        {
        }
        #endregion
    }
}
