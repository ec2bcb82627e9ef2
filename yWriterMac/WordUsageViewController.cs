/*
 * Shows word usage figures in a modal window. FillForm copies the records into a data source for
 * the table, attaches a delegate built on that data source, and adds up the per-word counts for
 * the summary label. The OK button records the result and closes the window, and closing ends the
 * modal session.
 */
using System;
using System.Linq;

using Foundation;
using AppKit;
using LibLorbeto;
using LibYW7;
using LibLorbetoMac;

namespace yWriterMac
{
	[Register ("WordUsageViewController")]
	public class WordUsageViewController : NSViewController
	{
		public WordUsageListDataSource ListSource;
		/// <summary>
		/// Stays Cancel unless OK is pressed, so closing the window any other way reads as a
		/// cancel.
		/// </summary>
		public DialogResult dialogResult = DialogResult.Cancel;

		public WordUsageViewController (IntPtr handle) : base (handle)
		{
		}

		/// <summary>
		/// WithSort is not used; rows appear in collection order until a column header is clicked.
		/// </summary>
		public void FillForm(clsCollection<HashRec> colHash,bool WithSort)
		{
			// Fill the list
			this.ListSource = new WordUsageListDataSource(colHash);
			this.ListWords.DataSource = this.ListSource;
			// The delegate keeps the data source's list, so sorting there changes what the
			// delegate displays.
			this.ListWords.Delegate = new WordUsageListDelegate(this.ListSource);

			HashRec hrCur;
			int intTot=0;
			// The loop reads positions 1 through Count; for example, two records with counts 3 and
			// 5 give "Total words: 8 Unique: 2".
			for (int i=1;i<=colHash.Count();i++)
			{
				hrCur = colHash.get_ByIndex(i);
				intTot += hrCur.Count;
			}
			this.lblInfo.StringValue = "Total words: " + intTot.ToString() + " Unique: " + colHash.Count().ToString();
		}

		private void cmdCopy_Clicked (object sender, EventArgs e)
		{
			LibLorbetoMac.modGlobals.CopyTable(this.ListWords);
		}

		private void cmdOk_Clicked (object sender, EventArgs e)
		{
			this.dialogResult = DialogResult.OK;
			View.Window.Close();
		}

		public override void ViewDidLoad ()
		{
			base.ViewDidLoad ();

			this.cmdCopy.Activated += cmdCopy_Clicked;
			this.cmdOk.Activated+= cmdOk_Clicked;
		}

		public override void ViewDidDisappear ()
		{
			base.ViewDidDisappear ();

			// Ends the modal session when the window closes, whichever way it was closed.
			NSApplication.SharedApplication.StopModal();
		}

		[Outlet]
		NSButton cmdCopy { get; set; }

		[Outlet]
		NSButton cmdOk { get; set; }

		[Outlet]
		NSTextField lblInfo { get; set; }

		[Outlet]
		NSTableView ListWords { get; set; }

		void ReleaseDesignerOutlets ()
		{
			if (cmdCopy != null) {
				cmdCopy.Dispose ();
				cmdCopy = null;
			}

			if (cmdOk != null) {
				cmdOk.Dispose ();
				cmdOk = null;
			}

			if (lblInfo != null) {
				lblInfo.Dispose ();
				lblInfo = null;
			}

			if (ListWords != null) {
				ListWords.Dispose ();
				ListWords = null;
			}
		}
	}
}
