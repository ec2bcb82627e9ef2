// Stand-in for the macOS host (NSApplication): launch from Info.plist and the main storyboard, then an event loop that reads one user event a line.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Threading;
using Foundation;

namespace AppKit
{
	public enum NSApplicationTerminateReply : ulong { Cancel = 0, Now = 1, Later = 2 }

	public class NSApplicationDelegate : NSObject
	{
		public virtual void DidFinishLaunching(NSNotification notification) { }
		public virtual NSApplicationTerminateReply ApplicationShouldTerminate(NSApplication sender) { return NSApplicationTerminateReply.Now; }
		public virtual bool OpenFile(NSApplication sender, string filename) { return false; }
	}

	public class NSApplication : NSResponder
	{
		class Session { public NSWindow Window; public bool Stopped; }

		static NSApplication shared;
		static TextReader input;
		public static NSApplication SharedApplication { get { return shared ??= new NSApplication(); } }

		/// <summary>Where user events come from (one a line) and where what the user would see goes; Console by default.</summary>
		public static TextReader Input { get { return input; } set { input = value; SharedApplication.inputEnded = SharedApplication.terminated = false; } }
		public static TextWriter Output { get; set; }

		internal NSApplicationDelegate Delegate;
		internal readonly List<NSMenuItem> MenuItems = new List<NSMenuItem>();
		readonly List<NSWindow> windows = new List<NSWindow>();
		readonly List<Session> modals = new List<Session>();
		readonly ConcurrentQueue<Action> queue = new ConcurrentQueue<Action>();
		readonly Queue<nint> answers = new Queue<nint>();
		readonly Queue<string> files = new Queue<string>();
		Thread mainThread = Thread.CurrentThread;
		int looping;
		bool terminated, inputEnded;
		NSWindow fallbackWindow;

		public static void Init() { SharedApplication.mainThread = Thread.CurrentThread; }

		/// <summary>
		/// Unlike AppKit, where NSApplication.Main never returns, this Main returns once Loop ends,
		/// which happens when a quit is accepted or the event lines run out.
		/// </summary>
		public static void Main(string[] args)
		{
			var app = SharedApplication;
			app.mainThread = Thread.CurrentThread;
			app.terminated = app.inputEnded = false;
			NSBundle.MainBundle.InfoDictionary.TryGetValue("NSMainStoryboardFile", out string main);
			if (!string.IsNullOrEmpty(main))
			{
				var sb = NSStoryboard.FromName(main, null);
				sb.LoadApplicationScene(app);
				if (sb.HasInitialController && sb.InstantiateInitialController() is NSWindowController wc) wc.ShowWindow(app);
			}
			app.Delegate?.DidFinishLaunching(new NSNotification());
			foreach (string f in args ?? new string[0])
				if (!string.IsNullOrEmpty(f) && !f.StartsWith("-")) app.Delegate?.OpenFile(app, Path.GetFullPath(f));
			app.Loop(null);
		}

		public NSWindow MainWindow
		{
			get
			{
				var w = windows.LastOrDefault(x => !modals.Any(s => s.Window == x)) ?? windows.LastOrDefault();
				// MainWindow is never null here. With no window open, it returns one blank window
				// made the first time it is needed, whereas AppKit gives null when there is no
				// main window.
				return w ?? (fallbackWindow ??= new NSWindow());
			}
		}

		public nint RunModalForWindow(NSWindow theWindow)
		{
			var s = new Session { Window = theWindow };
			modals.Add(s);
			try
			{
				theWindow.Show();
				Loop(s);
			}
			finally { modals.Remove(s); }
			// The result is always -1000, the value AppKit uses for a session ended by StopModal,
			// whatever ended the session here; there is no StopModalWithCode to pass another code.
			return -1000;
		}

		public void StopModal()
		{
			var s = modals.LastOrDefault();
			if (s != null) s.Stopped = true;
		}

		public void Terminate(NSObject sender)
		{
			// AppKit's Terminate ends the process and does not return when the reply is Now. Here
			// it only sets a flag, the loop stops before the next event, and the call returns. A
			// Later reply acts like Cancel, since nothing sets the flag afterwards.
			if ((Delegate?.ApplicationShouldTerminate(this) ?? NSApplicationTerminateReply.Now) == NSApplicationTerminateReply.Now) terminated = true;
		}

