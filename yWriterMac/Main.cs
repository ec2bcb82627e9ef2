/*
 * Starts the Cocoa application and supplies what its main window's tables and bindings use:
 * view-based table delegates that turn the loaded project's chapters and scenes into text cells, a
 * key-value-observable record for combo boxes, the storyboard view controller, and static settings
 * and colours. AppKit calls each delegate's GetViewForItem once per visible cell. That call maps
 * the zero-based table row onto the project's one-based collections, colours the text by the
 * item's state, and fills it according to the column's title.
 */
using System;
using AppKit;
using Foundation;
using LibLorbeto.RTB;
using LibLorbeto.XMLClasses;
using LibLorbetoMac;
using modGlobals = LibLorbetoMac.modGlobals;
using LibYW7;

namespace yWriterMac
{
    static class MainClass
    {

        /// <summary>
        /// Initialises AppKit and then hands control to its run loop, which returns only when the
        /// application ends. An exception that escapes the run loop is recorded in the shared log
        /// and the log is written out. If writing the log itself throws, that message is shown in a
        /// message box instead.
        /// </summary>
        static void Main(string[] args)
        {
            try
            {
                NSApplication.Init();
                NSApplication.Main(args);
            }
            catch (Exception Exp)
            {
                modGlobals.cLog.AddAction(Exp, System.Reflection.MethodBase.GetCurrentMethod());
                try
                {
                    modGlobals.cLog.WriteActionsToLog();
                }
                catch (Exception e)
                {
                    modGlobals.MsgBox(e.Message);
                }
            }
        }
    }

    /// <summary>
    /// Supplies one text cell per chapter and column for the chapter table. The project is copied
    /// from the data source once, at construction, so a later change to the data source's project
    /// is not seen here.
    /// </summary>
    public class ChapterListDelegate : NSTableViewDelegate
    {
        private const string CellIdentifier = "ChapterCell";
        private ChapterListDataSource DataSource;
        private clsProject cProject;

        public ChapterListDelegate(ChapterListDataSource datasource)
        {
            DataSource = datasource;
            cProject = datasource.cProject;
        }

        public override NSView GetViewForItem(NSTableView tableView, NSTableColumn tableColumn, nint row)
        {
            // MakeView returns a cell registered under CellIdentifier that is free for reuse, or
            // null. On null, a borderless, transparent, read-only label is built and given the
            // identifier so that later calls can reuse it.
            NSTextField View = (NSTextField)tableView.MakeView(CellIdentifier, this);
            if (View == null)
            {
                View = new NSTextField();
                View.Identifier = CellIdentifier;
                View.BackgroundColor = NSColor.Clear;
                View.Bordered = false;
                View.Selectable = false;
                View.Editable = false;
            }
            // Table rows start at zero while the chapter collection is indexed from one, so row 0
            // shows the chapter at index 1 and row 4 the chapter at index 5.
            clsChapter cChapter = cProject.Chapters.get_ByIndex((int)row + 1);

            // The checks run in order, so a trashed chapter gets the trash colour even if it is
            // also a note, to-do or unused. Only a chapter that matches none of them gets the
            // default colour.
            if (cChapter.IsTrash) View.TextColor = cLocalVar.TrashColour;
            else if (cChapter.Type == ChapterOrSceneType.Note) View.TextColor = cLocalVar.NoteColour;
            else if (cChapter.Type == ChapterOrSceneType.Todo) View.TextColor = cLocalVar.TodoColour;
            else if (cChapter.Unused) View.TextColor = cLocalVar.UnusedChapterColour;
            else View.TextColor = cLocalVar.DefaultChapterColour;
            // The tag carries the chapter ID, so the cell can be mapped back to the chapter it
            // shows.
            View.Tag = (nint)cChapter.ID;
            // The value is chosen by the column's visible title, so renaming a column in the
            // interface changes what it shows. A title that matches no case leaves the cell's
            // existing text, which for a reused cell is the value from its earlier use.
            switch (tableColumn.Title)
            {
                case "Title":
                    View.StringValue = cChapter.Title;
                    break;

                case "W":
                    // The word count is asked of the project by chapter ID rather than read from
                    // the chapter object.
                    View.StringValue = cProject.get_ChapterWordcount(cChapter.ID, false).ToString();
                    break;

                case "S":
                    View.StringValue = cChapter.SceneCount.ToString();
                    break;

                case "P":
                    // The P column is always left blank.
                    View.StringValue = "";
                    break;

                case "Desc":
                    View.StringValue = cChapter.DescText;
                    break;

                case "ID":
                    // IntValue sets the number directly instead of formatting it as a string
                    // first.
                    View.IntValue = cChapter.ID;
                    break;
            }
            return View;
        }
    }

