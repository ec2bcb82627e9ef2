/*
 * Acts as the application delegate for the macOS yWriter app: it sets up the data folder, log,
 * settings and global variables at launch, and answers the File, Help and settings menu actions.
 * Every way of opening a project, whether New, Open, import, the wizard, a Finder open request or
 * reopening the last project at startup, ends in CreateOrLoadOrDisplayProject. That method keeps
 * one window controller per file name in colProjects. A one-shot timer checks for a newer version
 * a few seconds after launch. The result is stored in mvarUpdateStatus and pushed to the splash
 * view and to every open project window. SplashViewController shows that status along with the
 * version and registration details, and SplashWindowController forwards status messages to it.
 */
using AppKit;
using Foundation;
using System;
using System.Reflection;
using System.Timers;
using LibLorbeto;
using LibLorbeto.SJFile;
using LibLorbetoMac;
using static LibLorbetoMac.cFileSel;
using static LibLorbetoMac.cSubs;
using static LibLorbetoMac.modGlobals;
using LibYW7;
using static LibYW7.modGlobals;
using LibYW7.YW7Const;
using System.Text;
using System.Collections.Generic;
using System.IO;
using LibLorbeto.RTB;
using static LibLorbetoMac.Register;
using LibLorbeto.Crypto;
using LibLorbeto.Updater;
using LibLorbeto.Settings;
using CoreGraphics;

namespace yWriterMac
{
    /// <summary>
    /// Receives launch, open-file and terminate callbacks from AppKit, along with the menu actions
    /// bound by selector name. It owns the collection of open project windows and the splash
    /// controllers.
    /// </summary>
    [Register("AppDelegate")]
    public class AppDelegate : NSApplicationDelegate
    {

        /// <summary>
        /// Taken from the main window's controller in DidFinishLaunching. If that lookup fails,
        /// these stay null, and the later calls that use them are wrapped in try blocks.
        /// </summary>
        private SplashWindowController SplashWindow;
        private SplashViewController SplashView;
        /// <summary>
        /// Open project windows, keyed by the exact file name string given to
        /// CreateOrLoadOrDisplayProject. DismissProjectHandler removes entries, and
        /// ApplicationShouldTerminate checks the count.
        /// </summary>
        private clsCollection<ProjectWindowController> colProjects = new clsCollection<ProjectWindowController>();
        /// <summary>
        /// Stays empty until the first update check finishes. Windows opened before then get the
        /// empty string as their status.
        /// </summary>
        private string mvarUpdateStatus = "";
        /// <summary>
        /// A System.Timers.Timer raises Elapsed on a worker thread, so its handler has to marshal
        /// back to the main thread before it touches any views.
        /// </summary>
        private Timer UpdateTimer = new Timer();

        public AppDelegate()
        {
        }

        /// <summary>
        /// Displays box for user to use to import work-in-progress into a new yWriter project
        /// </summary>
        /// <param name="item"></param>
        [Action("mnuImportWIP:")]
        public void mnuImportWIP(NSMenuItem item)
        {
            // Any exception in the import path is logged and shown to the user, so a failure never
            // escapes the menu action.
            try
            {
                ImportWIPWindowController Controller = GetWindowController("ImportWIP") as ImportWIPWindowController;
                ImportWIPViewController ViewController = Controller.ContentViewController as ImportWIPViewController;
                // Blocks until the import window ends the modal session. The view controller's
                // dialogResult and fields are read only after this call returns.
                NSApplication.SharedApplication.RunModalForWindow(Controller.Window);
                if (ViewController.dialogResult != DialogResult.OK)
                {
                    return;
                }

                string filename = ViewController.SelectedFile;
                string chapterheading = ViewController.ChapterHeading;

                // Both the file and the chapter heading text are required. The heading is what the
                // importer splits the file into chapters on.
                if (filename.Length == 0 || chapterheading.Length == 0)
                {
                    MsgBox("You need to supply a filename and specify the chapter heading.");
                    return;
                }

                clsImportWorkInProgress ImportWIP = new clsImportWorkInProgress();
                clsProject Project = new clsProject();

                // The imported project is set to format version 7 before it is filled, to match
                // the .yw7 file name built below.
                Project.ChangeProjectVersion(7);
                // Asks the user for the folder that will hold the new project. An empty result
                // means the user cancelled, and that is checked below before anything is imported.
                string folder = GetFolder("", "", true);
                // The project takes the imported file's name: folder "F" and file "T.rtf" give "F/T.yw7".
                Project.Title = Path.GetFileNameWithoutExtension(filename);
                string newproject = GetYw7FileNameFromDirectory(folder, Project.Title);

                if (folder.Length == 0)
                {
                    MsgBox("Import cancelled - no project file given.");
                    return;
                }

                // The importer fills Project in place. A false return leaves nothing saved, so no
                // project file is written for a failed import.
                if (!ImportWIP.ImportWorkInProgress(Project, filename, chapterheading))
                {
                    MsgBox("Import failed - no '" + chapterheading + "' headings found in the file, or it could not be converted (the log has the details).");
                    return;
                }

                // Saves the filled project to disk and then clears the in-memory copy. The window
                // opened next reads the project back from the saved file instead of reusing this
                // object.
                Project.FileWithPath = newproject;
                Project.CriticalSave();
                Project.Clear(true, true);

                // Opens the file that was just saved (CreateNew is false), so it goes through the
                // same load path as File > Open.
                CreateOrLoadOrDisplayProject(newproject, false);
            }
            catch (Exception ex)
            { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); MsgBox(ex.Message); }
        }

