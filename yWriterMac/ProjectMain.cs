using System;

using Foundation;
using AppKit;

namespace yWriterMac
{
	public partial class ProjectMain : AppKit.NSWindowController
	{
		#region Constructors

		// Called when created from unmanaged code
		public ProjectMain (IntPtr handle) : base (handle)
		{
		}
		#endregion
	}
}
