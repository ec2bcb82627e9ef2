using System;

using Foundation;
using AppKit;

namespace yWriterMac
{
	public partial class ProjectSettingsWindowController : NSWindowController
	{
		#region Constructors

		// Called when created from unmanaged code
		public ProjectSettingsWindowController(IntPtr handle) : base(handle)
		{
		}
		#endregion

	}
}
