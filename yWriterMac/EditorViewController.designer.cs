using Foundation;

namespace yWriterMac
{
    [Register ("EditorViewController")]
    partial class EditorViewController
    {
        [Outlet]
        AppKit.NSButton chkAppendToPrevious { get; set; }

        [Outlet]
        AppKit.NSButton chkExportWhenText { get; set; }

        [Outlet]
        AppKit.NSButton chkOnlyWhenHTML { get; set; }

        [Outlet]
        AppKit.NSButton chkOnlyWhenLatex { get; set; }

        [Outlet]
        AppKit.NSButton chkOnlyWhenRTF { get; set; }

        [Outlet]
        AppKit.NSButton chkOnlyWhenRTFChapters { get; set; }

        [Outlet]
        AppKit.NSComboBox cmbChapters { get; set; }

        [Outlet]
        AppKit.NSComboBox cmbRatings1 { get; set; }

        [Outlet]
        AppKit.NSComboBox cmbRatings2 { get; set; }

        [Outlet]
        AppKit.NSComboBox cmbRatings3 { get; set; }

        [Outlet]
        AppKit.NSComboBox cmbRatings4 { get; set; }

        [Outlet]
        AppKit.NSComboBox cmbScenes { get; set; }

        [Outlet]
        AppKit.NSComboBox cmbStatus { get; set; }

        [Outlet]
        AppKit.NSComboBox cmbViewpoint { get; set; }

        [Outlet]
        AppKit.NSBox fraAlwaysExport { get; set; }

        [Outlet]
        AppKit.NSBox fraConditionalExport { get; set; }

        [Outlet]
        AppKit.NSTextField lblRatings1 { get; set; }

        [Outlet]
        AppKit.NSTextField lblRatings2 { get; set; }

        [Outlet]
        AppKit.NSTextField lblRatings3 { get; set; }

        [Outlet]
        AppKit.NSTextField lblRatings4 { get; set; }

        [Outlet]
        AppKit.NSTableView ListCharAll { get; set; }

        [Outlet]
        AppKit.NSTableView ListCharPresent { get; set; }

        [Outlet]
        AppKit.NSTableView ListItemsAll { get; set; }

        [Outlet]
        AppKit.NSTableView ListItemsPresent { get; set; }

        [Outlet]
        AppKit.NSTableView ListLocationsAll { get; set; }

        [Outlet]
        AppKit.NSTableView ListLocationsPresent { get; set; }

        [Outlet]
        AppKit.NSButton optAction { get; set; }

        [Outlet]
        AppKit.NSButton optAlwaysExport { get; set; }

        [Outlet]
        AppKit.NSButton optOnlyExportWhen { get; set; }

        [Outlet]
        AppKit.NSButton optPlot { get; set; }

        [Outlet]
        AppKit.NSButton optReaction { get; set; }

        [Outlet]
        AppKit.NSButton optSubplot { get; set; }

        [Outlet]
        AppKit.NSImageView pbScenePic { get; set; }

        [Outlet]
        AppKit.NSTabViewItem tabViewChar { get; set; }

        [Outlet]
        AppKit.NSTabViewItem tabViewItems { get; set; }

        [Outlet]
        AppKit.NSTabViewItem tabViewLoc { get; set; }

        [Outlet]
        AppKit.NSTabView tabViewMain { get; set; }

        [Outlet]
        AppKit.NSTextField tssChapterWC { get; set; }

        [Outlet]
        AppKit.NSTextField tssFilename { get; set; }

        [Outlet]
        AppKit.NSTextField tssSceneWordCount { get; set; }

        [Outlet]
        AppKit.NSTextField tssSpeed { get; set; }

        [Outlet]
        AppKit.NSTextField tssStatus { get; set; }

        [Outlet]
        AppKit.NSTextField tssToday { get; set; }

        [Outlet]
        AppKit.NSTextField txtConflict { get; set; }

        [Outlet]
        AppKit.NSTextView txtDescEditor { get; set; }

        [Outlet]
        AppKit.NSTextField txtGoal { get; set; }

