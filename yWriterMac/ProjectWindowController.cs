using System;
using System.Collections.Generic;
using LibLorbeto;
using LibYW7;
using LibLorbetoMac;
using modGlobals = LibLorbetoMac.modGlobals;
using AppKit;  
using Foundation;
using ObjCRuntime;
using CoreGraphics;
using CoreAnimation;


namespace yWriterMac
{
	/// <summary>
	/// Window controller for one open project. It owns the project object and tracks every editor
	/// window opened for it, keyed by a record prefix plus the record ID.
	/// </summary>
	[Register("ProjectWindowController")]
	public class ProjectWindowController : AppKit.NSWindowController
	{


		#region Constants

		// Used with editor forms
		const string PrefixChar = "Char";
		/// <summary>
		/// Each prefix joined with an ID forms a collection key, e.g. PrefixScene and ID 12 give
		/// "Sc12". Prefixes must stay distinct so a character and a scene with the same ID never
		/// share a key.
		/// </summary>
		const string PrefixLoc = "Loc";
		const string PrefixItem = "Item";
		const string PrefixChapter = "Chapter";
		const string PrefixScene = "Sc";
		const string PrefixNote = "Note";



		#endregion



		#region Variables

		/// <summary>
		/// Open editor windows keyed as described above. A key that is present means a window for
		/// that record was opened and not yet removed, so a second request brings the existing one
		/// forward instead of opening a duplicate.
		/// </summary>
		private clsCollection<NSWindowController> colEditorForms = new clsCollection<NSWindowController>();

		/// <summary>
		/// Created in the constructor; every editor and export in this class reads and writes
		/// through it.
		/// </summary>
		public clsProject cProject;

		#endregion

		#region Ctor

		// Called when created from unmanaged code
		public ProjectWindowController(IntPtr handle) : base(handle)
		{
			try{

				// The project exists before any handler is attached, so the DoEdit and
				// FinishedEditing events can be wired up straight away.
				cProject = new clsProject();

				// hook on to DoEdit event
				cProject.DoEdit += cProject_DoEdit;
				// Editor windows left in the collection after editing finishes are removed through
				// this event.
				cProject.FinishedEditingEvent += cProject_FinishedEditing;


			}
			catch (Exception ex)
			{
				modGlobals.cLog.AddAction(ex,System.Reflection.MethodBase.GetCurrentMethod());
			}
		}
			
		#endregion


		/// <summary>
		/// A new scene is saved and opened only when an ID above zero comes back; zero means the
		/// add failed, and then nothing is saved or shown.
		/// </summary>
		public void  CreateNewScene(int BelongsToChID,
		                                    int InsertBeforeScID = 0, int InsertAfterScID = 0)
		{
			var chapter = cProject.get_ChapterByID (BelongsToChID);

			// get the ID of the scene that was added (or 0 if it failed)
			var newScID = modChapterScenes.CreateNewScene(cProject, chapter, InsertBeforeScID, InsertAfterScID);

			if (newScID > 0) {
				// Quick save only; no full backup is taken for each new scene.
				SaveProject (false);

				// go to the scene
				EditScene (newScID);
			}
		}




		/// <summary>
		/// Gets the number of open windows for editing
		/// </summary>
		/// <returns>The count.</returns>
		public int WindowCount()
		{
			return colEditorForms.Count();
		}

		/// <summary>
		/// Gets the content view controller. (note project invariably referred to
		/// as content)
		/// </summary>
		/// <value>The content controller.</value>
		public ViewController ContentController {

			get {

				// Returns null when the content view controller is not a ViewController.
				return base.Window.ContentViewController as ViewController;

			}
		}

		/// <summary>
		/// Raises DismissProject with the file path as sender, so the handler has to cast the
		/// sender to a string.
		/// </summary>
		public void DismissProjectDirectCall(string FileWithPath)
		{		
			// this is used when called from command line
			DismissProject.Invoke (FileWithPath, EventArgs.Empty);
		}

		public event EventHandler DismissProject;

	
		#region Routines




