using System;

using Foundation;
using AppKit;

namespace yWriterMac
{
	public partial class LatexProfileWindowController : AppKit.NSWindowController
	{
		#region Constructors

		// Called when created from unmanaged code
		public LatexProfileWindowController (IntPtr handle) : base (handle)
		{
		}
		#endregion
	}
}
