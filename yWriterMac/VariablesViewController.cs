/*
 * Edits a list of variables in a table, with a name field, a value text view, and a conditional
 * check box beside a condition combo box. Init stores the list and a window title, then attaches a
 * data source and delegate to the table; the button handlers are wired in ViewDidLoad. Clicking a
 * row shows that variable in the fields. Add writes the fields into every variable with the same
 * name, or appends a new one, and Delete removes each selected row. OK saves the fields into the
 * selected variable before closing, and the view's disappearance stops the application's modal
 * session.
 */
using AppKit;
using Foundation;
using System;
using LibYW7;
using LibLorbeto.XMLClasses;
using System.Reflection;

namespace yWriterMac
{
    [Register("VariablesViewController")]
    public class VariablesViewController : NSViewController
    {
        #region Class-level declarations
        /// <summary>
        /// Public so the caller can read how the window was closed; it keeps its default value if
        /// no button closed it.
        /// </summary>
        public LibLorbetoMac.DialogResult dialogResult;
        private clsVars cVars;
		public VariablesListDataSource VarListSource;

        /// <summary>
        /// Set by Init but applied to the window only in ViewDidAppear.
        /// </summary>
        private string mvarWindowTitle;
        #endregion
		
		public VariablesViewController(IntPtr handle) : base(handle)
        {
        }
        private VariablesWindowController Parent => View.Window.WindowController as VariablesWindowController;

        #region Public Methods

        public void Init(clsVars VarClass, string Title)
        {
            // Copy references
            mvarWindowTitle = Title;
            // Init must run before any button is used, since every handler reads cVars, and
            // FillList needs the ListVar outlet.
            cVars = VarClass;
            // Populate list
            FillList();
        }
		#endregion
		#region Event Handlers
		#region Control Events

		private void cmdCancel_Clicked(System.Object sender, System.EventArgs e)
        {
            dialogResult = LibLorbetoMac.DialogResult.Cancel;
            View.Window.Close();
        }

        /// <summary>
        /// Saves the fields into the selected row's variable. With no row selected,
        /// VarFromSelectedRow returns a new clsVar outside the list, so the fields are not stored
        /// anywhere.
        /// </summary>
        private void cmdOk_Clicked(System.Object sender, System.EventArgs e)
        {
            // flush out current var
            SaveVar(VarFromSelectedRow());
            dialogResult = LibLorbetoMac.DialogResult.OK;
            View.Window.Close();
        }
		private void FillList()
        {
            // A new data source is built over cVars on each call, and the delegate is given the
            // same source.
            VarListSource = new VariablesListDataSource(cVars);
			ListVar.DataSource = VarListSource;
			ListVar.Delegate = new VariablesListDelegate(VarListSource);
        }
		#endregion
		#region Form Events
		public override void ViewDidLoad()
        {
            base.ViewDidLoad();
            // Handlers are attached in code, so they exist only once the view has loaded.
            cmdCancel.Activated += cmdCancel_Clicked;
            cmdOk.Activated += cmdOk_Clicked;
            cmdAddVar.Activated += cmdAddVar_Clicked;
            cmdDelete.Activated += cmdDelete_Clicked;
            chkConditional.Clicked += chkConditional_Clicked;
        }
        private void chkConditional_Clicked(object sender, EventArgs e)
        {
            // The condition combo is editable only while the box is checked; DisplaySelectedVar
            // keeps the same rule.
            cmbCondition.Enabled = chkConditional.Checked;
        }
        /// <summary>
        /// Each selected row index i is converted to the one-based collection index i + 1, less the
        /// variables already removed, as each removal shifts the later entries down.
        /// </summary>
        private void cmdDelete_Clicked(object sender, EventArgs e)
        {
            clsVar cVar;
            int i;
            int Removed = 0;
            // The row count is read once before the loop, and the table is not reloaded until
            // after it, so row numbers and the selection still refer to the list as it was before
            // any removal.
            nint Rows = ListVar.RowCount;

            for (i = 0; i < Rows; i++)
            {
                if (ListVar.SelectedRows.Contains((uint)i))
                {
                    // Example: rows 1 and 3 selected. Row 1 removes index 2 and Removed becomes 1.
                    // Row 3 then removes index 3 + 1 - 1 = 3, which holds the entry that was at
                    // index 4 before the first removal.
                    cVar = cVars.get_ByIndex(i + 1 - Removed++);
                    cVars.RemoveByID(cVar.ID);
                }
            }
            ListVar.ReloadData();
            // Refills the fields from the row the table now reports as selected, or from a new
            // empty clsVar if none is.
            DisplaySelectedVar();
        }

        private void cmdAddVar_Clicked(object sender, EventArgs e)
        {
            AddUpdate();
        }

