using System;
using Foundation;
using AppKit;
using LibYW7;
using LibLorbeto.XMLClasses;
using LibLorbetoMac;

namespace yWriterMac
{
	public partial class EditLocationViewController : NSViewController
	{
		DialogResult dialogResult;
		clsProject cProject;
		clsLocation cLoc;

		#region Constructors
		// Called when created from unmanaged code
		public EditLocationViewController(IntPtr handle) : base(handle)
		{
			
		}
		#endregion

		#region Public Methods
		#region DataToForm
		public void DataToForm(clsProject ProjectClass, int LocationID)
		{
			// Puts stuff on screen.

			cProject = ProjectClass;
			// Later methods use cLoc without a null check, so LocationID must exist in the
			// project.
			cLoc = cProject.get_LocationByID(LocationID);

			txtDesc.Value = cLoc.DescText;
			txtAKA.StringValue = cLoc.AKA;
			txtTitle.StringValue = cLoc.Title;
			txtTags.StringValue = cLoc.Tags;

			UpdateTitle();
		}
		#endregion

		#region FormToData
		void FormToData()
		{
			// Pulls stuff from screen into our data structures.

			cLoc.DescText = txtDesc.Value;
			cLoc.AKA = txtAKA.StringValue;
			cLoc.Title = txtTitle.StringValue;
			cLoc.Tags = txtTags.StringValue;

			UpdateTitle();
		}
		#endregion
		#endregion

		#region Override Methods
		/// <summary>
		/// Runs on every close, including the window's own close button. A result of None means
		/// neither button was used, so edits are kept as if OK was pressed. OK and Cancel set the
		/// result first, so FormToData does not run twice. FinishedEditing runs on every path,
		/// cancel included.
		/// </summary>
		public override void ViewWillDisappear()
		{
			// We need to turn the screen stuff back into data.
			if (dialogResult == DialogResult.None)
			{
				FormToData();
				dialogResult = DialogResult.OK;
			}
			cProject.FinishedEditing(eRecord.eLocation, cLoc.ID);
		}
		#endregion

		#region Private methods
		void UpdateTitle()
		{
			// For example, a title of "Harbour" gives the window title "Location - Harbour".
			View.Window.Title = "Location - " + cLoc.Title;
		}
		#endregion

		#region Form Events
		partial void cmdCancel_Clicked(NSButton sender)
		{
			// Discard any changes.
			dialogResult = DialogResult.Cancel;
			View.Window.Close();
		}

		partial void cmdOk_Clicked(NSButton sender)
		{
			// Save any changes and close.
			dialogResult = DialogResult.OK;
			FormToData();
			cLoc.Save();
			View.Window.Close();
		}
		#endregion
	}
}
