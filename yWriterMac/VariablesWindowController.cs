/*
 * Thin controller for the variables window; it only wraps the native window and declares no
 * outlets.
 */
using System;
using Foundation;
using AppKit;
using LibYW7;
using LibLorbetoMac;

namespace yWriterMac
{
	[Register("VariablesWindowController")]
	public class VariablesWindowController : NSWindowController
	{
		public VariablesWindowController (IntPtr handle) : base (handle)
		{
		}

        void ReleaseDesignerOutlets()
        {
        }
    }
}
