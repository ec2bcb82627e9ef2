/*
 * Shows the project-level settings in a window and writes them back to the project. ViewDidLoad
 * wires the version buttons and builds the paired deadline picker arrays, and DataToForm then
 * copies the project's fields onto the controls. OK runs FormToData, which saves the project,
 * while Cancel only closes. Either way ViewDidDisappear ends the modal session. The LaTeX header
 * and project CSS buttons create or open files in the project folder.
 */
using System;
using System.IO;
using System.Reflection;
using Foundation;
using AppKit;
using LibYW7;
using LibLorbeto.SJFile;
using LibLorbetoMac;
using static LibLorbetoMac.modGlobals;
using modGlobals = LibLorbetoMac.modGlobals;

namespace yWriterMac
{

	public partial class ProjectSettingsViewController : NSViewController
	{
		#region Private Variables
		clsProject cProject;
		/// <summary>
		/// Start and end pickers for deadlines 1 to 5, indexed 0 to 4, so DlStart[i] and DlEnd[i]
		/// always describe the same deadline.
		/// </summary>
		clsDatePicker[] DlStart;
		clsDatePicker[] DlEnd;
		#endregion

		#region Constructors

		// Called when created from unmanaged code
		public ProjectSettingsViewController (IntPtr handle) : base (handle)
		{
		}
		#endregion

		#region Private Methods
		string DefaultLatexHeader()
		{
			// Reads the default out of a hidden resource file.
			try
			{
				Assembly assembly = Assembly.GetExecutingAssembly();
				// If the resource is absent, the stream is null and the StreamReader constructor
				// throws. The catch then logs it and returns an empty header.
				using (var stream = assembly.GetManifestResourceStream("LatexHeader.txt"))
				using (var reader = new StreamReader(stream))
					return reader.ReadToEnd();
			}
			catch(Exception ex)
			{
				cLog.AddAction(ex,System.Reflection.MethodBase.GetCurrentMethod());

				return "";
			}
		}
		#endregion

		#region Form Events
		partial void cmdCancel_Clicked(NSButton sender)
		{
			View.Window.Close();
		}

		partial void cmdCreateCSS(NSButton sender)
		{
			// Create a css file in project root that can be customized.
			string projectPath = cProject.ProjectPath();

			try
			{
				string cssPath = Path.Combine(projectPath, "project.css");

				// If the file exists ask, else hit it.
				bool Doit = true;
				// Answering No keeps the existing file untouched, and no message is shown.
				if (cFile.FileExists(cssPath))
				{
					if (MsgBox("Overwrite the existing project.css file?", "Overwrite?", MsgBoxStyle.YesNo) != MsgBoxResult.Yes)
						Doit = false;
				}

				if (Doit)
				{
					cFile.WriteAsciiForced(cssPath,LibYW7.modGlobals.DEFAULT_PROJECT_CSS);

					MsgBox("You can now edit the file " + cssPath +
						" to alter the appearance of your ebook. To revert to yWriter's default style, just delete the project.css and export to ebook again."
					);
					// Opens the project folder rather than the CSS file itself.
					cFile.RunFile(cProject.ProjectPath());
				}
			}
			catch(Exception ex)
			{
				cLog.AddAction(ex,System.Reflection.MethodBase.GetCurrentMethod());

				MsgBox(ex.Message);
			}
		}

		partial void cmdDefaultLatexHeader_Clicked(NSButton sender)
		{
			// Put the default header in the Latex txt area and save it
			cFile.WriteUnicodeForced(Path.Combine(cProject.ProjectPath(),"LaTeXDefaultHeader.txt"),DefaultLatexHeader());
			// The bare name here is resolved against the project folder. The header file is
			// written at once, overwriting any earlier copy, but the setting only reaches the
			// project when OK is pressed.
			txtLatexHeaderFile.StringValue = "LaTeXDefaultHeader.txt";
		}

		partial void cmdLatexEdit_Clicked(NSButton sender)
		{
			// Run the latex txt file
			// A bare file name is in the project folder, as the LaTeX export reads it.
			string HeaderFile = Path.Combine(cProject.ProjectPath(), txtLatexHeaderFile.StringValue);
			// Path.Combine returns the second part unchanged when it is absolute, so a full path
			// picked with the file selector also works.
			if (cFile.FileExists(HeaderFile))
				cFile.RunFile(HeaderFile);
		}

