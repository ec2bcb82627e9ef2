using Foundation;

namespace yWriterMac
{
	[Register ("WordTargetViewController")]
	partial class WordTargetViewController
	{
		[Outlet]
		AppKit.NSButton cmdCancel { get; set; }

		[Outlet]
		AppKit.NSButton cmdHelp { get; set; }

		[Outlet]
		AppKit.NSButton cmdOk { get; set; }

		[Outlet]
		clsDatePicker dtpEndDate { get; set; }

		[Outlet]
		clsDatePicker dtpStartDate { get; set; }

		[Outlet]
		AppKit.NSTextField lblAuthorName { get; set; }

		[Outlet]
		AppKit.NSTextField lblEnd { get; set; }

		[Outlet]
		AppKit.NSTextField lblMid { get; set; }

		[Outlet]
		AppKit.NSTextField lblNumDays { get; set; }

		[Outlet]
		AppKit.NSTextField lblProjCount { get; set; }

		[Outlet]
		AppKit.NSTextField lblProjectTitle { get; set; }

		[Outlet]
		AppKit.NSTextField lblStart { get; set; }

		[Outlet]
		AppKit.NSTextField lblStatus { get; set; }

		[Outlet]
		AppKit.NSTextField lblTotalWords { get; set; }

		[Outlet]
		AppKit.NSTextField lblWordsPerDay { get; set; }

		[Outlet]
		AppKit.NSProgressIndicator progressCounter { get; set; }

		[Outlet]
		AppKit.NSTextField txtStartCount { get; set; }

		[Outlet]
		AppKit.NSTextField txtWordsToWrite { get; set; }

		void ReleaseDesignerOutlets ()
		{
			if (cmdCancel != null) {
				cmdCancel.Dispose ();
				cmdCancel = null;
			}

			if (cmdHelp != null) {
				cmdHelp.Dispose ();
				cmdHelp = null;
			}

			if (cmdOk != null) {
				cmdOk.Dispose ();
				cmdOk = null;
			}

			if (dtpEndDate != null) {
				dtpEndDate.Dispose ();
				dtpEndDate = null;
			}

			if (dtpStartDate != null) {
				dtpStartDate.Dispose ();
				dtpStartDate = null;
			}

			if (lblAuthorName != null) {
				lblAuthorName.Dispose ();
				lblAuthorName = null;
			}

			if (lblEnd != null) {
				lblEnd.Dispose ();
				lblEnd = null;
			}

			if (lblMid != null) {
				lblMid.Dispose ();
				lblMid = null;
			}

			if (lblNumDays != null) {
				lblNumDays.Dispose ();
				lblNumDays = null;
			}

			if (lblProjCount != null) {
				lblProjCount.Dispose ();
				lblProjCount = null;
			}

			if (lblProjectTitle != null) {
				lblProjectTitle.Dispose ();
				lblProjectTitle = null;
			}

			if (lblStart != null) {
				lblStart.Dispose ();
				lblStart = null;
			}

			if (lblTotalWords != null) {
				lblTotalWords.Dispose ();
				lblTotalWords = null;
			}

			if (lblWordsPerDay != null) {
				lblWordsPerDay.Dispose ();
				lblWordsPerDay = null;
			}

			if (progressCounter != null) {
				progressCounter.Dispose ();
				progressCounter = null;
			}

			if (txtStartCount != null) {
				txtStartCount.Dispose ();
				txtStartCount = null;
			}

			if (txtWordsToWrite != null) {
				txtWordsToWrite.Dispose ();
				txtWordsToWrite = null;
			}

			if (lblStatus != null) {
				lblStatus.Dispose ();
				lblStatus = null;
			}
		}
	}
}