        /// <summary>
        /// Creates a new offline project
        /// </summary>
        /// <param name="item"></param>
        [Action("mnuNewProjectWizard:")]
        public void NewProjectWizard(NSMenuItem item)
        {
            // The wizard is modal. The new file name, author and title are read from its view
            // controller only after it closes with OK.
            NSWindowController Controller = GetWindowController("ProjectWizard");
            ProjectWizardViewController ViewController = Controller.ContentViewController as ProjectWizardViewController;

            NSApplication.SharedApplication.RunModalForWindow(Controller.Window);

            if (ViewController.dialogResult == DialogResult.OK)
            {
                string newProject = ViewController.NewProjectFilename;
                // Stops the wizard from overwriting a project already on disk.
                if (cFile.FileExists(newProject))
                {
                    MsgBox("Project already exists.");
                    return;
                }

                // The new project starts from the sample project's contents. Only the author,
                // title and path are replaced before the first save.
                clsProject Project = SampleProject();
                Project.AuthorName = ViewController.AuthorName;
                Project.Title = ViewController.ProjectTitle;
                Project.FileWithPath = newProject;

                // The file has to be saved before it is opened, because
                // CreateOrLoadOrDisplayProject loads projects from disk. The hint appears only
                // when that load succeeds.
                if (Project.CriticalSave() == true)
                {
                    if (CreateOrLoadOrDisplayProject(newProject, false))
                    {
                        MsgBox("Hint: start by adding one or more chapters, then add scenes to those chapters.");
                    }
                }
                else
                {
                    MsgBox("Unable to save new project.");
                }
            }
        }

        /// <summary>
        /// Display yWriter settings
        /// </summary>
        /// <param name="item"></param>
        [Action("mnuSettings:")]
        public void yWriterSettings(NSMenuItem item)
        {
            // Runs the settings window modally. The two path globals are refreshed only if it
            // closes with OK.
            NSWindowController Controller = GetWindowController("frmSettings");
            SettingsViewController ViewController = Controller.ContentViewController as SettingsViewController;

            NSApplication.SharedApplication.RunModalForWindow(Controller.Window);

            // Copies the stored include and ebook export paths into the LibYW7 globals, the same
            // way DidFinishLaunching does, so library code that reads the globals sees the current
            // settings.
            if (ViewController.dialogResult == DialogResult.OK)
            {
                LibYW7.modGlobals.INCLUDES_PATH = cSettings.sGet("IncludesPath", "");
                LibYW7.modGlobals.EBOOK_EXPORT_PATH = cSettings.sGet("EbookExportPath", "");
            }
        }

        /// <summary>
        /// Display yWriter global variables
        /// </summary>
        /// <param name="item"></param>
        [Action("mnuEditGlobalVar:")]
        public void EditGlobalVar(NSMenuItem item)
        {
            // Edits the shared cVarsGlobal collection directly in a modal variables window titled
            // "Global Variables".
            VariablesWindowController Controller = GetWindowController("frmVariables") as VariablesWindowController;
            VariablesViewController ViewController = Controller.ContentViewController as VariablesViewController;

            ViewController.Init(cVarsGlobal, "Global Variables");
            NSApplication.SharedApplication.RunModalForWindow(Controller.Window);

            // Runs however the window was closed. The whole collection is serialised to XML and
            // written over GLOBALS_FILE, which DidFinishLaunching reads back at the next start.
            StringBuilder sXML = new StringBuilder();
            cVarsGlobal.WriteXML(ref sXML);
            cFile.WriteTextFile(GLOBALS_FILE, sXML.ToString(), false);
        }