		internal void Print(string line) { (Output ?? Console.Out).WriteLine(line); }

		internal void OrderFront(NSWindow w) { windows.Remove(w); windows.Add(w); }
		internal void OrderOut(NSWindow w) { windows.Remove(w); }

		internal void WindowClosed(NSWindow w)
		{
			// Closing the window of a modal session ends that session here. In AppKit, closing a
			// modal window does not by itself stop the session; StopModal must still be called.
			foreach (var s in modals.Where(x => x.Window == w)) s.Stopped = true;
		}

		// The window events go to: the window of the innermost modal session, else the key (frontmost) window.
		internal NSWindow FrontWindow { get { return modals.LastOrDefault()?.Window ?? windows.LastOrDefault(); } }

		internal void RunOnMain(Action action, bool wait)
		{
			if (wait && (Thread.CurrentThread == mainThread || looping == 0)) { action(); return; }
			if (!wait) { queue.Enqueue(action); return; }
			Exception error = null;
			using (var done = new ManualResetEventSlim())
			{
				queue.Enqueue(() => { try { action(); } catch (Exception e) { error = e; } finally { done.Set(); } });
				done.Wait();
			}
			if (error != null) ExceptionDispatchInfo.Capture(error).Throw();
		}

		void RunQueued()
		{
			while (queue.TryDequeue(out var a))
				Guard(a);
		}

		void Guard(Action a)
		{
			try { a(); }
			catch (Exception e)
			{
				while (e is TargetInvocationException && e.InnerException != null) e = e.InnerException;
				Print("error: " + e.GetType().Name + ": " + e.Message);
			}
		}

		string ReadEvent()
		{
			while (true)
			{
				RunQueued();
				if (terminated || inputEnded) return null;
				string line = (Input ?? Console.In).ReadLine();
				RunQueued();
				if (line == null) { inputEnded = true; return null; }
				line = line.Trim();
				if (line.Length > 0 && !line.StartsWith("#")) return line;
			}
		}

		void Loop(Session s)
		{
			looping++;
			try
			{
				while (!terminated && (s == null || !s.Stopped))
				{
					string line = ReadEvent();
					if (line == null) return;
					Guard(() => Dispatch(line));
				}
			}
			finally { looping--; RunQueued(); }
		}

		internal nint NextAnswer(string shown)
		{
			Print(shown);
			while (answers.Count == 0)
			{
				string line = ReadEvent();
				if (line == null) return 1000;
				Guard(() => Dispatch(line));
			}
			return answers.Dequeue();
		}

		internal string NextFile(string shown)
		{
			Print(shown);
			while (files.Count == 0)
			{
				string line = ReadEvent();
				if (line == null) return null;
				Guard(() => Dispatch(line));
			}
			return files.Dequeue();
		}

		void Dispatch(string line)
		{
			string[] w = line.Split(' ', StringSplitOptions.RemoveEmptyEntries);
			string rest(int n) => string.Join(" ", w.Skip(n));
			int num(int i) => int.Parse(w[i], CultureInfo.InvariantCulture);
			switch (w[0])
			{
				case "menu": Menu(w[1], w.Length > 2 ? num(2) : (int?)null); break;
				case "click": Click(w[1], w.Length > 2 ? rest(2) : null); break;
				case "set": SetText(w[1], line.Substring(line.IndexOf(w[1], 4, StringComparison.Ordinal) + w[1].Length).TrimStart()); break;
				case "check": Check(w[1], w[2] == "on"); break;
				case "pick": Pick(w[1], w[2]); break;
				case "dblclick": var t = Outlet<NSTableView>(w[1]); t.SelectRow(num(2), false); t.RaiseDoubleClick(); break;
				case "drag": Drag(Outlet<NSTableView>(w[1]), w[2], Outlet<NSTableView>(w[3]), num(4), w.Length > 5 && w[5] == "on"); break;
				case "file": files.Enqueue(Path.GetFullPath(rest(1))); break;
				case "cancel": files.Enqueue(null); break;
				case "answer": answers.Enqueue(num(1)); break;
				case "show": Show(); break;
				case "close": FrontWindow?.Close(); break;
				case "quit": Terminate(this); break;
				default: Print("unknown event: " + line); break;
			}
		}

