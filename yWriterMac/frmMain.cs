using System;

using Foundation;
using AppKit;

namespace yWriterMac
{
	public partial class frmMain : AppKit.NSWindowController
	{
		#region Constructors

		// Called when created from unmanaged code
		public frmMain (IntPtr handle) : base (handle)
		{
		}
		#endregion
	}
}