		/// <summary>
		/// Builds an in-memory project with one chapter, two scenes, a location, an item and two
		/// characters. Nothing is written to disk.
		/// </summary>
		public static clsProject NewSmallProjectAsXml()
		{
			// tests operation of clsProject XML creation by creating a minimal project and
			// returning the resulting XML

			clsProject cSimpleProject = new clsProject ();

			cSimpleProject.Title = "Title";
			cSimpleProject.AuthorName = "Author";

			int newChID, newScID;

			newChID = cSimpleProject.AddNewChapter ();

			newScID = cSimpleProject.AddNewScene (newChID);

			cSimpleProject.get_ChapterByID (newChID).Title = "Chapter1";
			cSimpleProject.get_ChapterByID (newChID).DescText = "Chapter1Desc";

			cSimpleProject.get_SceneByID (newScID).Title = "Scene1Title";
			cSimpleProject.get_SceneByID (newScID).DescText = "Scene1Desc";
			cSimpleProject.get_SceneByID (newScID).Markup = "Scene1Content";

			newScID = cSimpleProject.AddNewScene (newChID);
			cSimpleProject.get_SceneByID (newScID).Title = "Scene2Title";
			cSimpleProject.get_SceneByID (newScID).DescText = "Scene2Desc";
			cSimpleProject.get_SceneByID (newScID).Markup = "Scene2Content";

			cSimpleProject.AddNewLocation (false);
			cSimpleProject.AddNewItem (false);
			cSimpleProject.AddNewChar ();
			cSimpleProject.AddNewChar ();

			return cSimpleProject;

		}

		public bool CreateProject(string FileWithPath)
		{

			// The sample project and its XML are built here, but the result below depends only on
			// CreateEmptyProject.
			var p = NewSmallProjectAsXml ();

			var sp = p.EntireProjectAsXML ();

			return cProject.CreateEmptyProject(FileWithPath);
			 
		}

		/// <summary>
		/// Returns false without loading when a lock file exists. The project already open
		/// elsewhere is left alone.
		/// </summary>
		public bool LoadProject(string FileWithPath)
		{
			// load the specified project.
			// If the project has a lock on it it will display a message that
			// includesthe owner of the lock, which should have been sent as a parameter
			// to this app.

			if (cProject.ProjectIsLocked(FileWithPath))
			{
				modGlobals.MsgBox("There is an existing LOCK file for this " +
					"project, which means it\'s already open." +
					"To load this " +
					"project you will need to close it elsewhere first." +
					"OR you can try erasing the LOCK file manually before attempting " +
					"to open this project again.");
				return false;
			}

			var r = cProject.LoadProjV7(FileWithPath);

			// got to do a backup ASAP after opening a project
			// in case it goes corrupt and to force lock

			if (r == true) {
				// A full backup runs only after a successful load, so a bad load never overwrites
				// backups with a broken project.
				DoFullBackup ();
			}

			return r;

		}


		/// <summary>
		/// Sends a project edit request to the matching editor opener. Record types not listed here
		/// are ignored.
		/// </summary>
		void cProject_DoEdit(eRecord ToWhat, int ID)
		{
			

			switch (ToWhat) {

			case eRecord.eCharacter:
				{
					EditChar (ID);
					break;
				}
			case eRecord.eLocation:
				{
					EditLocation (ID);
					break;
				}
			case eRecord.eItem:
				{
					EditItem (ID);
					break;
				}
			case eRecord.eChapter:
				{
					EditChapter (ID);
					break;
				}
			case eRecord.eScene:
				{
					EditScene (ID);
					break;
				}
			}


		}

		#region EditorFormHandling