		void Menu(string selector, int? tag)
		{
			selector = Sel(selector);
			var item = MenuItems.Concat(FrontWindow?.SceneObjects.OfType<NSMenuItem>() ?? Enumerable.Empty<NSMenuItem>())
				.FirstOrDefault(m => m.ActionSelector == selector && (tag == null || m.Tag == tag))
				?? new NSMenuItem { ActionSelector = selector, Tag = tag ?? 0 };
			SendAction(selector, item.ActionTarget, item);
		}

		void Click(string name, string column)
		{
			var o = FindOutlet(name);
			if (o == null)
			{
				string sel = Sel(name);
				o = FrontWindow?.SceneObjects.FirstOrDefault(x => (x as NSControl)?.ActionSelector == sel || (x as NSMenuItem)?.ActionSelector == sel);
				if (o == null) { SendAction(sel, null, null); return; }
			}
			if (o is NSTableView tv && column != null) tv.ClickHeader(tv.Columns.First(c => c.Title == column));
			else if (o is NSControl c) UserClick(c, name);
			else if (o is NSMenuItem m) SendAction(m.ActionSelector, m.ActionTarget, m);
			else throw new InvalidOperationException(name + " can't be clicked");
		}

		// A mouse click: it toggles the button, then raises Activated or sends the action (PerformClick overrides are not involved).
		void UserClick(NSControl c, string name)
		{
			if (!c.Enabled) { Print("disabled: " + name); return; }
			c.Toggle();
			c.SendAction();
		}

		void SetText(string name, string text)
		{
			switch (FindOutlet(name) ?? throw new ArgumentException("no outlet " + name))
			{
				case NSDatePicker d: d.UserEdit(text == "" || text == "none" ? null : new NSDate(DateTime.Parse(text, CultureInfo.InvariantCulture).ToUniversalTime())); break;
				case NSTextField f: f.UserEdit(text); break;
				case NSTextView v: v.UserEdit(text.Replace("\\n", "\n")); break;
				case NSCell cell: cell.StringValue = text; break;
				default: throw new InvalidOperationException(name + " takes no text");
			}
		}

		void Check(string name, bool on)
		{
			var b = Outlet<NSButton>(name);
			if ((b.State == NSCellStateValue.On) != on || (on && b.Kind == 2)) UserClick(b, name);
		}

		void Pick(string name, string index)
		{
			var o = FindOutlet(name);
			var rows = index.Split(',').Select(x => (nint)int.Parse(x, CultureInfo.InvariantCulture)).ToList();
			switch (o)
			{
				case NSTableView t:
					for (int i = 0; i < rows.Count; i++) t.SelectRow(rows[i], i > 0);
					t.SendAction();
					break;
				case NSComboBox c: c.SelectItem(rows[0]); c.SendAction(); break;
				case NSTabView tab: tab.SelectedItem = tab.Items[(int)rows[0]]; break;
				default: throw new InvalidOperationException(name + " has no items to pick");
			}
		}

		void Drag(NSTableView src, string rows, NSTableView dst, nint row, bool on)
		{
			src.Selection.Clear();
			foreach (var r in rows.Split(',')) src.SelectRow(int.Parse(r, CultureInfo.InvariantCulture), true);
			var pb = new NSPasteboard();
			if (src.DataSource == null || !src.DataSource.WriteRows(src, src.SelectedRows, pb)) { Print("drag refused"); return; }
			var info = new NSDraggingInfo(pb, src);
			var op = on ? NSTableViewDropOperation.On : NSTableViewDropOperation.Above;
			dst.SetDropRowDropOperation(row, op);
			if (!dst.DragTypes.Intersect(pb.Types.Concat(pb.Data.Keys)).Any() || dst.DataSource == null
				|| dst.DataSource.ValidateDrop(dst, info, row, op) == NSDragOperation.None
				|| !dst.DataSource.AcceptDrop(dst, info, dst.DropRow, dst.DropOperation)) Print("drop refused");
		}

		static string Sel(string s) { return s.EndsWith(":") ? s : s + ":"; }

		T Outlet<T>(string name) where T : class
		{
			return FindOutlet(name) as T ?? throw new ArgumentException("no " + typeof(T).Name + " outlet " + name);
		}

