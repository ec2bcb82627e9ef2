// Stand-in for the macOS host (AppKit windows, controllers, alerts and panels): state only, shown as printed lines.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CoreGraphics;
using Foundation;

namespace AppKit
{
	public enum NSAlertStyle : ulong { Warning = 0, Informational = 1, Critical = 2 }
	public enum NSWorkspaceLaunchOptions : ulong { Print = 2, InhibitingBackgroundOnly = 0x80, WithoutAddingToRecents = 0x100, WithoutActivation = 0x200, Async = 0x10000, Default = 0x30000 }

	public class NSScreen : NSObject
	{
		internal static readonly NSScreen Main = new NSScreen();
		/// <summary>
		/// The frame is fixed at 1920×1080 here, whereas AppKit reports the real screen's size.
		/// </summary>
		public CGRect Frame { get { return new CGRect(0, 0, 1920, 1080); } }
	}

	public class NSWindow : NSResponder
	{
		internal bool Visible;
		internal readonly List<NSObject> SceneObjects = new List<NSObject>();
		string title = "";

		public NSWindow() { }
		public NSWindow(IntPtr handle) : base(handle) { }

		public string Title { get { return title; } set { title = value ?? ""; } }
		public NSViewController ContentViewController { get; internal set; }
		public NSWindowController WindowController { get; internal set; }
		public CGRect Frame { get; private set; } = new CGRect(0, 0, 800, 600);
		/// <summary>
		/// This always returns the one main screen; in AppKit a window's Screen can be another
		/// screen, or null when the window is off-screen.
		/// </summary>
		public NSScreen Screen { get { return NSScreen.Main; } }
		public string RepresentedFilename { get; set; }
		public bool IsVisible { get { return Visible; } set { if (value) Show(); else Hide(); } }

		/// <summary>
		/// The display argument is ignored here; in AppKit it asks for the window to be redrawn at
		/// once.
		/// </summary>
		public void SetFrame(CGRect frameRect, bool display) { Frame = frameRect; }
		public void MakeKeyAndOrderFront(NSObject sender) { Show(); }
		/// <summary>
		/// This has an empty body, whereas AppKit redraws any views that are marked as needing
		/// display.
		/// </summary>
		public void DisplayIfNeeded() { }

		// Closing hides the window (with the disappear calls) and ends a modal session run for it; the object stays usable.
		public void Close()
		{
			Hide();
			NSApplication.SharedApplication.WindowClosed(this);
		}

		internal void Show()
		{
			var app = NSApplication.SharedApplication;
			app.OrderFront(this);
			if (Visible) return;
			Visible = true;
			ContentViewController?.ViewWillAppear();
			ContentViewController?.ViewDidAppear();
			app.Print("window: " + Title);
		}

		void Hide()
		{
			if (!Visible) return;
			Visible = false;
			NSApplication.SharedApplication.OrderOut(this);
			ContentViewController?.ViewWillDisappear();
			ContentViewController?.ViewDidDisappear();
		}
	}

	public class NSPanel : NSWindow
	{
		public NSPanel() { }
		public NSPanel(IntPtr handle) : base(handle) { }
	}

	public class NSSavePanel : NSPanel
	{
		public static NSSavePanel SavePanel { get { return new NSSavePanel(); } }

		public bool CanCreateDirectories { get; set; }
		public string[] AllowedFileTypes { get; set; }
		public bool AllowsOtherFileTypes { get; set; }
		public string NameFieldStringValue { get; set; }
		public string Directory { get; set; }
		public NSUrl Url { get; private set; }
		public string Filename { get { return Url?.Path; } }

		// Answered by the next "file PATH" or "cancel" event: 1 is OK, 0 is cancel.
		public nint RunModal()
		{
			bool open = this is NSOpenPanel;
			string path = NSApplication.SharedApplication.NextFile((open ? "open panel: " : "save panel: ") + Title
				+ (string.IsNullOrEmpty(NameFieldStringValue) ? "" : " [" + NameFieldStringValue + "]"));
			if (path == null) return 0;
			if (!open && !AllowsOtherFileTypes && AllowedFileTypes?.Length > 0 && !AllowedFileTypes.Contains(Path.GetExtension(path).TrimStart('.')))
				path += "." + AllowedFileTypes[0];
			Url = NSUrl.FromPath(path);
			Directory = Path.GetDirectoryName(path);
			return 1;
		}
	}