		/// <summary>
		/// Opens one character editor per ID, or brings the existing one to the front.
		/// </summary>
		private void EditChar(int ID)
		{
			try
			{

				// have we already opened this form?
				if  (colEditorForms.Contains (PrefixChar + ID.ToString ())) {

					var existingF = colEditorForms.get_ByKey (PrefixChar + ID.ToString ()) as EditCharacterWindowController;


					ShowAndBringToFront (existingF);

				} else {
				
				
					// The window is registered under its key before ShowWindow, so a repeat
					// request for the same ID finds it even if showing fails.
					var f = modGlobals.GetWindowController("frmEditCharacter","Editor") as EditCharacterWindowController;

					// Add this form to the collection of open forms
					colEditorForms.Add(f,PrefixChar + ID.ToString(), null, null);


					f.ShowWindow(this, cProject, ID);

				}



			}
			catch (Exception ex)
			{
				modGlobals.cLog.AddAction(ex,System.Reflection.MethodBase.GetCurrentMethod());
			}
		}

		private void EditItem(int ID)
		{
			try
			{

				// have we already opened this form?
				if  (colEditorForms.Contains(PrefixItem + ID.ToString())) {


					var existingF = colEditorForms.get_ByKey (PrefixItem + ID.ToString ()) as EditItemWindowController;


					ShowAndBringToFront (existingF);

				} else {

					var f = modGlobals.GetWindowController("frmEditItem","Editor") as EditItemWindowController;

					// Add this form to the collection of open forms
					colEditorForms.Add(f, PrefixItem + ID.ToString(), null, null);


					f.ShowWindow(this, cProject, ID);
				}


			}
			catch (Exception ex)
			{
				modGlobals.cLog.AddAction(ex,System.Reflection.MethodBase.GetCurrentMethod());
			}
		}

		private void EditLocation(int ID)
		{
			try
			{

				// have we already opened this form?
				if  (colEditorForms.Contains(PrefixLoc + ID.ToString()))
				{
					var existingF = colEditorForms.get_ByKey (PrefixLoc + ID.ToString ()) as EditLocationWindowController;


					ShowAndBringToFront (existingF);

				} else
				{
					var f = modGlobals.GetWindowController("frmEditLocation", "Editor") as EditLocationWindowController;

					// Add this form to the collection of open forms
					colEditorForms.Add(f, PrefixLoc + ID.ToString(), null, null);


					f.ShowWindow(this, cProject, ID);

				
				}


			}
			catch (Exception ex)
			{
				modGlobals.cLog.AddAction(ex,System.Reflection.MethodBase.GetCurrentMethod());
			}
		}



		/// <summary>
		/// Unlike the character, item and location editors, Init runs only for a new window and
		/// both paths share one ShowAndBringToFront call.
		/// </summary>
		private void EditChapter(int ID)
		{
			EditChapterWindowController f;
			try
			{



				// have we already opened this form?
				if  (colEditorForms.Contains(PrefixChapter + ID.ToString()))
				{

					f = colEditorForms.get_ByKey (PrefixChapter + ID.ToString ()) as EditChapterWindowController;


				} else
				{
					f = modGlobals.GetWindowController("frmEditChapter","Editor") as EditChapterWindowController;


					// Add this form to the collection of open forms
					colEditorForms.Add(f, PrefixChapter + ID.ToString(), null, null);


					f.Init(cProject, ID);

				}

				ShowAndBringToFront (f);

			}
			catch (Exception ex)
			{
				modGlobals.cLog.AddAction(ex,System.Reflection.MethodBase.GetCurrentMethod());
			}
		}