		internal NSObject FindOutlet(string name)
		{
			var w = FrontWindow;
			foreach (object owner in new object[] { w?.ContentViewController, w?.WindowController })
			{
				var p = owner == null ? null : OutletProperties(owner.GetType()).FirstOrDefault(x => x.Name == name);
				if (p != null) return p.GetValue(owner) as NSObject;
			}
			return null;
		}

		internal static IEnumerable<PropertyInfo> OutletProperties(Type t)
		{
			for (; t != null && t != typeof(NSObject); t = t.BaseType)
				foreach (var p in t.GetProperties(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
					if (p.IsDefined(typeof(OutletAttribute))) yield return p;
		}

		// Sends an action to its target, or down the responder chain: key window's content controller, its window controller, the application, its delegate.
		internal bool SendAction(string selector, NSObject target, NSObject sender)
		{
			var w = FrontWindow;
			// Unlike AppKit, a given target without a method for the selector does not end the
			// search, which goes on down this chain. The chain also leaves out the first
			// responder's views, the window and the window's delegate.
			var chain = new object[] { target, w?.ContentViewController, w?.WindowController, this, Delegate };
			foreach (var t in chain)
			{
				if (t == null) continue;
				var m = FindAction(t.GetType(), selector);
				if (m == null) continue;
				var ps = m.GetParameters();
				object arg = ps.Length == 1 && ps[0].ParameterType.IsInstanceOfType(sender) ? sender : null;
				try { m.Invoke(t, ps.Length == 0 ? null : new[] { arg }); }
				catch (TargetInvocationException e) { ExceptionDispatchInfo.Capture(e.InnerException).Throw(); }
				return true;
			}
			Print("no responder for " + selector);
			return false;
		}

		static readonly ConcurrentDictionary<(Type, string), MethodInfo> actions = new ConcurrentDictionary<(Type, string), MethodInfo>();

		static MethodInfo FindAction(Type type, string selector)
		{
			return actions.GetOrAdd((type, selector), k =>
			{
				for (var t = k.Item1; t != null; t = t.BaseType)
					foreach (var m in t.GetMethods(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
						if (m.GetCustomAttribute<ExportAttribute>()?.Selector == k.Item2) return m;
				return null;
			});
		}

		void Show()
		{
			var w = FrontWindow;
			if (w == null) { Print("no window"); return; }
			Print("front: " + w.Title);
			var vc = w.ContentViewController;
			if (vc == null) return;
			foreach (var p in OutletProperties(vc.GetType()))
			{
				object o = p.GetValue(vc);
				string v = Describe(o);
				if (v == null) continue;
				if (o is NSView view && view.Hidden) v += " (hidden)";
				if (o is NSControl c && !c.Enabled) v += " (disabled)";
				Print("  " + p.Name + ": " + v);
				if (o is NSTableView t) PrintTable(t);
			}
		}

		static string Describe(object o)
		{
			switch (o)
			{
				case NSTableView t: return t.RowCount + " rows, selected " + (t.Selection.Count == 0 ? "none" : string.Join(",", t.Selection));
				case NSComboBox c: return c.StringValue + " (item " + c.SelectedIndex + " of " + c.Count + ")";
				case NSButton b: return b.Kind == 0 ? "[" + b.Title + "]" : b.State == NSCellStateValue.On ? "on" : "off";
				case NSDatePicker d: return d.DateValue == null ? "(none)" : d.DateValue.Utc.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
				case NSImageView _: return null;
				case NSControl c: return c.StringValue;
				case NSText x: return x.Value.Replace("\r", "").Replace("\n", "\\n");
				case NSCell cell: return cell.StringValue;
				case NSMenuItem m: return m.Title + (m.State == NSCellStateValue.On ? " (on)" : "");
				case NSTabView tab: return tab.Selected?.Label;
				default: return null;
			}
		}

		static void PrintTable(NSTableView t)
		{
			var app = SharedApplication;
			app.Print("    " + string.Join(" | ", t.Columns.Select(c => c.Title)));
			for (nint r = 0; r < t.RowCount; r++)
				app.Print("    " + (t.IsRowSelected(r) ? "*" : " ") + string.Join(" | ", t.Columns.Select(c => (t.Delegate?.GetViewForItem(t, c, r) as NSControl)?.StringValue ?? "")));
		}
	}
}
