/*
 * Shows a project's daily word-count log in a table and lets the user reset today's count, wipe
 * the log, copy the table or close. FillForm must run before any button is used, because it
 * supplies the project that the handlers, data source and delegate all read.
 */
using System;
using Foundation;
using AppKit;
using LibLorbetoMac;
using LibLorbeto.Compat;

namespace yWriterMac
{
	public partial class DailyProgressViewController : NSViewController
	{
		public ProgressListDataSource ListSource;
		LibYW7.clsProject cProject;
		/// <summary>
		/// Stays Cancel unless OK is clicked, so closing the window any other way reports Cancel.
		/// </summary>
		public DialogResult dialogResult = DialogResult.Cancel;

		#region [ Constructors ]

		// Called when created from unmanaged code
		public DailyProgressViewController(IntPtr handle) : base(handle)
		{
		}
		#endregion

		#region [ Methods ]

		public override void ViewDidLoad()
		{
			base.ViewDidLoad();
			cmdOk.Activated += cmdOk_Clicked;
			cmdCopy.Activated += cmdCopy_Clicked;
			cmdResetCount.Activated += cmdResetCount_Clicked;
			cmdWipeLog.Activated += cmdWipeLog_Clicked;
		}

		void cmdResetCount_Clicked(object sender, EventArgs e)
		{
			DateTime Yesterday;
			TimeSpan offset = new TimeSpan(11,0,0);

			if (modGlobals.MsgBox("This will move today's wordcount onto yesterday's (no undo!). Are you sure?", "Reset word count", MsgBoxStyle.YesNo) == MsgBoxResult.Yes)
			{
				Yesterday = CompatStd.Now.Date.Subtract(new TimeSpan(1,0,0,0));
				// Yesterday is written first, then today, with the same current counts, so both
				// dates end up holding equal totals.
				cProject.WordLogs.UpdateCount(cProject.Wordcount(), cProject.WordcountWithUnused(), Yesterday, offset);
				cProject.WordLogs.UpdateCount(cProject.Wordcount(), cProject.WordcountWithUnused(), CompatStd.Now.Date, offset);
				ListProgress.ReloadData();
			}
		}

		void cmdWipeLog_Clicked(object sender, EventArgs e)
		{
			if (modGlobals.MsgBox("Are you sure you want to delete the whole log? (no undo!)", "Wipe entire log", MsgBoxStyle.YesNo) == MsgBoxResult.Yes)
			{
				cProject.ClearWordLogs();
				ListProgress.ReloadData();
			}
		}

		void cmdCopy_Clicked(object sender, EventArgs e)
		{
			modGlobals.CopyTable(ListProgress);
		}

		/// <summary>
		/// Stores the project and attaches a new data source and a delegate that share it; calling
		/// this again replaces both.
		/// </summary>
		public void FillForm(LibYW7.clsProject ProjectClass)
		{
			cProject = ProjectClass; 
			ListSource = new ProgressListDataSource(ProjectClass);
			ListProgress.DataSource = ListSource;
			ListProgress.Delegate = new ProgressListDelegate(ListSource);
		}

		void cmdOk_Clicked(object sender, EventArgs e)
		{
			dialogResult = DialogResult.OK;
			View.Window.Close();
		}

		public override void ViewDidDisappear()
		{
			NSApplication.SharedApplication.StopModal();
		}
		#endregion
	}
}