		/// <summary>
		/// Scene editors also subscribe to dismiss, switch and load events, because the scene a
		/// window shows can change after it is opened.
		/// </summary>
		private void EditScene(int ID)
		{

			EditorWindowController f;

			try
			{



				// have we already opened this form?
				if (colEditorForms.Contains(PrefixScene + ID.ToString()))
				{

					f = colEditorForms.get_ByKey(PrefixScene + ID.ToString()) as EditorWindowController;

				}
				else
				{

					f = modGlobals.GetWindowController("frmEditor","Editor") as EditorWindowController;
					// The handlers below go onto the content view controller and must be attached
					// before Init, so events raised while loading are not missed.
					var ef = f.ContentViewController as EditorViewController;

					// catch dismissevent
					ef.DismissEditor += DismissEditor;


					// create accept event
					ef.SwitchToOtherEditor += DisplaySceneEditor;
					ef.LoadedNewScene += LoadedNewScene;


					// Add this form to the collection of open forms
					colEditorForms.Add(f, PrefixScene + ID.ToString(), null, null);


					f.Init(cProject, ID);

				}

				ShowAndBringToFront (f);

			}
			catch (Exception ex)
			{
				modGlobals.cLog.AddAction(ex,System.Reflection.MethodBase.GetCurrentMethod());
			}

		}
			

		
		/// <summary>
		/// The sender's ToString must give the scene ID so that it rebuilds the same key used when
		/// the window was added.
		/// </summary>
		void DismissEditor(object sender, EventArgs e) {

			// this receives the event to dismiss an editor and remove it from the
			// collection
	
			var key = PrefixScene + sender.ToString ();

			Console.WriteLine("Dismissing editor window " + key);

			// find it & remove it

			if (colEditorForms.Contains(key)) {
				
				colEditorForms.Remove (key);

			}


		}










		void DisplaySceneEditor(object sender, EventArgs e) {

			// this receives the event to change the scene being edited

			try {

				int switchToScene;

				// The sender is expected to be a boxed int scene ID. Anything else throws and is
				// only logged.
				switchToScene = (int)sender;

				Console.WriteLine ("Displaying Scene " + switchToScene.ToString ());

				EditScene (switchToScene);

			} catch (Exception ex) {
				modGlobals.cLog.AddAction (ex, System.Reflection.MethodBase.GetCurrentMethod ());
			}

		}

		/// <summary>
		/// Re-keys an editor window after it has switched scenes. The sender holds the old scene ID
		/// and the window's GetScID gives the new one, e.g. "Sc4" is re-added as "Sc9".
		/// </summary>
		void LoadedNewScene(object sender, EventArgs e) {

				// called if a new scene has been loaded from the navigator form cbo
				// This scene is now in effect, so the colection must reflect it as the new
				// one.
				// Get scene ID to know which scene's ID was switched to.
				try {

				// create the scene ID key which is unique
					int oldScene;



				oldScene  = (int)sender;


					var key = (PrefixScene + oldScene.ToString());

					Console.WriteLine("Switching from scene " + key);

					// find it & remove it

					if (colEditorForms.Contains(key)) {
						var f = colEditorForms.get_ByKey(key) as EditorWindowController;

						// The old key is removed before the new one is added, so the window never
						// sits under two keys.
						colEditorForms.Remove(key);

					// Get ID of scene being edited
					int scid = f.GetScID;

					// Add it back with correct ID
					key = (PrefixScene + scid.ToString());

						Console.WriteLine("to scene " + key);

						colEditorForms.Add(f, key, null, null);

						
					// show and bring to front of screen
						ShowAndBringToFront(f);
					



						
					} else {
						Console.WriteLine (key + " not in collection, could not switch");
					}

				} catch (Exception ex) {
					modGlobals.cLog.AddAction (ex, System.Reflection.MethodBase.GetCurrentMethod ());

				}



		}
			

		/// <summary>
		/// DisplayIfNeeded redraws pending changes before the window is made key and ordered front.
		/// </summary>
		void ShowAndBringToFront (NSWindowController fEdit)
		{
			try {

				fEdit.Window.DisplayIfNeeded ();
				fEdit.Window.MakeKeyAndOrderFront (this);
				
			} catch (Exception ex) {
				modGlobals.cLog.AddAction (ex, System.Reflection.MethodBase.GetCurrentMethod ());

			}

		}


		#region FinishedEditing

		// editor forms that aren't open shouldn't still be in the collection.
		// This handler accepts an event from the project object
		// notifying that an item edited by one of its child objects is now
		// finished with. So here we will remove it from the collection.
		// IF the form for it isn't open it will remain in the collection
		// for the current project, wasting resources.