        [Outlet]
        txtEditorMain txtMain { get; set; }

        [Outlet]
        AppKit.NSTextView txtNotes { get; set; }

        [Outlet]
        AppKit.NSTextField txtOutcome { get; set; }

        [Outlet]
        AppKit.NSTextView txtRawMarkup { get; set; }

        [Outlet]
        AppKit.NSTextView txtRawRTF { get; set; }

        [Outlet]
        AppKit.NSTextField txtTags { get; set; }

        [Outlet]
        AppKit.NSTextField txtTitle { get; set; }

        [Action ("cmbChapters_Changed:")]
        partial void cmbChapters_Changed (AppKit.NSComboBox sender);

        [Action ("cmbScenes_Changed:")]
        partial void cmbScenes_Changed (AppKit.NSComboBox sender);

        [Action ("cmdAddVP_Clicked:")]
        partial void cmdAddVP_Clicked (AppKit.NSButton sender);

        [Action ("cmdEditVP_Clicked:")]
        partial void cmdEditVP_Clicked (AppKit.NSButton sender);

        [Action ("cmdNextScene_Clicked:")]
        partial void cmdNextScene_Clicked (AppKit.NSButton sender);

        [Action ("cmdPrevScene_Clicked:")]
        partial void cmdPrevScene_Clicked (AppKit.NSButton sender);

        [Action ("cmdSave_Clicked:")]
        partial void cmdSave_Clicked (AppKit.NSButton sender);

        [Action ("cmdSaveAndExit_Clicked:")]
        partial void cmdSaveAndExit_Clicked (AppKit.NSButton sender);

        [Action ("optExportWhen_Clicked:")]
        partial void optExportWhen_Clicked (AppKit.NSButton sender);

        [Action ("optImportance_Clicked:")]
        partial void optImportance_Clicked (AppKit.NSButton sender);

        [Action ("optSceneType_Clicked:")]
        partial void optSceneType_Clicked (AppKit.NSButton sender);

