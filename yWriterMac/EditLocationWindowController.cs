/*
 * Hands the edit-location view controller its project and location ID before the window appears.
 * DataToForm runs before base.ShowWindow, so the fields are filled when the window is first shown.
 */
using System;

using Foundation;
using AppKit;
using LibYW7;

namespace yWriterMac
{
	public partial class EditLocationWindowController : NSWindowController
	{
		#region Constructors
		// Called when created from unmanaged code
		public EditLocationWindowController(IntPtr handle) : base(handle)
		{
		}
		#endregion

		#region Private Variables
		clsProject cProject;
		int ID;
		#endregion

		#region Override Methods
		public void ShowWindow(NSObject sender, clsProject ProjectClass, int LocationID)
		{
			cProject = ProjectClass;
			ID = LocationID;

			// The window's content controller must be an EditLocationViewController. Otherwise the
			// cast yields null and the next call throws.
			EditLocationViewController eLVC = Window.ContentViewController as EditLocationViewController;
			eLVC.DataToForm(cProject, ID);

			base.ShowWindow(sender);
		}
		#endregion
	}
}
