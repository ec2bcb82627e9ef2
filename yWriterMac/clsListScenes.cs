/*
 * Table view declared a dragging destination, registered with the Objective-C runtime under its
 * class name.
 */
using System;

using AppKit;
using Foundation;
using ObjCRuntime;

namespace yWriterMac
{
	[Register ("clsListScenes")]
	public class clsListScenes : NSTableView, INSDraggingDestination
	{
		#region Constructors

		// Called when created from unmanaged code
		public clsListScenes (IntPtr handle) : base (handle)
		{
		}
		#endregion
	}
}