		partial void cmdLatexHelp_Clicked(NSButton sender)
		{
			// Give some information about using the header file.
			cWWW.WebSiteVisit("https://docs.example/faq/exporting");
			MsgBox("I recommend installing MacTex so you can load the Tex export and turn it into a PDF.");
		}

		partial void cmdOk_Clicked(NSButton sender)
		{
			// Save changes and close form.
			FormToData();
			View.Window.Close();
		}

		partial void cmdSelectLatexHeader_Clicked(NSButton sender)
		{
			string FileName;

			// Browse for a txt file to use a header.
			FileName = cFileSel.GetExistingFilename(new[] {"txt"});

			// A zero-length result leaves the current header setting as it was.
			if (FileName.Length > 0)
			{
				txtLatexHeaderFile.StringValue = FileName;
			}

		}
		#endregion

		#region Override Methods

		void optYWVersion_Clicked(Object sender, EventArgs e)
		{
			// make sender an NSButton and we can find its tag.
			NSButton VersionButton = (NSButton) sender;
			// The button's Tag is used as the version number. SetVersion checks nothing unless the
			// tag is 5, 6 or 7.
			SetVersion((int)VersionButton.Tag);
		}

		#region DataToForm
		/// <summary>
		/// DlStart and DlEnd are built in ViewDidLoad. If they are still null here, the deadline
		/// loop throws, the exception is logged, and the remaining fields still load.
		/// </summary>
		public void DataToForm(clsProject ProjectClass)
		{
			cProject = ProjectClass;

			txtProjectDesc.StringValue = cProject.DescText;
			txtTitle.StringValue = cProject.Title;
			txtAuthorName.StringValue = cProject.AuthorName;
			txtAuthorBio.StringValue = cProject.AuthorBio;
			txtLatexHeaderFile.StringValue = cProject.LatexHeaderFile;
			// Both password fields get the stored password, so they start out matching.
			txtPassword.StringValue = txtPassword2.StringValue = cProject.Password;

		
			try
			{
				for (int i = 0;i <= 4;i++)
				{
					DlStart[i].DateTime = cProject.get_DeadlineStartDate(i+1);
					// The project's integer indexer holds the end date of deadline i+1, paired
					// with the start-date getter above.
					DlEnd[i].DateTime = cProject[i+1];
				}
			}
			catch(Exception ex)
			{
				cLog.AddAction(ex,System.Reflection.MethodBase.GetCurrentMethod());
			}

			txtField1.StringValue = cProject.get_FieldTitle(1);
			txtField2.StringValue = cProject.get_FieldTitle(2);
			txtField3.StringValue = cProject.get_FieldTitle(3);
			txtField4.StringValue = cProject.get_FieldTitle(4);

			lblDeadline1.StringValue = LibYW7.modConst.StatusNames[1];
			lblDeadline2.StringValue = LibYW7.modConst.StatusNames[2];
			lblDeadline3.StringValue = LibYW7.modConst.StatusNames[3];
			lblDeadline4.StringValue = LibYW7.modConst.StatusNames[4];

			txtAppendToEbookExportPath.StringValue = cProject.AppendToEbookPath;

			cmbHtmlEncoding.StringValue = cProject.HtmlEncoding;
			cmbHtmlSceneDivider.StringValue = cProject.HtmlSceneDivider;
			cmbLatexSceneDivider.StringValue = cProject.LatexSceneDivider;

			modGlobals.SetState(chkPassword, cProject.UsePassword);
			modGlobals.SetState(chkHtmlUnicode, cProject.HtmlUnicode);
			modGlobals.SetState(chkSuppressChapterTitles, cProject.LatexSuppressChapterTitles);
			modGlobals.SetState(chkConvertDoubleQuotes, cProject.LatexSingleQuotes);

			// Clears all three version buttons, then checks the one for the loaded version, if
			// any.
			SetVersion(cProject.LoadedProjectVersion);
		}
		#endregion

		#region SetVersion
		void SetVersion(int Version)
		{
			// Because of this reset, any version other than 5, 6 or 7 leaves no button checked.
			ResetYWVersion();

			switch (Version)
			{
				case 5:
					{
						modGlobals.SetState(optYW5, true);
						break;
						}
				case 6:
					{
						modGlobals.SetState(optYW6, true);
						break;	
					}
				case 7:
					{
						modGlobals.SetState(optYW7, true);
						break;
					}
			}

		}
		#endregion

		#region ResetYWVersion
		void ResetYWVersion()
		{
			modGlobals.SetState(optYW5, false);
			modGlobals.SetState(optYW6, false);
			modGlobals.SetState(optYW7, false);
		}
		#endregion

