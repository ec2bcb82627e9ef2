using Foundation;

namespace yWriterMac
{
    [Register("ProjectViewController")]
    partial class ProjectViewController
    {
        [Outlet]
        AppKit.NSButton cmdCancelEditNote { get; set; }

        [Outlet]
        AppKit.NSButton cmdNewNote { get; set; }

        [Outlet]
        AppKit.NSButton cmdSaveNote { get; set; }

        [Outlet]
        AppKit.NSTextField lblNote { get; set; }

        [Outlet]
        AppKit.NSTableView ListChapters { get; set; }

        [Outlet]
        AppKit.NSTableView ListCharAll { get; set; }

        [Outlet]
        AppKit.NSTableView ListCharPresent { get; set; }

        [Outlet]
        AppKit.NSTableView ListCharProject { get; set; }

        [Outlet]
        AppKit.NSTableView ListItemAll { get; set; }

        [Outlet]
        AppKit.NSTableView ListItemPresent { get; set; }

        [Outlet]
        AppKit.NSTableView ListItemProject { get; set; }

        [Outlet]
        AppKit.NSTableView ListLocationAll { get; set; }

        [Outlet]
        AppKit.NSTableView ListLocationPresent { get; set; }

        [Outlet]
        AppKit.NSTableView ListLocProject { get; set; }

        [Outlet]
        AppKit.NSTableView ListNotes { get; set; }

        [Outlet]
        AppKit.NSTableView ListScenes { get; set; }

        [Outlet]
        AppKit.NSMenuItem mnuStatus1 { get; set; }

        [Outlet]
        AppKit.NSMenuItem mnuStatus2 { get; set; }

        [Outlet]
        AppKit.NSMenuItem mnuStatus3 { get; set; }

        [Outlet]
        AppKit.NSMenuItem mnuStatus4 { get; set; }

        [Outlet]
        AppKit.NSMenuItem mnuStatus5 { get; set; }

        [Outlet]
        AppKit.NSTabViewItem tabGoals { get; set; }

        [Outlet]
        AppKit.NSTextField tssPrintProgress { get; set; }

        [Outlet]
        AppKit.NSProgressIndicator tssProgress { get; set; }

        [Outlet]
        AppKit.NSTextField tssStatus { get; set; }

        [Outlet]
        AppKit.NSTextField tssVersion { get; set; }

        [Outlet]
        AppKit.NSTextField tssWordCount { get; set; }

        [Outlet]
        AppKit.NSTextField txtChapterDesc { get; set; }

        [Outlet]
        AppKit.NSTextField txtConflict { get; set; }

        [Outlet]
        txtEditorMain txtContent { get; set; }

        [Outlet]
        AppKit.NSTextView txtDesc { get; set; }

        [Outlet]
        AppKit.NSTextField txtGoal { get; set; }

        [Outlet]
        AppKit.NSTextField txtNoteBody { get; set; }

        [Outlet]
        AppKit.NSTextField txtNoteEntry { get; set; }

        [Outlet]
        AppKit.NSTextView txtNotes { get; set; }

        [Outlet]
        AppKit.NSTextField txtOutcome { get; set; }

        [Outlet]
        AppKit.NSTextField txtTitle { get; set; }

        void ReleaseDesignerOutlets()
        {
            if (cmdCancelEditNote != null) {
                cmdCancelEditNote.Dispose();
                cmdCancelEditNote = null;
            }

            if (cmdNewNote != null) {
                cmdNewNote.Dispose();
                cmdNewNote = null;
            }

            if (cmdSaveNote != null) {
                cmdSaveNote.Dispose();
                cmdSaveNote = null;
            }

            if (lblNote != null) {
                lblNote.Dispose();
                lblNote = null;
            }

            if (ListChapters != null) {
                ListChapters.Dispose();
                ListChapters = null;
            }

            if (ListCharAll != null) {
                ListCharAll.Dispose();
                ListCharAll = null;
            }

            if (ListCharPresent != null) {
                ListCharPresent.Dispose();
                ListCharPresent = null;
            }

            if (ListCharProject != null) {
                ListCharProject.Dispose();
                ListCharProject = null;
            }

            if (ListItemAll != null) {
                ListItemAll.Dispose();
                ListItemAll = null;
            }

            if (ListItemPresent != null) {
                ListItemPresent.Dispose();
                ListItemPresent = null;
            }

            if (ListItemProject != null) {
                ListItemProject.Dispose();
                ListItemProject = null;
            }

            if (ListLocationAll != null) {
                ListLocationAll.Dispose();
                ListLocationAll = null;
            }

            if (ListLocationPresent != null) {
                ListLocationPresent.Dispose();
                ListLocationPresent = null;
            }

            if (ListLocProject != null) {
                ListLocProject.Dispose();
                ListLocProject = null;
            }

            if (ListNotes != null) {
                ListNotes.Dispose();
                ListNotes = null;
            }

            if (ListScenes != null) {
                ListScenes.Dispose();
                ListScenes = null;
            }

            if (mnuStatus1 != null) {
                mnuStatus1.Dispose();
                mnuStatus1 = null;
            }

            if (mnuStatus2 != null) {
                mnuStatus2.Dispose();
                mnuStatus2 = null;
            }

            if (mnuStatus3 != null) {
                mnuStatus3.Dispose();
                mnuStatus3 = null;
            }

            if (mnuStatus4 != null) {
                mnuStatus4.Dispose();
                mnuStatus4 = null;
            }

            if (mnuStatus5 != null) {
                mnuStatus5.Dispose();
                mnuStatus5 = null;
            }

            if (tabGoals != null) {
                tabGoals.Dispose();
                tabGoals = null;
            }

            if (tssPrintProgress != null) {
                tssPrintProgress.Dispose();
                tssPrintProgress = null;
            }

            if (tssProgress != null) {
                tssProgress.Dispose();
                tssProgress = null;
            }

            if (tssStatus != null) {
                tssStatus.Dispose();
                tssStatus = null;
            }

            if (tssVersion != null) {
                tssVersion.Dispose();
                tssVersion = null;
            }

            if (tssWordCount != null) {
                tssWordCount.Dispose();
                tssWordCount = null;
            }

            if (txtChapterDesc != null) {
                txtChapterDesc.Dispose();
                txtChapterDesc = null;
            }

            if (txtConflict != null) {
                txtConflict.Dispose();
                txtConflict = null;
            }

            if (txtContent != null) {
                txtContent.Dispose();
                txtContent = null;
            }

            if (txtDesc != null) {
                txtDesc.Dispose();
                txtDesc = null;
            }

            if (txtGoal != null) {
                txtGoal.Dispose();
                txtGoal = null;
            }

            if (txtNoteBody != null) {
                txtNoteBody.Dispose();
                txtNoteBody = null;
            }

            if (txtNoteEntry != null) {
                txtNoteEntry.Dispose();
                txtNoteEntry = null;
            }

            if (txtNotes != null) {
                txtNotes.Dispose();
                txtNotes = null;
            }

            if (txtOutcome != null) {
                txtOutcome.Dispose();
                txtOutcome = null;
            }

            if (txtTitle != null) {
                txtTitle.Dispose();
                txtTitle = null;
            }
        }
    }
}
