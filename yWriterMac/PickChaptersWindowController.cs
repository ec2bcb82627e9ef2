using System;
using System.Linq;
using Foundation;
using AppKit;

namespace yWriterMac
{
	public partial class PickChaptersWindowController : NSWindowController
	{
		#region Constructors

		// Called when created from unmanaged code
		public PickChaptersWindowController(IntPtr handle) : base(handle)
		{
		}
		#endregion
	}
	}