		void cProject_FinishedEditing(eRecord EditingWhat, int ID)
		{

			try {

				string prefix = "";


				switch (EditingWhat) {
				case eRecord.eCharacter:
				 {
						prefix = PrefixChar;
						break;
					}
				case eRecord.eItem:
					{
						prefix = PrefixItem;
						break;
					}
				case eRecord.eLocation:
					{
						prefix = PrefixLoc;
						break;
					}
				case eRecord.eChapter:
					{
						prefix = PrefixChapter;
						break;
					}
				case eRecord.eScene:
					{
						prefix = PrefixScene;
						break;
					}
				}

				// When the record type is unknown the prefix stays empty and the key is just the
				// ID.
				var key = prefix + ID.ToString();

				if (colEditorForms.Contains(key)) {
					// The controller is disposed before its key is removed; the key is only
					// dropped when it was present.
					colEditorForms.get_ByKey (key).Dispose();
					colEditorForms.Remove(key);

				}


			} catch (Exception ex) {

				modGlobals.cLog.AddAction (ex, System.Reflection.MethodBase.GetCurrentMethod ());

			}

		}

		#endregion


		public void CloseAllOtherWindows()
		{
			// close all windows that are in the editor forms collection
			try{
				// Windows are closed but their keys stay in the collection; removal depends on the
				// dismiss and finished-editing handlers.
				foreach (NSWindowController f in colEditorForms) {
				
					modGlobals.cLog.Add ("Closing " + f.Window.Title);
					f.Window.Close ();
				}
			}
			catch (Exception ex)
			{
				modGlobals.cLog.AddAction(ex,System.Reflection.MethodBase.GetCurrentMethod());

			}
		}

		#endregion

		#region ProjectButtons

		clsChapter SelectedChapter()
		{
			try {
				var p = ContentViewController as ProjectViewController;

				return p.CurrentChapter ();
			} catch (Exception ex) {
				modGlobals.cLog.AddAction (ex, System.Reflection.MethodBase.GetCurrentMethod ());

				// On failure an empty chapter is returned, so callers always get a chapter object
				// back.
				return new clsChapter ();
			}
		}

	

		public bool DoFullBackup()
		{
			try {
				modGlobals.cLog.Add ("Performing full backup");

				LibYW7.clsBackupProject cBackup = new LibYW7.clsBackupProject ();

				// Returns the backup result; false is also returned after any logged exception.
				return cBackup.BackupProject (cProject, modGlobals.cSettings.CurrentSettingsFile);
			} catch (Exception ex) {
				modGlobals.cLog.AddAction (ex, System.Reflection.MethodBase.GetCurrentMethod ());
			}

			return false;

		}

		[Action("FullBackup:")]
		public void FullBackup(NSObject sender)
		{
			DoFullBackup ();
		}


		#region Save

		[Action("SaveProject:")]
		public void mnuSaveProject(NSObject sender)
		{
			SaveProject(true);
		}
		/// <summary>
		/// A critical save also takes a full backup. A non-critical save writes the XML only.
		/// </summary>
		void SaveProject(bool CriticalSave)
		{


			modGlobals.cLog.Add("Saving " + cProject.FileWithPath);

			if (CriticalSave)
			{
				cProject.CriticalSave();


				DoFullBackup();
			}
			else
			{
				// just do the xml save, no other copies
				cProject.QuickSave();
			}
		}

		#endregion



		#region Export
		[Action("mnuExportToLatex:")]
		public void ExportToLatex(NSObject sender)
		{
			

			modGlobals.cLog.Add("Saving " + cProject.FileWithPath);
			// The project is saved before export so the exporter reads the current state from
			// disk.
			cProject.CriticalSave();

			clsPickOpts popts = new clsPickOpts();
			popts.EnableLatexSelect = true;



			// Pick chapter form
			var twc = modGlobals.GetWindowController ("frmPickChapters", "PickChapters") as PickChaptersWindowController;
			var tvc = twc.ContentViewController as PickChaptersViewController;
			// LoadView forces the outlets to load before Init fills them.
			tvc.LoadView ();

		    tvc.Init (this.cProject, popts);

			// Blocks until the picker ends its modal session; dialogResult is read only
			// afterwards.
			NSApplication.SharedApplication.RunModalForWindow (twc.Window);


			if (tvc.dialogResult == DialogResult.OK) {
				// user clicked save

				try
				{

					clsExportToLaTeX cLaTeX = new clsExportToLaTeX ();
				

					string file = cLaTeX.Export (cProject, popts);

					// An empty path from the exporter means the export failed.
					if (file.Length > 0) {

						// Open folder and also the file

						var p = modGlobals.cFile.PathOnly (file);

						modGlobals.cFile.RunFile (p);

						modGlobals.cFile.RunFile (file);

					} else {

						modGlobals.MsgBox ("There was an error creating the export file.");
					}

				}
				catch (Exception ex)
				{
					modGlobals.MsgBox(ex.Message);
				}
			}
		}