	public class NSOpenPanel : NSSavePanel
	{
		public static NSOpenPanel OpenPanel { get { return new NSOpenPanel(); } }
		public bool CanChooseFiles { get; set; } = true;
		public bool CanChooseDirectories { get; set; }
		public NSUrl[] Urls { get { return Url == null ? new NSUrl[0] : new[] { Url }; } }
	}

	public class NSWindowController : NSResponder
	{
		public NSWindowController() { }
		public NSWindowController(IntPtr handle) : base(handle) { }

		public NSWindow Window { get; internal set; }
		public NSViewController ContentViewController { get { return Window?.ContentViewController; } }
		public virtual void ShowWindow(NSObject sender) { Window?.MakeKeyAndOrderFront(sender); }
		/// <summary>
		/// This has an empty body: unlike AppKit, it loads no window from a nib and leaves Window
		/// as it is.
		/// </summary>
		public void LoadWindow() { }
		public virtual void WindowDidLoad() { }
	}

	public class NSViewController : NSResponder
	{
		NSView view;
		string title;

		public NSViewController() { }
		public NSViewController(IntPtr handle) : base(handle) { }

		public NSView View { get { LoadView(); return view; } }
		public virtual NSObject RepresentedObject { get; set; }

		// The content controller's title is the window's title, as in AppKit.
		public string Title
		{
			get { return title; }
			set { title = value; if (view?.Window != null) view.Window.Title = value; }
		}

		// Loads once: a second call neither rebuilds the view nor runs ViewDidLoad again.
		public void LoadView()
		{
			if (view != null) return;
			Loaded(new NSView());
		}

		internal void Loaded(NSView rootView)
		{
			view = rootView;
			ViewDidLoad();
		}

		public virtual void ViewDidLoad() { }
		public virtual void ViewWillAppear() { }
		public virtual void ViewDidAppear() { }
		public virtual void ViewWillDisappear() { }
		public virtual void ViewDidDisappear() { }
		public virtual void ViewDidLayout() { }
	}

	public class NSWindowDelegate : NSObject
	{
		public virtual bool WindowShouldClose(NSObject sender) { return true; }
	}

	public class NSAlert : NSObject
	{
		readonly List<string> buttons = new List<string>();
		bool legacy;

		public NSAlertStyle AlertStyle { get; set; }
		public string MessageText { get; set; } = "";
		public string InformativeText { get; set; } = "";

		public NSButton AddButton(string title)
		{
			buttons.Add(title);
			return new NSButton { Title = title, Tag = 999 + buttons.Count };
		}

		public static NSAlert WithMessage(string message, string defaultButton, string alternateButton, string otherButton, string informativeText)
		{
			var a = new NSAlert { MessageText = message ?? "", InformativeText = informativeText ?? "", legacy = true };
			a.buttons.Add(defaultButton ?? "OK");
			if (alternateButton != null) a.buttons.Add(alternateButton);
			if (otherButton != null) a.buttons.Add(otherButton);
			return a;
		}

		// Returns 1000 + the index of the button answered ("answer N"); the legacy form returns 1, 0 or -1.
		public nint RunModal()
		{
			var names = buttons.Count == 0 ? new List<string> { "OK" } : buttons;
			nint n = NSApplication.SharedApplication.NextAnswer("alert: " + MessageText + " - " + InformativeText + " [" + string.Join("|", names) + "]");
			return legacy ? (n == 1000 ? 1 : n == 1001 ? 0 : -1) : n;
		}
	}

	public class NSWorkspace : NSObject
	{
		public static NSWorkspace SharedWorkspace { get; } = new NSWorkspace();

		/// <summary>
		/// This always succeeds with a null error and ignores the options, whereas AppKit can fail
		/// to open the URL.
		/// </summary>
		public bool OpenURL(NSUrl url, NSWorkspaceLaunchOptions options, NSDictionary configuration, out NSError error)
		{
			error = null;
			NSApplication.SharedApplication.Print("open url: " + url);
			return true;
		}
	}

	public class NSDocumentController : NSObject
	{
		public static NSDocumentController SharedDocumentController { get; } = new NSDocumentController();
		public void NoteNewRecentDocumentURL(NSUrl url) { NSApplication.SharedApplication.Print("recent document: " + url?.Path); }
	}
}
