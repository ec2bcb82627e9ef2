/*
 * Table view registered with the Objective-C runtime under its class name and declared a dragging
 * destination.
 */
using System;

using AppKit;
using Foundation;
using ObjCRuntime;

namespace yWriterMac
{
	[Register ("clsListChapters")]
	public class clsListChapters : NSTableView, INSDraggingDestination
	{
		#region Constructors

		// Called when created from unmanaged code
		public clsListChapters (IntPtr handle) : base (handle)
		{
		}
		#endregion
	}
}