		[Action("mnuExportToEbook:")]
		public void ExportToEbook(NSObject sender)
		{


			modGlobals.cLog.Add("Saving " + cProject.FileWithPath);
			cProject.CriticalSave();

			clsPickOpts popts = new clsPickOpts();
			popts.EnableAllPresets = true;

			popts.EnableLatexSelect = false;
			popts.EnableMobiEpubSelect = true;



			// Pick chapter form
			var twc = modGlobals.GetWindowController ("frmPickChapters", "PickChapters") as PickChaptersWindowController;
			var tvc = twc.ContentViewController as PickChaptersViewController;
				tvc.LoadView ();
			tvc.Init (cProject, popts);

			NSApplication.SharedApplication.RunModalForWindow (twc.Window);

			if (tvc.dialogResult == DialogResult.OK) {
				// user clicked save

				try {
					clsExportToEbook cEbook = new clsExportToEbook ();

					// get export settings


					var Settings = new clsEbookExportSettings ();

					// Copies the options chosen in the picker into the ebook export settings.
					popts.ApplySettings (cProject, Settings);


					cEbook.RunBat += EbookBatchRunner;

					cEbook.ExportToEbook (cProject, Settings, popts, cLocalVar.DATAPATH);
				} catch (Exception ex) {
					modGlobals.MsgBox (ex.Message);
				}
			}

		}




		void EbookBatchRunner (string BatToRun)
		{
			// Runs the generated script with /bin/sh in the data folder.
			modGlobals.cFile.RunFile ("/bin/sh", cLocalVar.DATAPATH, BatToRun);
		}
		#endregion

		#region WordCount
		[Action("mnuForceWordcount:")]
		public void ForceWordCount(NSObject sender)
		{
			var p = ContentViewController as ProjectViewController;

			p.ForceWordCount();

		}

		[Action("DailyWordCountTarget:")]
		public void DailyWordCountTarget(NSObject sender)
		{
			var wd = modGlobals.GetWindowController("WordTarget") as WordTargetWindowController;

			var wvc = wd.ContentViewController as WordTargetViewController;
				wvc.LoadView ();

			wvc.Init(cProject);

			NSApplication.SharedApplication.RunModalForWindow(wd.Window);
		}
		[Action("mnuWordUsageCount:")]
		public void WordUsageCount(NSObject sender)
		{
			var wf = modGlobals.GetWindowController("WordUsage");

		
			var wvc = wf.ContentViewController as WordUsageViewController;

			var l = modWordUsageCount.ShowWordUsageCount(cProject);

			wvc.FillForm(l, false);

			NSApplication.SharedApplication.RunModalForWindow(wf.Window);

		}
		#endregion


		#region Misc

		[Action("mnuExportToText:")]
		public void ExportToText(NSObject sender)
		{
			// A file name is requested before the two questions; a cancelled panel ends the export.
			string s = cFileSel.GetNewFilename(new string[]{"txt"});
			if (s.Length == 0) return;

			bool summaries = false;

			if (modGlobals.MsgBox("Save summaries to file as well?", "Export to text", MsgBoxStyle.YesNo) == MsgBoxResult.Yes) {
				summaries = true;

			}

			bool incUnused = false;
			if (modGlobals.MsgBox("Include unused chapters and scenes?", "Export to text", MsgBoxStyle.YesNo) == MsgBoxResult.Yes) {
				incUnused = true;

			}


			clsExportToText cTxt = new clsExportToText ();

			cTxt.ExportToText (cProject, s, summaries, incUnused);
		}


