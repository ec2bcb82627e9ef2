using Foundation;
using AppKit;
using LibLorbetoMac;

namespace yWriterMac
{
    [Register ("PresetsViewController")]
    partial class PresetsViewController
    {
        [Outlet]
        clsCheckBox chkCreateMobiEpub { get; set; }

        [Outlet]
        clsCheckBox chkExportToEpub { get; set; }

        [Outlet]
        clsCheckBox chkExportToMobi { get; set; }

        [Outlet]
        NSComboBox cmbEbookExporters { get; set; }

        [Outlet]
        NSComboBox cmbFilter { get; set; }

        [Outlet]
        NSButton cmdDelete { get; set; }

        [Outlet]
        NSButton cmdEdit { get; set; }

        [Outlet]
        NSButton cmdOk { get; set; }

        [Outlet]
        NSButton cmdSavePreset { get; set; }

        [Outlet]
        NSBox groupMobiEpub { get; set; }

        [Outlet]
        NSTableView ListExport { get; set; }

        [Outlet]
        NSTableView ListNoExport { get; set; }

        [Outlet]
        NSTextField txtExportFilename { get; set; }

        [Outlet]
        NSTextField txtExportName { get; set; }

        void ReleaseDesignerOutlets ()
        {
            if (chkCreateMobiEpub != null) {
                chkCreateMobiEpub.Dispose ();
                chkCreateMobiEpub = null;
            }

            if (chkExportToEpub != null) {
                chkExportToEpub.Dispose ();
                chkExportToEpub = null;
            }

            if (chkExportToMobi != null) {
                chkExportToMobi.Dispose ();
                chkExportToMobi = null;
            }

            if (cmbEbookExporters != null) {
                cmbEbookExporters.Dispose ();
                cmbEbookExporters = null;
            }

            if (cmbFilter != null) {
                cmbFilter.Dispose ();
                cmbFilter = null;
            }

            if (cmdDelete != null) {
                cmdDelete.Dispose ();
                cmdDelete = null;
            }

            if (cmdEdit != null) {
                cmdEdit.Dispose ();
                cmdEdit = null;
            }

            if (cmdOk != null) {
                cmdOk.Dispose ();
                cmdOk = null;
            }

            if (cmdSavePreset != null) {
                cmdSavePreset.Dispose ();
                cmdSavePreset = null;
            }

            if (groupMobiEpub != null) {
                groupMobiEpub.Dispose ();
                groupMobiEpub = null;
            }

            if (ListExport != null) {
                ListExport.Dispose ();
                ListExport = null;
            }

            if (ListNoExport != null) {
                ListNoExport.Dispose ();
                ListNoExport = null;
            }

            if (txtExportFilename != null) {
                txtExportFilename.Dispose ();
                txtExportFilename = null;
            }

            if (txtExportName != null) {
                txtExportName.Dispose ();
                txtExportName = null;
            }
        }
    }
}
