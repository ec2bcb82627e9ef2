/*
 * Window controller for the registration storyboard scene; all of its behaviour is in the content
 * view controller.
 */
using System;

using AppKit;
using Foundation;

namespace LibLorbetoMac
{
	[Register("frmRegWindowController")]
	public class frmRegWindowController : NSWindowController
	{
		public frmRegWindowController(IntPtr handle) : base(handle)
		{
		}

		public override void WindowDidLoad()
		{
		}

		void ReleaseDesignerOutlets()
		{
		}
	}
}