    /// <summary>
    /// Works like the chapter delegate, but for the scenes of one chapter, fixed by the ID given at
    /// construction. Showing another chapter's scenes needs a new delegate.
    /// </summary>
    public class SceneListDelegate : NSTableViewDelegate
    {
        private const string CellIdentifier = "SceneCell";
        private SceneListDataSource DataSource;
        private clsProject cProject;
        private int ChID;

        public SceneListDelegate(SceneListDataSource datasource, clsProject ProjectClass, int ChapterID)
        {
            DataSource = datasource;
            cProject = ProjectClass;
            ChID = ChapterID;
        }

        public override NSView GetViewForItem(NSTableView tableView, NSTableColumn tableColumn, nint row)
        {
            NSTextField View = (NSTextField)tableView.MakeView(CellIdentifier, this);
            if (View == null)
            {
                View = new NSTextField();
                View.Identifier = CellIdentifier;
                View.BackgroundColor = NSColor.Clear;
                View.Bordered = false;
                View.Selectable = false;
                View.Editable = false;
            }
            // The chapter is looked up by ID on every cell request. Its list of scene IDs, also
            // one-based, then picks the scene for the row: row 2 takes the third scene ID and
            // fetches that scene from the project.
            clsChapter cChapter = cProject.Chapters.ChapterByID(ChID);
            clsScene cScene = cProject.Scenes.get_ByID(cChapter.SceneIDs.get_ByIndex((int)row + 1));
            // Scenes have no trash check, and note and to-do take precedence over unused.
            if (cScene.Type == ChapterOrSceneType.Note) View.TextColor = cLocalVar.NoteColour;
            else if (cScene.Type == ChapterOrSceneType.Todo) View.TextColor = cLocalVar.TodoColour;
            else if (cScene.Unused) View.TextColor = cLocalVar.UnusedSceneColour;
            else View.TextColor = cLocalVar.DefaultSceneColour;
            View.Tag = (nint)cScene.ID;
            switch (tableColumn.Title)
            {
                case "Scene":
                    View.StringValue = cScene.Title;
                    break;

                case "Words":
                    View.StringValue = cScene.Wordcount.ToString();
                    break;

                case "Viewpoint":
                    // Shows the title of the character whose ID the scene stores as its viewpoint.
                    View.StringValue = cProject.get_CharByID(cScene.ViewPointID).Title;
                    break;

                case "Status":
                    // The status number is used directly as an index into the fixed status-name
                    // list, so status 2 shows Draft.
                    View.StringValue = cLocalVar.StatusNames(cScene.Status);
                    break;

                case "A/R":
                    // Shows R for a reaction scene and A for every other scene.
                    if (cScene.ReactionScene) View.StringValue = "R";
                    else View.StringValue = "A";
                    break;

                case "Letters":
                    View.StringValue = cScene.Lettercount.ToString();
                    break;

                case "Characters":
                    // Lists the scene's characters as one string joined with commas.
                    View.StringValue = cProject.CharacterList(cScene.ID, ",");
                    break;

                case "ID":
                    View.StringValue = cScene.ID.ToString();
                    break;
            }
            return View;
        }
    }

    /// <summary>
    /// Registered under the Objective-C name ComboRecord so Cocoa can create and bind it. Only
    /// Title is exported for key-value coding.
    /// </summary>
    [Register("ComboRecord")]
    public class clsComboRecord : NSObject
    {
        private string mvarTitle;

        [Export("Title")]
        public string Title
        {
            get
            {
                return mvarTitle;
            }
            set
            {
                // Wrapping the assignment in will-change and did-change notifications lets bound
                // controls observe the new title.
                WillChangeValue("Title");
                mvarTitle = value;
                DidChangeValue("Title");
            }
        }

        /// <summary>
        /// ID is not exported and raises no change notification, so bindings cannot observe it; it
        /// is reachable only from C#.
        /// </summary>
        private int mvarID;
        public int ID
        {
            get
            {
                return mvarID;
            }
            set
            {
                mvarID = value;
            }
        }
    }