        /// <summary>
        /// Called by AppKit to decide whether a menu item is enabled. result is true on both paths,
        /// so every item it is asked about stays enabled, tagged or not.
        /// </summary>
        [Action("validateMenuItem:")]
        public bool ValidateMenuItem(NSMenuItem item)
        {
            bool result = true;
            if (item.Tag == 1)
            {
                result = true;
            }
            return result;
        }


        /// <summary>
        /// The startup steps run in order: log and data folder, settings paths, settings, global
        /// variables, splash window, first-run warning, optional reopening of the last project, and
        /// then the update timer. Most steps have their own try block, so one failing step does not
        /// stop the ones after it.
        /// </summary>
        public override void DidFinishLaunching(NSNotification notification)
        {
            try
            {
                // The data folder is the user's local application data folder plus the program
                // name, for example "L" and "N" give "L/N". The log file inside it is set before
                // anything is logged, so the first events go to that file.
                cLocalVar.DATAPATH = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                cLocalVar.DATAPATH = Path.Combine(cLocalVar.DATAPATH, cLocalVar.strProgramName);
                cLocalVar.LogFileName = Path.Combine(cLocalVar.DATAPATH, "Log.txt");
                cLog.OverrideLogFilename(cLocalVar.LogFileName);
                cLog.LogEvent("Program Startup", true);

                // The folder is created before the buffered log actions are flushed, because the
                // log file lives inside it.
                try
                {
                    cFile.MkMissingDir(cLocalVar.DATAPATH);
                    cLog.WriteActionsToLog();
                }
                catch (Exception ex)
                { MsgBox(ex.Message); }


            }
            catch (Exception ex)
            { MsgBox(ex.Message); }

            cLog.Add("yWriter Mac starting");

            string DataPath = cLocalVar.DATAPATH;
            // The settings, global-variable and mail-server files all sit in the data folder that
            // was just created.
            cLocalVar.SETTINGSFILE = Path.Combine(DataPath, "yWriterMac.ini");
            LibYW7.modGlobals.GLOBALS_FILE = Path.Combine(DataPath, "GlobalVars.XML");
            LibYW7.modGlobals.SERVERS_FILE = Path.Combine(DataPath, "MailServers.ini");

            try
            {
                cLog.Add("Loading settings");
                cSettings.LoadSettings(cLocalVar.SETTINGSFILE);
                // The editor font falls back to Palatino at 14 points when the settings have no
                // value for it.
                cLocalVar.CurrentFont = new Font(cSettings.sGet("DefaultEditorFont", "Palatino"), cSettings.sGet("DefaultEditorFontSize", 14f));
                LibYW7.modGlobals.INCLUDES_PATH = cSettings.sGet("IncludesPath", "");
                LibYW7.modGlobals.EBOOK_EXPORT_PATH = cSettings.sGet("EbookExportPath", "");
            }
            catch (Exception ex)
            {
                cLog.AddAction(ex, MethodBase.GetCurrentMethod());
                try
                { cLog.WriteActionsToLog(); }
                catch (Exception ex2)
                { MsgBox(ex2.Message); }
            }
            cLog.Add("Settings Loaded");

            try
            {
                string buffer = "";
                // Reads the global variables XML into buffer and builds cVarsGlobal from it. A
                // missing or unreadable file is only logged, so startup carries on without global
                // variables.
                cFile.ReadTextAuto(LibYW7.modGlobals.GLOBALS_FILE, ref buffer, false);
                cVarsGlobal.CreateFromXML(buffer);
            }
            catch (Exception ex)
            { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); }

            try
            { cLog.WriteActionsToLog(); }
            catch (Exception ex)
            { MsgBox(ex.Message); }