		#region FormToData
		/// <summary>
		/// Copies every control back onto the project, then saves it. Cancel never calls this, so
		/// no edits are kept.
		/// </summary>
		bool FormToData()
		{
			cProject.DescText = txtProjectDesc.StringValue;
			cProject.Title = txtTitle.StringValue;
			cProject.AuthorName = txtAuthorName.StringValue;
			cProject.AuthorBio = txtAuthorBio.StringValue;
			cProject.LatexHeaderFile = txtLatexHeaderFile.StringValue;
			cProject.Password = txtPassword.StringValue;

			try
			{
				for (int i = 0;i <= 4;i++)
				{
					cProject.set_DeadlineStartDate(i+1,DlStart[i].DateTime);
					// Writes deadlines 1 to 5 back in the same order DataToForm read them.
					cProject[i + 1] = DlEnd[i].DateTime;
				}
			}
			catch(Exception ex)
			{
				cLog.AddAction(ex,System.Reflection.MethodBase.GetCurrentMethod());
			}

			cProject.set_FieldTitle(1, txtField1.StringValue);
			cProject.set_FieldTitle(2, txtField2.StringValue);
			cProject.set_FieldTitle(3, txtField3.StringValue);
			cProject.set_FieldTitle(4, txtField4.StringValue);

			cProject.HtmlEncoding = cmbHtmlEncoding.StringValue;
			cProject.HtmlSceneDivider = cmbHtmlSceneDivider.StringValue;
			cProject.LatexSceneDivider = cmbLatexSceneDivider.StringValue;

			cProject.UsePassword = modGlobals.IsChecked(chkPassword);
			cProject.HtmlUnicode = modGlobals.IsChecked(chkHtmlUnicode);
			cProject.LatexSuppressChapterTitles = modGlobals.IsChecked(chkSuppressChapterTitles);
			cProject.LatexSingleQuotes = modGlobals.IsChecked(chkConvertDoubleQuotes);

			cProject.cFields.set_Str("AppendToEbookPath", txtAppendToEbookExportPath.StringValue);

			// Captured before any ChangeProjectVersion call so that a version change can be
			// detected afterwards.
			int LastVersion = cProject.LoadedProjectVersion;
			// Only 1 radio button should be set, but for a quick save and possibly
			// future altering version numbers we check them all
			if (modGlobals.IsChecked(optYW7) == true)
			{	
				cProject.ChangeProjectVersion(7);
			}
			if (modGlobals.IsChecked(optYW6) == true)
			{
				cProject.ChangeProjectVersion(6);	
			}	
			// Checked last, so if several buttons were somehow on, version 5 is the one applied.
			// For example, 7 and 5 both checked ends at 5.
			if (modGlobals.IsChecked(optYW5) == true)
			{	
				cProject.ChangeProjectVersion(5);
			}

			// When the version read back differs from LastVersion, a full CriticalSave runs.
			// Otherwise only QuickSave runs.
			if (cProject.LoadedProjectVersion != LastVersion)
			{
				// Since we do not really support re-versioning the project, save it all again.
				cProject.CriticalSave();
			}
			else
			{
				cProject.QuickSave();
			}

			return false;
		}

		#endregion
		#endregion

		#region AppKit events

		#region ViewDidAppear
		public override void ViewDidAppear()
		{
			base.ViewDidAppear();
		}
		#endregion
	

		#region ViewDidLoad
		public override void ViewDidLoad()
		{
			base.ViewDidLoad();

			// All three buttons share one handler, which tells them apart by Tag.
			optYW5.Activated += optYWVersion_Clicked;
			optYW6.Activated += optYWVersion_Clicked;
			optYW7.Activated += optYWVersion_Clicked;

			// Make a collection of the date time controls cause I hate indexes on separate arrays.
			DlStart = new clsDatePicker[]{dtpDL1Begin, dtpDL2Begin, dtpDL3Begin, dtpDL4Begin, dtpDL5Begin};
			DlEnd = new clsDatePicker[]{dtpDL1End, dtpDL2End, dtpDL3End, dtpDL4End, dtpDL5End};
		}
		#endregion

		/// <summary>
		/// Runs after both OK and Cancel close the window, so either path ends the modal loop.
		/// </summary>
		public override void ViewDidDisappear()
		{
			// Break out of the modal window
			NSApplication.SharedApplication.StopModal();
		}

		#endregion

	}
}