    [Register("ViewController")]
    public class ViewController : NSViewController
    {
        /// <summary>
        /// The runtime uses this IntPtr constructor when it loads the controller from the
        /// storyboard.
        /// </summary>
        public ViewController(IntPtr handle) : base(handle)
        {
        }

        /// <summary>
        /// Returns the content view controller of this controller's window when it is a
        /// ViewController, and null when it is some other type.
        /// </summary>
        public ViewController ContentController
        {
            get
            {
                return View.Window.ContentViewController as ViewController;
            }
        }

        public override void ViewDidLoad()
        {
            base.ViewDidLoad();
        }

        public override void ViewWillAppear()
        {
            base.ViewWillAppear();
        }

        public override NSObject RepresentedObject
        {
            get
            {
                return base.RepresentedObject;
            }
            set
            {
                base.RepresentedObject = value;
            }
        }

        /// <summary>
        /// Filled from the storyboard with the chapter table.
        /// </summary>
        [Outlet]
        private NSTableView ListChapters { get; set; }

        /// <summary>
        /// Action selectors end in a colon because the method receives the menu item that sent it.
        /// </summary>
        [Action("mnuNew_Clicked:")]
        private void mnuNew_Clicked(NSMenuItem sender)
        {
        }

        [Action("mnuOpen_Clicked:")]
        private void mnuOpen_Clicked(NSMenuItem sender)
        {
        }

        /// <summary>
        /// Disposes the chapter-table outlet and clears it, so a repeated call does nothing.
        /// </summary>
        private void ReleaseDesignerOutlets()
        {
            if (ListChapters != null)
            {
                ListChapters.Dispose();
                ListChapters = null;
            }
        }
    }

    /// <summary>
    /// Holds process-wide settings, the status names, and the colours the table delegates apply to
    /// cell text.
    /// </summary>
    internal static class cLocalVar
    {
        public static string DATAPATH = "";
        public static string SETTINGSFILE = "";
        public static string LogFileName = "";
        public static LibLorbeto.RTB.Font CurrentFont;
        /// <summary>
        /// Index 0 fills position zero, so status values 1 to 5 map to Outline through Done. Any
        /// index outside 0 to 5 throws IndexOutOfRangeException.
        /// </summary>
        private static string[] mvarStatusNames = new string[] { "Dummy", "Outline", "Draft", "1st Edit", "2nd Edit", "Done" };
        public static string StatusNames(int Index)
        {
            return mvarStatusNames[Index];
        }
        public static string strProgramName = "yWriterMac";

        public static string strProgramPrefix = "YWM";
        public static string DEFAULT_EDITOR_FONT = "Times";
        public static float DEFAULT_EDITOR_FONT_SIZE = 12F;

        /// <summary>
        /// These colours are built once, when the class is first used. Several come from
        /// System.Drawing colours converted to NSColor by a shared helper.
        /// </summary>
        public static NSColor UnusedChapterColour = NSColor.SystemGrayColor;
        public static NSColor InfoChapterColour = cColours.BlueInk;
        public static NSColor DefaultChapterColour = cColours.DarkGreenInk;
        public static NSColor TrashColour = NSColor.Text;
        public static NSColor ChapterBackMatterColour = modGlobals.NSColorFromColor(System.Drawing.Color.Plum);
        public static NSColor ChapterEndMatterColour = cColours.DarkRedInk;
        public static NSColor ChapterMidMatterColour = modGlobals.NSColorFromColor(System.Drawing.Color.Orange);
        public static NSColor ChapterFrontMatterColour = modGlobals.NSColorFromColor(System.Drawing.Color.Plum);

        public static NSColor NoteColour = modGlobals.NSColorFromColor(System.Drawing.Color.DeepSkyBlue);
        public static NSColor TodoColour = modGlobals.NSColorFromColor(System.Drawing.Color.DarkRed);
        public static NSColor UnusedSceneColour = modGlobals.NSColorFromColor(System.Drawing.SystemColors.GrayText);
        public static NSColor DefaultSceneColour = cColours.DarkGreenInk;
        public static NSColor CuttingColour = modGlobals.NSColorFromColor(System.Drawing.Color.DarkSalmon);
    }
}