        private void AddUpdate()
        {
            // An empty name does nothing.
            if (txtVarName.StringValue.Length > 0)
            {
                var blnFound = false;
                // Every variable whose Title equals the name is updated, because the loop does not
                // stop at the first match.
                foreach (clsVar cVar in cVars.colVars)
                {
                    if (cVar.Title == txtVarName.StringValue)
                    {
                        SaveVar(cVar);
                        blnFound = true;
                    }
                }


                if (!blnFound)
                {
                    // Not found
                    // Create new var
                    clsVar cVar = new clsVar();
                    cVar.Title = txtVarName.StringValue;
                    // Add it
                    SaveVar(cVar);
                    // The table reloads again only when Added reports success; SaveVar has already
                    // reloaded it once.
                    if (cVars.Added(cVar))
                    {
                        // Add it to display
                        ListVar.ReloadData();
                    }
                }
            }

        }

        private void SaveVar(clsVar cVar)
        {
            // The text view's value is stored as it is, while DisplaySelectedVar passes the stored
            // value through RtfToPlainText before showing it.
            cVar.Value = txtValue.Value;
            cVar.Conditional = chkConditional.Checked;
            cVar.ConditionString = cmbCondition.StringValue;
            ListVar.ReloadData();

        }
        #endregion
        #region List Events
        private void ListVar_SelectionChanged(object sender, EventArgs e)
        {
        }

        [Action("ListVar_Clicked:")]
        private void ListVar_Clicked(NSTableView sender)
        {
            DisplaySelectedVar();
        }
		#endregion
		#endregion
		#region Methods
		private void DisplaySelectedVar()
        {
            clsVar cVar = VarFromSelectedRow();
            // Name
            txtVarName.StringValue = cVar.Title;
            // Condition
            cmbCondition.StringValue = cVar.ConditionString;
            // The check box and the combo's enabled state are set together, matching
            // chkConditional_Clicked.
            if (cVar.Conditional)
            {
                // Is conditional
                chkConditional.Checked = true;
                cmbCondition.Enabled = true;

            }
            else
            {
                // Is not conditional
                chkConditional.Checked = false;
                cmbCondition.Enabled = false;
            }
			// Value
			txtValue.Value = LibLorbetoMac.modGlobals.cRTF.RtfToPlainText(cVar.Value, false);
        }


        private clsVar VarFromSelectedRow()
        {
            try
            {
                // SelectedRow is -1 with no selection, giving idx 0, which fails the range check
                // and yields a new clsVar; row 0 maps to one-based index 1.
                int idx = (int)ListVar.SelectedRow + 1;
                if (idx > 0 && idx <= cVars.Count)
                {
                    return cVars.get_ByIndex(idx);
                }
                else
                {
                    return new clsVar();
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and an empty variable is returned, so callers always get an
                // object back.
                LibLorbetoMac.modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod());
                // Return an empty variable
                return new clsVar();
            }
        }
        #endregion
		public override void ViewDidAppear()
        {
            base.ViewDidAppear();
            View.Window.Title = mvarWindowTitle;
        }
        public override void ViewDidDisappear()
        {
            base.ViewDidDisappear();
            // Ends the modal session when the view goes away, whichever way the window was closed.
            NSApplication.SharedApplication.StopModal();
        }

        #region Outlets
        [Outlet]
        private clsCheckBox chkConditional { get; set; }

        [Outlet]
        private NSComboBox cmbCondition { get; set; }

        [Outlet]
        private NSButton cmdAddVar { get; set; }

        [Outlet]
        private NSButton cmdCancel { get; set; }

        [Outlet]
        private NSButton cmdDelete { get; set; }

        [Outlet]
        private NSButton cmdOk { get; set; }

        [Outlet]
        private NSTableView ListVar { get; set; }

        [Outlet]
        private NSTextView txtValue { get; set; }

        [Outlet]
        private NSTextField txtVarName { get; set; }

        private void ReleaseDesignerOutlets()
        {
            if (chkConditional != null)
            {
                chkConditional.Dispose();
                chkConditional = null;
            }
            if (cmbCondition != null)
            {
                cmbCondition.Dispose();
                cmbCondition = null;
            }
            if (cmdAddVar != null)
            {
                cmdAddVar.Dispose();
                cmdAddVar = null;
            }
            if (cmdCancel != null)
            {
                cmdCancel.Dispose();
                cmdCancel = null;
            }
            if (cmdDelete != null)
            {
                cmdDelete.Dispose();
                cmdDelete = null;
            }
            if (cmdOk != null)
            {
                cmdOk.Dispose();
                cmdOk = null;
            }
            if (ListVar != null)
            {
                ListVar.Dispose();
                ListVar = null;
            }
            if (txtValue != null)
            {
                txtValue.Dispose();
                txtValue = null;
            }
            if (txtVarName != null)
            {
                txtVarName.Dispose();
                txtVarName = null;
            }
        }
        #endregion
    }
}