		[Action("mnuExportToRTF:")]
		public void ExportToRTF(NSObject sender)
		{
			modGlobals.cLog.Add("Saving " + cProject.FileWithPath);
			cProject.CriticalSave();



			clsPickOpts popts = new clsPickOpts();

			popts.EnableSceneSummaries = true;
			popts.EnableComments = true;
			popts.EnableAllPresets = true;

			popts.EnableMobiEpubSelect = false;
			popts.EnableLatexSelect = false;


			var twc = modGlobals.GetWindowController ("frmPickChapters", "PickChapters") as PickChaptersWindowController;
			var tvc = twc.ContentViewController as PickChaptersViewController;
				tvc.LoadView ();

			tvc.Init(cProject, popts);


		
			NSApplication.SharedApplication.RunModalForWindow (twc.Window);



			if (tvc.dialogResult == DialogResult.OK) {
				// user clicked OK
				// ask for a filename to save it as

				var s = cFileSel.GetNewFilename (new string[]{ "rtf" });

				// An empty name means the file dialog was cancelled, and then nothing is exported.
				if (s.Length > 0) {

					popts.ExportFilename = s;
					// Writes to one file, not one file per chapter.
					popts.ByChapter = false;

					clsExportToRTFNew cr = new clsExportToRTFNew ();
					cr.ExportToRTF (cProject, popts);
				}
				

			}
				


		}

		#endregion
	


		#region Variables
		[Action("mnuEditProjectVar:")]
		public void EditProjectVariables(NSMenuItem item)
		{

			var w = modGlobals.GetWindowController ("frmVariables") as VariablesWindowController;
			var vc = w.ContentViewController as VariablesViewController;

			vc.Init (cProject.cVars, "Project Variables");

			NSApplication.SharedApplication.RunModalForWindow (w.Window);
			// Saves and takes a full backup whether or not anything was changed.
			SaveProject (true);
		}



		#endregion

		#region NewEntries

		[Action("AddMultipleChapters:")]
		public void AddMultipleChapters(NSObject sender)
		{
			var s = modGlobals.InputBox("How many to add?", "Add multiple chapters", "5");



			try
			{
				if (s.Length > 0)
				{
					// Convert.ToInt16 throws on non-numeric text or values outside short range;
					// the catch logs it and shows the message.
					var newChaps = Convert.ToInt16(s);

					// Allowed range is 1 to 30 inclusive.
					if (newChaps > 0 && newChaps <= 30)
					{
						cProject.AddMultipleChaptersToProject(newChaps);
					}
					else
					{
						modGlobals.MsgBox("You can only add 1 to 30 chapters at a time.");
					}
				}

			}
			catch (Exception ex)
			{

				modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod());
				modGlobals.MsgBox(ex.Message);
			}


		}

	

	

