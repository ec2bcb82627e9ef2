using System;
using Foundation;
using AppKit;
using LibYW7;
using LibLorbeto.Compat;
using LibLorbetoMac;
using modGlobals = LibLorbetoMac.modGlobals;

namespace yWriterMac
{
	public partial class WordTargetViewController : NSViewController
	{
		private WordTargetWindowController Parent;
		private bool SuppressChange = false;
		private bool Calculating = false;
		private clsProject cProject;
        public DialogResult dialogResult = DialogResult.Cancel;

		#region ****************************** Constructors ****************************

		public WordTargetViewController(IntPtr handle) : base(handle)
        {
		
		}

        #endregion

        #region ****************************** Initialization ******************************

        public void Init(clsProject ProjectClass)
		{
			try
			{
				cProject = ProjectClass;
                
				// SuppressChange is raised while fields are filled so the change handlers do not
				// run Recalc on half-loaded values; Recalc then runs once with everything in
				// place.
				SuppressChange = true;
				ProjectToForm();
				SuppressChange = false;

                Recalc();
			}
			catch (Exception e)
			{
				modGlobals.cLog.AddAction(e, System.Reflection.MethodBase.GetCurrentMethod());
			}
		}

		#endregion

		#region ****************************** UI Wiring ****************************

		/// <summary>
		/// cancel: exit with no save
		/// </summary>
		private void cmdCancel_Clicked(Object sender, EventArgs e)
		{
            dialogResult = DialogResult.Cancel;
			View.Window.Close();
		}

		/// <summary>
		/// save and then exit
		/// </summary>
		private void cmdOk_Clicked(Object sender, EventArgs e)
		{
			if (FormToProject())
			{
                dialogResult = DialogResult.OK;
                View.Window.Close();
                return;
			}
			else
			{
				modGlobals.MsgBox("Please check the fields and try again.");
			}
		}
		#endregion

		#region ****************************** Support *******************************

		private bool FormToProject()
		{
			try
			{
				// Any parse failure below throws, is logged, and returns false so OK keeps the
				// dialog open; fields already assigned before the failure stay written to the
				// project.
				cProject.WordTargetEndDate = dtpEndDate.DateTime;
				cProject.WordTargetStartDate = dtpStartDate.DateTime;
                cProject.WordCountStart = Convert.ToInt32(txtStartCount.StringValue);
				cProject.WordTarget = Convert.ToInt32(txtWordsToWrite.StringValue);
				return true;
			}
			catch (Exception e)
			{
				modGlobals.cLog.AddAction(e, System.Reflection.MethodBase.GetCurrentMethod());
				return false;
			}
		}

		/// <summary>
		/// Each group is filled in its own try so a failure in one still lets the later groups
		/// load; it always returns true.
		/// </summary>
		private bool ProjectToForm()
		{
			// show the basic data
			try
			{
				lblAuthorName.StringValue = cProject.AuthorName;
				lblProjectTitle.StringValue = cProject.Title;
                lblProjCount.StringValue = cProject.Wordcount().ToString();
			}
			catch (Exception e)
			{
				modGlobals.cLog.AddAction(e, System.Reflection.MethodBase.GetCurrentMethod());
			}

			// show word target fields if present
			try
			{
				txtStartCount.StringValue = cProject.WordCountStart.ToString();
				txtWordsToWrite.StringValue = cProject.WordTarget.ToString();
			}
			catch (Exception e)
			{
				modGlobals.cLog.AddAction(e, System.Reflection.MethodBase.GetCurrentMethod());
			}

			// show date fields if present
			try
			{
				dtpEndDate.DateTime = cProject.WordTargetEndDate;
				dtpStartDate.DateTime = cProject.WordTargetStartDate;
			}
			catch (Exception e)
			{
				modGlobals.cLog.AddAction(e, System.Reflection.MethodBase.GetCurrentMethod());
			}

			return true;
		}

