using Foundation;

namespace yWriterMac
{
	[Register ("ListViewController")]
	partial class ListViewController
	{
		[Outlet]
		AppKit.NSButton cmdAdd { get; set; }

		[Outlet]
		AppKit.NSButton cmdCharList { get; set; }

		[Outlet]
		AppKit.NSButton cmdDelete { get; set; }

		[Outlet]
		AppKit.NSButton cmdEdit { get; set; }

		[Outlet]
		AppKit.NSButton cmdHelp { get; set; }

		[Outlet]
		AppKit.NSButton cmdItemList { get; set; }

		[Outlet]
		AppKit.NSButton cmdLocationList { get; set; }

		[Outlet]
		AppKit.NSButton cmdPrint { get; set; }

		[Outlet]
		AppKit.NSTableView ListView { get; set; }

		[Outlet]
		AppKit.NSTableHeaderView tblHeader { get; set; }

		[Action ("chkOnlyMajor:")]
		partial void chkOnlyMajor (AppKit.NSButton sender);

		[Action ("cmdAdd_Clicked:")]
		partial void cmdAdd_Clicked (AppKit.NSButton sender);

		[Action ("cmdCancel_Clicked:")]
		partial void cmdCancel_Clicked (AppKit.NSButton sender);

		[Action ("cmdCharList_Clicked:")]
		partial void cmdCharList_Clicked (AppKit.NSButton sender);

		[Action ("cmdDelete_Clicked:")]
		partial void cmdDelete_Clicked (AppKit.NSButton sender);

		[Action ("cmdEdit_Clicked:")]
		partial void cmdEdit_Clicked (AppKit.NSButton sender);

		[Action ("cmdHelp_Clicked:")]
		partial void cmdHelp_Clicked (AppKit.NSButton sender);

		[Action ("cmdItemList_Clicked:")]
		partial void cmdItemList_Clicked (AppKit.NSButton sender);

		[Action ("cmdLocationList_Clicked:")]
		partial void cmdLocationList_Clicked (AppKit.NSButton sender);

		[Action ("cmdOk_Clicked:")]
		partial void cmdOk_Clicked (AppKit.NSButton sender);

		[Action ("cmdPrint_Clicked:")]
		partial void cmdPrint_Clicked (AppKit.NSButton sender);

		[Action ("ListView_DblClick:")]
		partial void ListView_DblClick (AppKit.NSTableView sender);

		void ReleaseDesignerOutlets ()
		{
			if (cmdAdd != null) {
				cmdAdd.Dispose ();
				cmdAdd = null;
			}

			if (cmdCharList != null) {
				cmdCharList.Dispose ();
				cmdCharList = null;
			}

			if (cmdDelete != null) {
				cmdDelete.Dispose ();
				cmdDelete = null;
			}

			if (cmdEdit != null) {
				cmdEdit.Dispose ();
				cmdEdit = null;
			}

			if (cmdHelp != null) {
				cmdHelp.Dispose ();
				cmdHelp = null;
			}

			if (cmdItemList != null) {
				cmdItemList.Dispose ();
				cmdItemList = null;
			}

			if (cmdLocationList != null) {
				cmdLocationList.Dispose ();
				cmdLocationList = null;
			}

			if (cmdPrint != null) {
				cmdPrint.Dispose ();
				cmdPrint = null;
			}

			if (ListView != null) {
				ListView.Dispose ();
				ListView = null;
			}

			if (tblHeader != null) {
				tblHeader.Dispose ();
				tblHeader = null;
			}
		}
	}
}
