using System;
using Foundation;
using AppKit;
using LibLorbetoMac;

namespace yWriterMac
{
	public partial class LatexProfileViewController : NSViewController
	{


		public DialogResult dialogResult = new DialogResult();

		#region Constructors

		// Called when created from unmanaged code
		public LatexProfileViewController (IntPtr handle) : base (handle)
		{
		}
		#endregion

		/// <summary>
		/// Call before showing the dialog so the form reflects the given profile XML.
		/// </summary>
		public void Init(string strXML)
		{
			DataToForm(strXML);
		}

		/// <summary>
		/// The profile XML: its Title, which names the .ybtex file.
		/// </summary>
		public string FormToData()
		{
			return modGlobals.cXML.EncloseString(txtTitle.StringValue, "Title") + "\n";
		}

		private void DataToForm(string strXML)
		{
			txtTitle.StringValue = modGlobals.cXML.ExtractString(strXML, "Title");
		}

		[Action("cmdOk_Clicked:")]
		void cmdOk_Clicked(NSButton sender)
		{
			dialogResult = DialogResult.OK;
			View.Window.Close();
		}

		[Action("cmdCancel_Clicked:")]
		void cmdCancel_Clicked(NSButton sender)
		{
			dialogResult = DialogResult.Cancel;
			View.Window.Close();
		}

		/// <summary>
		/// Ends the modal session the picker started, however the window closes.
		/// </summary>
		public override void ViewDidDisappear()
		{
			NSApplication.SharedApplication.StopModal();
		}
	}
}
