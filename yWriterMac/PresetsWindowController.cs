/*
 * Window controller for the presets window; it only passes its native handle to the base class.
 */
using System;

using Foundation;
using AppKit;

namespace yWriterMac
{
    public partial class PresetsWindowController : NSWindowController
    {
        public PresetsWindowController(IntPtr handle) : base(handle)
        {
        }
        
}
}