            try
            {
                // Expects the splash window to be the application's main window at launch. Its
                // controllers are cached so the update timer and the project-loading code can
                // reach them later.
                SplashWindow = NSApplication.SharedApplication.MainWindow.WindowController as SplashWindowController;
                SplashView = (SplashWindow.ContentViewController as SplashViewController);

                SplashWindow.LoadWindow();
            }
            catch (Exception ex)
            { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); }

            cLog.Add("Appdelegate Finished launching");

            cLog.Add("Displaying Alpha warning msgbox");
            try
            {
                // Shows the warning once per settings file. The flag is set right after the
                // message box and is saved with the rest of the settings when the app quits.
                if (cSettings.sGet("MacAlphaWarningShown", false) == false)
                {
                    MsgBox("DEBUG COMPILE! This is an early alpha-test release. Please don't use it for serious work.", "Warning!");
                    cSettings.sSet("MacAlphaWarningShown", true);
                }
            }
            catch (Exception ex)
            {
                cLog.AddAction(ex, MethodBase.GetCurrentMethod());
                try
                { cLog.WriteActionsToLog(); }
                catch (Exception ex2)
                { MsgBox(ex2.Message); }
            }

            cLog.Add("yWriter has finished loading");
            // The menu checkmark reflects the stored LoadPreviousOnStartup value. mnuLoadOnStartup
            // toggles both of them later.
            bool blLoadPrevious = cSettings.sGet("LoadPreviousOnStartup", false);

            if (blLoadPrevious)
            {
                mnuLoadPrevious.State = NSCellStateValue.On;
            }
            else
            {
                mnuLoadPrevious.State = NSCellStateValue.Off;
            }

            // Reopens MostRecentProject only when the option is on and the file still exists.
            // CreateOrLoadOrDisplayProject keeps MostRecentProject up to date.
            if (blLoadPrevious == true)
            {
                string MostRecentProject = cSettings.sGet("MostRecentProject", "");
                if (MostRecentProject.Length > 0)
                {
                    if (cFile.FileExists(MostRecentProject))
                    {
                        CreateOrLoadOrDisplayProject(MostRecentProject, false);
                    }
                }
            }

            // Starts the update check 3000 ms after launch, off the startup path.
            UpdateTimer.Interval = 3000;
            UpdateTimer.Elapsed += UpdateTimer_Elapsed;
            UpdateTimer.Start();
        }

        /// <summary>
        /// Runs on a timer thread. All of the work is queued onto the main thread, because it
        /// updates views and may run the updater.
        /// </summary>
        private void UpdateTimer_Elapsed(object Sender, EventArgs e)
        {
            BeginInvokeOnMainThread(delegate ()
            {
                // Stopping the timer on the first tick makes the check a one-time event for each
                // launch.
                UpdateTimer.Stop();
                try
                {
                    // SuppressForm true runs the check quietly without the updater window. Any
                    // exception inside CheckForUpdate counts as "latest version".
                    if (CheckForUpdate(true, false))
                    {
                        mvarUpdateStatus = "A new version is available!";
                    }
                    else
                    {
                        mvarUpdateStatus = "You are using the latest version";
                    }

                    try
                    {
                        SplashView.UpdateStatus(mvarUpdateStatus);
                    }
                    catch (Exception ex)
                    { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); }

                    // Sends the same status to every project window that is already open. Windows
                    // opened later get it from CreateOrLoadOrDisplayProject.
                    foreach (ProjectWindowController Controller in colProjects)
                    {
                        ProjectViewController ViewController = Controller.ContentViewController as ProjectViewController;
                        ViewController.UpdateStatus(mvarUpdateStatus);
                    }
                }
                catch (Exception ex)
                { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); }
            });
        }

        /// <summary>
        /// Displays the file-save dialog for "File > New"
        /// </summary>
        /// <param name="sender"></param>
        [Export("newDocument:")]
        public void NewDialog(NSObject sender)
        {
            // An empty file name means the save panel was cancelled, and then nothing is created.
            string filename = GetNewFilename(modYW7Const.yWriterFileTypes);
            if (filename.Length > 0)
            {
                // CreateNew is true here because the save dialog named a file that should not
                // exist yet. The project is saved as .yw7 whichever extension the panel gave.
                CreateOrLoadOrDisplayProject(Path.ChangeExtension(filename, ".yw7"), true);
            }
        }

        /// <summary>
        /// Flips the menu checkmark and the stored setting together, so DidFinishLaunching sees the
        /// same state at the next launch.
        /// </summary>
        [Action("mnuLoadOnStartup:")]
        public void mnuLoadOnStartup(NSMenuItem item)
        {
            if (mnuLoadPrevious.State == NSCellStateValue.On)
            {
                mnuLoadPrevious.State = NSCellStateValue.Off;
                cSettings.sSet("LoadPreviousOnStartup", false);
            }
            else
            {
                mnuLoadPrevious.State = NSCellStateValue.On;
                cSettings.sSet("LoadPreviousOnStartup", true);
            }
        }


        /// <summary>
        /// Displays the "File > Open" dialog and subsequently creates or loads the project
        /// </summary>
        /// <param name="sender"></param>
        [Export("openDocument:")]
        public void OpenDialog(NSObject sender)
        {
            cLog.AddAction("opendialog");
            // Projects are opened by folder: the user picks a folder, and the single .yw7 file
            // inside it is the project loaded.
            string folder = GetFolder("", "", false);
            if (folder.Length > 0)
            {
                List<string> types = new List<string> { ".yw7" };
                // An empty result covers both a folder with no .yw7 file and one in which no
                // single file was found. Both cases lead to the same message.
                string filename = FindSoleFileWithExtensionInFolder(folder, types);
                cLog.AddAction("yw7filename " + filename);
                if (filename.Length > 0)
                {
                    CreateOrLoadOrDisplayProject(filename, false);
                }
                else
                {
                    MsgBox("Failed to find yw7 file in folder: " + folder);
                }
            }
        }

        private string GetYw7FileNameFromDirectory(string directory, string title)
        {
            // "D" and "T" give "D/T.yw7".
            return Path.Combine(directory, title + ".yw7");
        }

        [Export("mnuViewLogFile:")]
        public void mnuViewLogFile_Clicked(NSMenuItem sender)
        {
            try
            {
                LogViewerWindowController Controller = GetWindowController("LogViewer") as LogViewerWindowController;
                NSApplication.SharedApplication.RunModalForWindow(Controller.Window);
            }
            catch (Exception ex)
            { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); }
        }

        /// <summary>
        /// Returns whether a newer version exists. SuppressForm chooses between the visible updater
        /// window and a silent check. Beta chooses the beta links and package name. Any exception
        /// is logged and gives false.
        /// </summary>
        public bool CheckForUpdate(bool SuppressForm, bool Beta)
        {
            bool result;

            try
            {
                string VersionLink = cWWW.GenVersionLink(cLocalVar.strProgramName, Beta);
                string DetailsLink = cWWW.GenDetailsLink(cLocalVar.strProgramName, Beta);
                string Filename = "";
                // Picks the download name from the program name, for example "N" gives "NBeta.zip"
                // for beta and "N.pkg" otherwise.
                if (Beta)
                { Filename = cLocalVar.strProgramName + "Beta.zip"; }
                else
                { Filename = cLocalVar.strProgramName + ".pkg"; }

                // The visible path shows the updater window first and then lets its controller run
                // the check, so the user sees the progress and result there.
                if (!SuppressForm)
                {
                    frmUpdaterWindowController Controller = GetWindowController("frmUpdater") as frmUpdaterWindowController;
                    Controller.ShowWindow(this);
                    result = Controller.CheckForUpdate(SuppressForm, VersionLink, DetailsLink, Filename, cLocalVar.DATAPATH, AppVersion(), cLocalVar.strProgramName);
                }
                else
                {
                    // The silent path uses the library updater directly and shows no window.
                    clsUpdater cUpdater = new clsUpdater();
                    result = cUpdater.NewVersionAvailable(SuppressForm, VersionLink, DetailsLink, Filename, cLocalVar.DATAPATH, AppVersion(), cLocalVar.strProgramName);
                }
            }
            catch (Exception ex)
            { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); result = false; }
            return result;

        }

        /// <summary>
        /// Called by AppKit when a file is opened from Finder, the Dock or the recent-documents
        /// list. The bool returned by CreateOrLoadOrDisplayProject is not used here, because that
        /// method shows its own message when a load fails.
        /// </summary>
        public override bool OpenFile(NSApplication sender, string filename)
        {
            try
            {
                CreateOrLoadOrDisplayProject(filename, false);
                return true;
            }
            catch (Exception ex)
            {
                cLog.AddAction(ex, MethodBase.GetCurrentMethod());
                return false;
            }
        }

        /// <summary>
        /// sender is the Filename string captured when the window was registered, so ToString()
        /// gives the same key that colProjects.Add used.
        /// </summary>
        private void DismissProjectHandler(object sender, System.EventArgs e)
        {
            try
            {
                // Projects are keyed by the Filename used in colProjects.Add, which is the sender
                // here; the project's own path changes when a version change saves it as .yw6 or .yw5.
                string Key = sender.ToString();
                if (colProjects.Contains(Key))
                {
                    colProjects.Remove(Key);
                }
            }
            catch (Exception ex)
            {
                cLog.AddAction(ex, MethodBase.GetCurrentMethod());
            }
        }

        /// <summary>
        /// Brings an already open project to the front, or else builds a new project window,
        /// creates or loads the file in it, and registers it. Returns true when a window is showing
        /// the project. On failure it shows a message, and every exception is caught, logged and
        /// returned as false.
        /// </summary>
        private bool CreateOrLoadOrDisplayProject(string Filename, bool CreateNew)
        {
            try
            {
                // Do we have a copy of this already?
                if (colProjects.Contains(Filename))
                {
                    // The lookup matches the exact string key, so two different spellings of the
                    // same path would open two windows.
                    ProjectWindowController Controller = colProjects.get_ByKey(Filename);
                    Controller.Window.MakeKeyAndOrderFront(this);
                    return true;
                }
                else
                {
                    bool Loaded = false;
                    // Each project gets a fresh window controller built from the "frmMain"
                    // definition. A failed cast to ProjectWindowController lands in the catch
                    // below.
                    ProjectWindowController Controller = GetWindowController("frmMain", "ProjectWindowController") as ProjectWindowController;
                    if (Controller == null)
                    {
                        throw new Exception("Unable to create main project window");
                    }
                    // CreateNew is true only from NewDialog, where the file should not exist yet.
                    // All other callers load an existing file.
                    if (CreateNew)
                    {
                        Loaded = Controller.CreateProject(Filename);
                        cLog.Add("Created project " + Filename);
                    }
                    else
                    {
                        Loaded = Controller.LoadProject(Filename);
                        cLog.Add("Loaded project " + Filename);
                    }

                    // Registration, the dismiss hook, the recent-documents entry and
                    // MostRecentProject are all updated only after a successful create or load.
                    if (Loaded)
                    {
                        // The splash window is hidden as soon as a project opens, and it is closed
                        // further down.
                        InvokeOnMainThread(delegate ()
                        {
                            SplashView.View.Window.IsVisible = false;
                        });

                        // The key is the Filename argument. The dismiss handler below captures
                        // that same string so it can remove this entry later.
                        colProjects.Add(Controller, Filename);
                        // Passes the captured Filename instead of the event's own sender, so the
                        // key stays the same even if the project's path changes later.
                        Controller.DismissProject += delegate { DismissProjectHandler(Filename, EventArgs.Empty); };
                        Controller.ShowWindow(this);
                        // Adds the file to the system's recent documents, and saves it as the
                        // project DidFinishLaunching reopens when LoadPreviousOnStartup is on.
                        cFile.AddToRecentDocuments(Filename);
                        cSettings.sSet("MostRecentProject", Filename);

                        try
                        {
                            InvokeOnMainThread(delegate ()
                            {
                                ProjectViewController ViewController = Controller.ContentViewController as ProjectViewController;
                                ViewController.UpdateStatus(mvarUpdateStatus);
                                SplashView.UpdateStatus(mvarUpdateStatus);
                            });
                        }
                        catch (Exception ex)
                        { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); }

                // Closes the splash window after the new project window is shown. mnuAbout can
                // bring a splash view back later.
                InvokeOnMainThread(delegate ()
                {
                    try
                    {
                        SplashView.View.Window.Close();
                    }
                    catch (Exception ex)
                    { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); }
                });

                        return true;
                    }
                }

                // Reached only when Loaded is false. The message depends on whether a create or a
                // load was attempted.
                if (CreateNew)
                {
                    cLog.Add("Unable to create new project: " + Filename);
                    MsgBox("Unable to create project. Maybe try a different folder?");
                }
                else
                {
                    cLog.Add("Unable to load project: " + Filename);
                    MsgBox("Unable to load project. Check the log file for details.");
                }

                return false;
            }
            catch (Exception ex)
            { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); MsgBox(ex.Message); return false; }
        }

        /// <summary>
        /// Settings and the log are saved before the user is asked, so they are written even if the
        /// user cancels the quit.
        /// </summary>
        public override NSApplicationTerminateReply ApplicationShouldTerminate(NSApplication sender)
        {
            cSettings.SaveSettings(cLocalVar.SETTINGSFILE);
            try
            { cLog.WriteActionsToLog(); }
            catch (Exception ex)
            { MsgBox(ex.Message); }

            // Asks for confirmation only while a project is registered in colProjects. Answering
            // No keeps the application running.
            if (colProjects.Count() > 0)
            {
                if (MsgBox("You still have projects open. Are you sure you want to exit?", "Warning!", MsgBoxStyle.YesNo) == MsgBoxResult.No)
                {
                    return NSApplicationTerminateReply.Cancel;
                }
            }
            return NSApplicationTerminateReply.Now;
        }

        /// <summary>
        /// The File menu item that shows whether the last project reopens at startup.
        /// </summary>
        [Outlet]
        NSMenuItem mnuLoadPrevious { get; set; }

        /// <summary>
        /// Refreshes the splash content and brings its window forward. If no splash view controller
        /// is found, the resulting exception is logged.
        /// </summary>
        [Action("mnuAbout:")]
        void mnuAbout(NSMenuItem sender)
        {
            try
            {
                SplashWindowMainUIThread().UpdateSplash();
                SplashWindowMainUIThread().View.Window.MakeKeyAndOrderFront(this);
            }
            catch(Exception ex)
            { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); }
        }

        /// <summary>
        /// Looks up a window controller by name and returns its content view as a
        /// SplashViewController. On any exception, including a failed cast that leaves Controller
        /// null, it logs and returns null.
        /// </summary>
        private SplashViewController SplashWindowMainUIThread()
        {
            try
            {
                SplashWindowController Controller = GetWindowController("frmMain") as SplashWindowController;
                SplashViewController ViewController = Controller.ContentViewController as SplashViewController;

                return ViewController;
            }
            catch (Exception ex)
            { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); return null; }
        }

        /// <summary>
        /// Runs the update check with the updater window visible, as a user request.
        /// </summary>
        [Action("mnuCheckForUpdate_Clicked:")]
        void mnuCheckForUpdate_Clicked(NSMenuItem sender)
        {
            try
            { CheckForUpdate(false, false); }
            catch (Exception ex)
            { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); }
        }

        [Action("mnuGoogleGroup:")]
        void mnuGoogleGroup(NSObject sender)
        {
            cWWW.WebSiteVisit("https://groups.google.com/g/ywriter");
        }

        [Action("mnuHowToWriteANovel:")]
        void mnuHowToWriteANovel(NSObject sender)
        {
            cWWW.WebSiteVisit("http://www.novelhelp.example/HowToWriteANovel.html");
        }

        /// <summary>
        /// Opens the registration window for this program. The splash view checks that registration
        /// with PassedReg.
        /// </summary>
        [Action("mnuRegister_Clicked:")]
        void mnuRegister_Clicked(NSMenuItem sender)
        {
            try
            {
                Show(cLocalVar.strProgramPrefix, cLocalVar.strProgramName, sender);
            }
            catch (Exception ex)
            { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); }
        }

        [Action("mnuWiki:")]
        void mnuWiki(NSObject sender)
        {
            cWWW.WebSiteVisit("https://wiki.novelhelp.example/");
        }

        /// <summary>
        /// Disposes the outlet and clears the property, so the native menu item is not used after
        /// release.
        /// </summary>
        void ReleaseDesignerOutlets()
        {
            if (mnuLoadPrevious != null)
            {
                mnuLoadPrevious.Dispose();
                mnuLoadPrevious = null;
            }
        }
    }

    /// <summary>
    /// The welcome and About view. It shows the app version, the latest update status and, when
    /// registration passes, the registered name.
    /// </summary>
    [Register("SplashViewController")]
    public class SplashViewController : NSViewController
    {
        /// <summary>
        /// The update status text shown in txtNewVersion. It is empty until UpdateStatus is called.
        /// </summary>
        private string mvarLatestVersion = "";

        public SplashViewController(IntPtr handle)
            : base(handle)
        {
        }

        /// <summary>
        /// Fills the status and registration fields as soon as the view loads, before it appears.
        /// </summary>
        public override void ViewDidLoad()
        {
            base.ViewDidLoad();
            UpdateSplash();
        }

        public override void ViewWillAppear()
        {
            base.ViewWillAppear();
        }

        /// <summary>
        /// The title and version label are set each time the view appears.
        /// </summary>
        public override void ViewDidAppear()
        {
            try
            {
                View.Window.Title = "Welcome to yWriter Mac";
                lblVersion.StringValue = "yWriter Mac version " + cSubs.AppVersion();
            }
            catch (Exception ex)
            { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); }
        }

        /// <summary>
        /// Stores the message before redrawing, so later calls to UpdateSplash, such as from
        /// mnuAbout, show it again.
        /// </summary>
        public void UpdateStatus(string Message)
        {
            try
            {
                mvarLatestVersion = Message;
                UpdateSplash();
            }
            catch (Exception ex)
            { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); }
        }

        /// <summary>
        /// Can be called from any thread. The UI work is queued with BeginInvokeOnMainThread, so it
        /// runs later on the main thread, not during this call.
        /// </summary>
        public void UpdateSplash()
        {
            BeginInvokeOnMainThread(delegate ()
            {
                try
                {
                    txtNewVersion.StringValue = mvarLatestVersion;
                    // When registration does not pass, the registration label, blurb and button
                    // keep their values from the view's layout.
                    if (PassedReg(cLocalVar.strProgramPrefix))
                    {
                        // The stored RegName setting is kept encrypted and is decrypted only for
                        // display.
                        string User = cDecrypt.DecryptWithUnwrapW(cSettings.sGet("RegName", ""));
                        lblRegisteredTo.StringValue = User;
                        lblRegisteredTo.TextColor = NSColor.SystemGreenColor;
                        lblRegistrationBlurb.StringValue = "Thank you for registering! Your support will ensure ongoing development.";
                        cmdRegNow.Hidden = true;
                    }

                }
                catch (Exception ex)
                { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); }
            });
        }

        [Outlet]
        AppKit.NSButton cmdRegNow { get; set; }

        /// <summary>
        /// Opens the same registration window as the application menu's Register item.
        /// </summary>
        [Action("cmdRegNow_Clicked:")]
        void cmdRegNow_Clicked(AppKit.NSButton sender)
        {
            LibLorbetoMac.Register.Show(cLocalVar.strProgramPrefix, cLocalVar.strProgramName, sender);
        }

        [Outlet]
        AppKit.NSTextField lblRegisteredTo { get; set; }

        [Outlet]
        AppKit.NSTextField lblRegistrationBlurb { get; set; }

        [Outlet]
        AppKit.NSTextField lblVersion { get; set; }

        [Outlet]
        AppKit.NSTextView RTBCharset { get; set; }

        [Outlet]
        AppKit.NSTextField txtNewVersion { get; set; }

        /// <summary>
        /// Disposes each outlet that is set and clears it to null, including the text view, which
        /// is not used anywhere else in this class.
        /// </summary>
        void ReleaseDesignerOutlets()
        {
            if (cmdRegNow != null)
            {
                cmdRegNow.Dispose();
                cmdRegNow = null;
            }
            if (lblRegisteredTo != null)
            {
                lblRegisteredTo.Dispose();
                lblRegisteredTo = null;
            }
            if (lblRegistrationBlurb != null)
            {
                lblRegistrationBlurb.Dispose();
                lblRegistrationBlurb = null;
            }
            if (lblVersion != null)
            {
                lblVersion.Dispose();
                lblVersion = null;
            }
            if (txtNewVersion != null)
            {
                txtNewVersion.Dispose();
                txtNewVersion = null;
            }
            if (RTBCharset != null)
            {
                RTBCharset.Dispose();
                RTBCharset = null;
            }
        }
    }

    /// <summary>
    /// The window controller for the splash window. AppDelegate gets it from the main window at
    /// launch.
    /// </summary>
    [Register("SplashWindowController")]
    public class SplashWindowController : NSWindowController
    {
        public SplashWindowController(IntPtr handle)
            : base(handle)
        {
        }

        /// <summary>
        /// Forwards the message to the content view. If that view is not a SplashViewController,
        /// the resulting null reference is caught and logged.
        /// </summary>
        public void UpdateStatus(string Message)
        {
            try
            {
                (ContentViewController as SplashViewController).UpdateStatus(Message);
            }
            catch (Exception ex)
            { cLog.AddAction(ex, MethodBase.GetCurrentMethod()); }
        }


        void ReleaseDesignerOutlets()
        {
        }
    }
}
