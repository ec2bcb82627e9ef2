/*
 * Window controller hosting the e-book export view, reached through the view's Parent property.
 */
using System;

using Foundation;
using AppKit;

namespace yWriterMac
{
    public partial class MobiEpubWindowController : NSWindowController
    {
        /// <summary>
        /// Used when the window is created from its storyboard or nib.
        /// </summary>
        public MobiEpubWindowController(IntPtr handle) : base(handle)
        {
        }
    }
}
