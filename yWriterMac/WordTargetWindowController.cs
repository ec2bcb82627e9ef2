/*
 * Window controller registered under its class name; the project window loads it and runs its
 * window modally.
 */
using System;

using Foundation;
using AppKit;

namespace yWriterMac
{
	[Register ("WordTargetWindowController")]
	public class WordTargetWindowController : AppKit.NSWindowController
	{
		#region Constructors

		// Called when created from unmanaged code
		public WordTargetWindowController (IntPtr handle) : base (handle)
		{
		}
		#endregion
	}
}
