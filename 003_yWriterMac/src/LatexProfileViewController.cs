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
		/// Returns an empty string.
		/// </summary>
		public string FormToData()
		{
			string strOut = "";
			return strOut;
		}

		private void DataToForm(string strXML)
		{
		}
	}
}