		/// <summary>
		/// Returns false when suppressed, re-entered, or the inputs are unusable; the Calculating
		/// flag blocks re-entry when setting labels raises further change events, and every exit
		/// path clears it.
		/// </summary>
		private bool Recalc()
		{
			if (SuppressChange)
			{
				return false;
			}
			if (Calculating)
			{
				return false;
			}

			try
			{
				Calculating = true;

				int days_left = 0;
				int words_per_day = 0;
				int start_count = 0;
				int words_done = 0;
				int words_target = 0;
				double perc_complete = 0;

				//reset errors
				lblStart.StringValue = "";
				lblMid.StringValue = "";
				lblEnd.StringValue = "";
				lblTotalWords.StringValue = "";
				lblEnd.TextColor = AppKit.NSColor.ControlText;

				lblWordsPerDay.StringValue = "N/A";
                lblNumDays.StringValue = "N/A";

				lblStatus.StringValue = "";

				//start count

				start_count = Convert.ToInt32(txtStartCount.StringValue);

				//days left
				if (CompatStd.Now > dtpStartDate.DateTime)
				{
					// Once the start date has passed, days are counted from today's date to the
					// end date; e.g. today the 10th and end the 20th gives 10.
					days_left = (dtpEndDate.DateTime).Subtract(CompatStd.Now.Date).Days;
				}
				else
				{
					// it's a future start date
					days_left = (dtpEndDate.DateTime).Subtract(dtpStartDate.DateTime).Days + 1;
				}

				// An end date that is today or already past leaves no days to write in.
				if (days_left <= 0)
				{
					// error - these have to be at least 1 apart
					// today is determined by CompatStd.Now
					lblStatus.StringValue = "Please ensure the end date is ahead of today's date";
					lblEnd.TextColor = AppKit.NSColor.SystemRedColor;
					Calculating = false;
					return false;
				}

				lblNumDays.StringValue = days_left.ToString();

                // A zero target stops here, before the per-day and percentage figures are
                // worked out.
                if (Convert.ToInt32(txtWordsToWrite.StringValue) == 0)
                {
                    lblStatus.StringValue = "Need a TARGET word count";
                    Calculating = false;
                    return false;
                }

                // now we know the other values are with limits, we can make the calcs
                words_done = Convert.ToInt32(lblProjCount.StringValue) - Convert.ToInt32(txtStartCount.StringValue);
				words_target = Convert.ToInt32(txtWordsToWrite.StringValue);
                // The tiny addend keeps a zero target from dividing by zero; e.g. 2500 done of
                // 10000 gives 25.0 after rounding.
                perc_complete = words_done / (words_target + 1e-05) * 100;

				// Integer division drops the remainder; e.g. 7500 words left over 30 days gives
				// 250 per day.
				words_per_day = (words_target - words_done) / days_left;
                if (words_per_day < 0)
				{
					// already exceeded the target
					// but idk if that is negative or positive in the calc
					lblStatus.StringValue = "Word count achieved";
					Calculating = false;
					return true;
				}
				
				lblWordsPerDay.StringValue = words_per_day.ToString();



				// fill out the rest of the fields now
				lblTotalWords.StringValue = (start_count + words_target).ToString();
				// fix % complete to 1 decimal place
				lblMid.StringValue = words_done.ToString() + " done (" + System.Math.Round(perc_complete, 1).ToString() + "%)";
				lblStatus.StringValue = "You need to write " + (words_target - words_done).ToString() + " more words";
				lblStart.StringValue = start_count.ToString();
				lblEnd.StringValue = (start_count + words_target).ToString();



				Calculating = false;
				return true;
			}
			catch (Exception e)
			{
				modGlobals.cLog.AddAction(e, System.Reflection.MethodBase.GetCurrentMethod());
				Calculating = false;
				return false;
			}
		}

		/// <summary>
		/// updates the preview, calculations, etc when interacting with the form.
		/// </summary>
		public override void ViewDidLoad()
		{
			base.ViewDidLoad();

			#region ****************************** Control Wiring ******************************

			try
			{
				cmdCancel.Activated += cmdCancel_Clicked;
				cmdOk.Activated += cmdOk_Clicked;

				// Text edits and date validation both funnel into Recalc so the figures follow
				// every change.
				txtStartCount.Changed += Values_Changed;
				txtWordsToWrite.Changed += Values_Changed;
				dtpEndDate.ValidateProposedDateValue += Values_Changed;
				dtpStartDate.ValidateProposedDateValue += Values_Changed;
			}
			catch (Exception e)
			{
				modGlobals.cLog.AddAction(e, System.Reflection.MethodBase.GetCurrentMethod());
			}
			#endregion
		}

		private void Values_Changed(Object sender, EventArgs E)
	 	{
			Recalc();
			return;
		}

        /// <summary>
        /// Ensure we clear the Modal so parent window works
        /// </summary>
        public override void ViewDidDisappear()
        {
            base.ViewDidDisappear();
            // The dialog runs modally, so the modal session has to be stopped when the view goes
            // away or the parent window stays blocked.
            NSApplication.SharedApplication.StopModal();
        }
		#endregion
	}
}