		[Action("ShowInFinder:")]
		public void ShowInFinder(NSObject sender)
	 {
			// show file in Finder (MacOS x)
			try
			{
				var folder = modGlobals.cFile.PathOnly(cProject.FileWithPath);
				// Spaces are escaped before the path is passed as a command argument to open.
				folder = folder.Replace(" ", "\\ ");

				modGlobals.cFile.RunFile("/usr/bin/open", folder, "-R");

			}
			catch (Exception ex)
			{
				modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod());
			}

		}
		#endregion




	
		#region NewItem


		/// <summary>
		/// Adds a new character to the project.
		/// </summary>
		/// <param name="sender">Sender.</param>
		[Action("AddNewCharacter:")]
		public void AddNewCharacter (NSObject sender)
		{
			try
			{

				var newchar = cProject.AddNewChar();

				cProject.EditChar(newchar);
			}
			catch (Exception ex)
			{
				modGlobals.cLog.AddAction(ex,System.Reflection.MethodBase.GetCurrentMethod());

			}
		}

		[Action("AddNewLocation:")]
		public void AddNewLocation(NSObject sender)
		{
			try
			{

				var newLoc = cProject.AddNewLocation(false);

				cProject.EditLoc(newLoc);

			}
			catch (Exception ex)
			{
				modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod());

			}

		}

		[Action("AddNewItem:")]
		public void AddNewItem(NSObject sender)
		{
			try
			{

				var newItem = cProject.AddNewItem(false);

				cProject.EditItem(newItem);

			}
			catch (Exception ex)
			{
				modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod());

			}

		}

		[Action("AddNewChapter:")]
		public void AddNewChapter(NSObject sender)
		{
			try
			{


				var newChapID = cProject.AddNewChapter();

				cProject.EditChapter(newChapID);


			}
			catch (Exception ex)
			{
				modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod());
			}
		}

		[Action("AddNewScene:")]
		public void AddNewScene(NSObject sender)
		{
			//creates new scene, using where left off in project

			try
			{

				// get last selected chapter
				var selCh = SelectedChapter().ID;



				var addedScID = cProject.AddNewScene(selCh);

				// go to the scene
				EditScene(addedScID);

			}
			catch (Exception ex)
			{
				modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod());
			}
		}
		#endregion

		#region CharLocItems

		[Action("ViewEditCharacters:")]
		public void ViewEditCharacters(NSObject sender)
		{
			
			try
			{
			
				cProject.ShowCharLocItemList(eRecord.eCharacter);
			}
			catch (Exception ex)
			{

				modGlobals.cLog.AddAction(ex,System.Reflection.MethodBase.GetCurrentMethod());

			}
		}

		[Action("ViewEditLocations:")]
		public void ViewEditLocations(NSObject sender)
		{
			try
			{
				cProject.ShowCharLocItemList(eRecord.eLocation);
			}
			catch (Exception ex)
			{

				modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod());
			}
		}

		[Action("ViewEditItems:")]
		public void ViewEditItems(NSObject sender)
		{
			try
			{
				cProject.ShowCharLocItemList(eRecord.eItem);
			}
			catch (Exception ex)
			{

				modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod());
			}

		}



		#endregion

		#region EditorForm

		public void mnuProjectSettings_Clicked(NSObject sender)
		{
			// shared application run modal for window

			var settingsWindow = modGlobals.GetWindowController("frmProjectSettings","ProjectSettingsWindow") as ProjectSettingsWindowController;

			NSApplication.SharedApplication.RunModalForWindow (settingsWindow.Window);

			// changes may have been made. Shouldn't assume.
			cProject.QuickSave ();
		}










		#endregion

		#endregion

		#endregion
	}

	/// <summary>
	/// Combo box data source over project variables. The variable list is 1-based and the combo box
	/// is 0-based.
	/// </summary>
	public class VariablesComboDataSource : NSComboBoxDataSource
	{
		clsVars cVars;

		public VariablesComboDataSource (clsVars VarClass)
		{
			cVars = VarClass;
		}


		public override string CompletedString (NSComboBox comboBox, string uncompletedString)
		{
			return base.CompletedString (comboBox, uncompletedString);
		}

		public override nint IndexOfItem (NSComboBox comboBox, string value)
		{

			// Walks indexes 1 to Count and returns the 0-based position of the first match, or -1
			// when there is none.
			for (int i = 1; i <= cVars.colVars.Count (); i++) {
			

				if (cVars.get_ByIndex (i).Title == value) {
					return i - 1;
				}
			}

			return -1;
		}

		public override nint ItemCount (NSComboBox comboBox)
		{
			return cVars.Count;

		}
		public override NSObject ObjectValueForItem (NSComboBox comboBox, nint index)
		{

			// Turns the combo box's 0-based index into the list's 1-based index, e.g. 0 becomes 1.
			int i = (int)index + 1;

			return NSObject.FromObject (cVars.get_ByIndex (i).Title);
		}
	}
}