        void ReleaseDesignerOutlets ()
        {
            if (chkAppendToPrevious != null) {
                chkAppendToPrevious.Dispose ();
                chkAppendToPrevious = null;
            }

            if (chkExportWhenText != null) {
                chkExportWhenText.Dispose ();
                chkExportWhenText = null;
            }

            if (chkOnlyWhenHTML != null) {
                chkOnlyWhenHTML.Dispose ();
                chkOnlyWhenHTML = null;
            }

            if (chkOnlyWhenLatex != null) {
                chkOnlyWhenLatex.Dispose ();
                chkOnlyWhenLatex = null;
            }

            if (chkOnlyWhenRTF != null) {
                chkOnlyWhenRTF.Dispose ();
                chkOnlyWhenRTF = null;
            }

            if (chkOnlyWhenRTFChapters != null) {
                chkOnlyWhenRTFChapters.Dispose ();
                chkOnlyWhenRTFChapters = null;
            }

            if (cmbChapters != null) {
                cmbChapters.Dispose ();
                cmbChapters = null;
            }

            if (cmbRatings1 != null) {
                cmbRatings1.Dispose ();
                cmbRatings1 = null;
            }

            if (tabViewChar != null) {
                tabViewChar.Dispose ();
                tabViewChar = null;
            }

            if (tabViewLoc != null) {
                tabViewLoc.Dispose ();
                tabViewLoc = null;
            }

            if (tabViewItems != null) {
                tabViewItems.Dispose ();
                tabViewItems = null;
            }

            if (cmbRatings2 != null) {
                cmbRatings2.Dispose ();
                cmbRatings2 = null;
            }

            if (cmbRatings3 != null) {
                cmbRatings3.Dispose ();
                cmbRatings3 = null;
            }

            if (cmbRatings4 != null) {
                cmbRatings4.Dispose ();
                cmbRatings4 = null;
            }

            if (cmbScenes != null) {
                cmbScenes.Dispose ();
                cmbScenes = null;
            }

            if (cmbStatus != null) {
                cmbStatus.Dispose ();
                cmbStatus = null;
            }

            if (cmbViewpoint != null) {
                cmbViewpoint.Dispose ();
                cmbViewpoint = null;
            }

            if (fraAlwaysExport != null) {
                fraAlwaysExport.Dispose ();
                fraAlwaysExport = null;
            }

            if (fraConditionalExport != null) {
                fraConditionalExport.Dispose ();
                fraConditionalExport = null;
            }

            if (lblRatings1 != null) {
                lblRatings1.Dispose ();
                lblRatings1 = null;
            }

            if (lblRatings2 != null) {
                lblRatings2.Dispose ();
                lblRatings2 = null;
            }

            if (lblRatings3 != null) {
                lblRatings3.Dispose ();
                lblRatings3 = null;
            }

            if (lblRatings4 != null) {
                lblRatings4.Dispose ();
                lblRatings4 = null;
            }

            if (ListCharAll != null) {
                ListCharAll.Dispose ();
                ListCharAll = null;
            }

            if (ListCharPresent != null) {
                ListCharPresent.Dispose ();
                ListCharPresent = null;
            }

            if (ListItemsAll != null) {
                ListItemsAll.Dispose ();
                ListItemsAll = null;
            }

            if (ListItemsPresent != null) {
                ListItemsPresent.Dispose ();
                ListItemsPresent = null;
            }

            if (ListLocationsAll != null) {
                ListLocationsAll.Dispose ();
                ListLocationsAll = null;
            }

            if (ListLocationsPresent != null) {
                ListLocationsPresent.Dispose ();
                ListLocationsPresent = null;
            }

            if (optAction != null) {
                optAction.Dispose ();
                optAction = null;
            }

            if (optAlwaysExport != null) {
                optAlwaysExport.Dispose ();
                optAlwaysExport = null;
            }

            if (optOnlyExportWhen != null) {
                optOnlyExportWhen.Dispose ();
                optOnlyExportWhen = null;
            }

            if (optPlot != null) {
                optPlot.Dispose ();
                optPlot = null;
            }

            if (optReaction != null) {
                optReaction.Dispose ();
                optReaction = null;
            }

            if (optSubplot != null) {
                optSubplot.Dispose ();
                optSubplot = null;
            }

            if (pbScenePic != null) {
                pbScenePic.Dispose ();
                pbScenePic = null;
            }

            if (tabViewMain != null) {
                tabViewMain.Dispose ();
                tabViewMain = null;
            }

            if (tssChapterWC != null) {
                tssChapterWC.Dispose ();
                tssChapterWC = null;
            }

            if (tssFilename != null) {
                tssFilename.Dispose ();
                tssFilename = null;
            }

            if (tssSceneWordCount != null) {
                tssSceneWordCount.Dispose ();
                tssSceneWordCount = null;
            }

            if (tssSpeed != null) {
                tssSpeed.Dispose ();
                tssSpeed = null;
            }

            if (tssStatus != null) {
                tssStatus.Dispose ();
                tssStatus = null;
            }

            if (tssToday != null) {
                tssToday.Dispose ();
                tssToday = null;
            }

            if (txtConflict != null) {
                txtConflict.Dispose ();
                txtConflict = null;
            }

            if (txtDescEditor != null) {
                txtDescEditor.Dispose ();
                txtDescEditor = null;
            }

            if (txtGoal != null) {
                txtGoal.Dispose ();
                txtGoal = null;
            }

            if (txtMain != null) {
                txtMain.Dispose ();
                txtMain = null;
            }

            if (txtNotes != null) {
                txtNotes.Dispose ();
                txtNotes = null;
            }

            if (txtOutcome != null) {
                txtOutcome.Dispose ();
                txtOutcome = null;
            }

            if (txtRawMarkup != null) {
                txtRawMarkup.Dispose ();
                txtRawMarkup = null;
            }

            if (txtRawRTF != null) {
                txtRawRTF.Dispose ();
                txtRawRTF = null;
            }

            if (txtTags != null) {
                txtTags.Dispose ();
                txtTags = null;
            }

            if (txtTitle != null) {
                txtTitle.Dispose ();
                txtTitle = null;
            }
        }
    }
}
