// Stand-in for the macOS host (NSStoryboard): reads plain Interface Builder storyboard XML and builds the controllers it names.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using CoreGraphics;
using Foundation;

namespace AppKit
{
	public class NSStoryboard : NSObject
	{
		static Dictionary<string, Type> classes;
		/// <summary>
		/// Elements whose tag isn't listed here get no object, though their children are still
		/// built; a connection to one throws in Resolve unless its tag ends in Cell, whereas AppKit
		/// instantiates every object in the storyboard.
		/// </summary>
		static readonly Dictionary<string, Type> kinds = new Dictionary<string, Type>
		{
			["windowController"] = typeof(NSWindowController), ["viewController"] = typeof(NSViewController), ["window"] = typeof(NSWindow),
			["customObject"] = typeof(NSObject), ["view"] = typeof(NSView), ["customView"] = typeof(NSView), ["button"] = typeof(NSButton),
			["textField"] = typeof(NSTextField), ["secureTextField"] = typeof(NSTextField), ["comboBox"] = typeof(NSComboBox), ["datePicker"] = typeof(NSDatePicker),
			["tableView"] = typeof(NSTableView), ["outlineView"] = typeof(NSTableView), ["tableColumn"] = typeof(NSTableColumn),
			["tableHeaderView"] = typeof(NSTableHeaderView), ["textView"] = typeof(NSTextView), ["box"] = typeof(NSBox),
			["imageView"] = typeof(NSImageView), ["progressIndicator"] = typeof(NSProgressIndicator), ["tabView"] = typeof(NSTabView),
			["tabViewItem"] = typeof(NSTabViewItem), ["menuItem"] = typeof(NSMenuItem),
		};

		readonly XDocument doc;
		readonly string name;

		NSStoryboard(XDocument doc, string name) { this.doc = doc; this.name = name; }

		// <name>.storyboard in the Resources folder next to the program.
		public static NSStoryboard FromName(string name, NSBundle storyboardBundleOrNil)
		{
			// Reads the XML source from Resources and ignores the bundle argument, where AppKit
			// loads the compiled storyboard from the given bundle or, on null, the main bundle.
			string file = Path.Combine(AppContext.BaseDirectory, "Resources", name + ".storyboard");
			if (!File.Exists(file)) throw new FileNotFoundException("Could not find a storyboard named '" + name + "' in bundle " + AppContext.BaseDirectory, file);
			return new NSStoryboard(XDocument.Load(file), name);
		}

		internal bool HasInitialController { get { return doc.Root.Attribute("initialViewController") != null; } }

		public NSObject InstantiateInitialController()
		{
			string id = (string)doc.Root.Attribute("initialViewController") ?? throw new InvalidOperationException("Storyboard '" + name + "' has no initial controller");
			return Instantiate(ById(id));
		}

		public NSObject InstantiateControllerWithIdentifier(string identifier)
		{
			var e = doc.Descendants("objects").Elements().FirstOrDefault(x => (string)x.Attribute("storyboardIdentifier") == identifier)
				?? throw new InvalidOperationException("Storyboard '" + name + "' doesn't contain a controller with identifier '" + identifier + "'");
			return Instantiate(e);
		}

		XElement ById(string id)
		{
			return doc.Descendants().FirstOrDefault(x => (string)x.Attribute("id") == id) ?? throw new InvalidOperationException("Storyboard '" + name + "' has no object " + id);
		}

		NSObject Instantiate(XElement e)
		{
			if (e.Name == "viewController") return InstantiateView(e, null);
			var scene = new Scene(this, e.Parent);
			var wc = (NSWindowController)scene.Object(e);
			var window = (NSWindow)scene.Object(e.Elements("window").FirstOrDefault()) ?? new NSWindow();
			wc.Window = window;
			window.WindowController = wc;
			var content = e.Element("connections")?.Elements("segue").FirstOrDefault(s => (string)s.Attribute("relationship") == "window.shadowedContentViewController");
			scene.Connect();
			window.SceneObjects.AddRange(scene.All);
			if (content != null) InstantiateView(ById((string)content.Attribute("destination")), window);
			wc.WindowDidLoad();
			return wc;
		}

		NSViewController InstantiateView(XElement e, NSWindow window)
		{
			var scene = new Scene(this, e.Parent);
			var vc = (NSViewController)scene.Object(e);
			var root = (NSView)scene.Object(e.Elements("view").FirstOrDefault()) ?? new NSView();
			scene.Connect();
			if (window != null)
			{
				window.ContentViewController = vc;
				root.window = window;
				window.SceneObjects.AddRange(scene.All);
				if (window.Title == "" && vc.Title != null) window.Title = vc.Title;
			}
			vc.Loaded(root);
			return vc;
		}

		// The application scene: the main menu's items and the application's delegate (AppDelegate) with its outlets.
		internal void LoadApplicationScene(NSApplication app)
		{
			var appElement = doc.Descendants("application").FirstOrDefault();
			if (appElement == null) return;
			var scene = new Scene(this, appElement.Parent);
			scene.Connect();
			app.MenuItems.AddRange(scene.All.OfType<NSMenuItem>());
			app.Delegate ??= scene.All.OfType<NSApplicationDelegate>().FirstOrDefault();
		}

		// As AppKit registers the classes of the app bundle at launch: those of every assembly next to the program that is built on this one, loaded yet or not.
		internal static Type ClassFor(string name, Type fallback)
		{
			if (name == null) return fallback;
			if (classes == null)
			{
				var all = new Dictionary<string, Type>();
				var self = typeof(NSObject).Assembly;
				foreach (string file in Directory.GetFiles(AppContext.BaseDirectory, "*.dll"))
				{
					Assembly a;
					try { a = Assembly.Load(AssemblyName.GetAssemblyName(file)); } catch (Exception) { continue; }
					if (a != self && !a.GetReferencedAssemblies().Any(n => n.Name == self.GetName().Name)) continue;
					Type[] types;
					try { types = a.GetTypes(); } catch (ReflectionTypeLoadException ex) { types = ex.Types.Where(t => t != null).ToArray(); }
					foreach (var t in types)
					{
						var r = t.GetCustomAttribute<RegisterAttribute>(false);
						if (r != null) all[r.Name ?? t.Name] = t;
						else if (a == self && t.IsPublic) all[t.Name] = t;
					}
				}
				classes = all;
			}
			if (classes.TryGetValue(name, out var found)) return found;
			NSApplication.SharedApplication.Print("warning: Unknown class " + name + " in Interface Builder file");
			return fallback;
		}

		internal static NSObject New(Type t)
		{
			if (t.GetConstructor(Type.EmptyTypes) != null) return (NSObject)Activator.CreateInstance(t);
			return (NSObject)Activator.CreateInstance(t, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, new object[] { IntPtr.Zero }, null);
		}

		// One instantiation of a scene: an object for each element the scene declares, then its connections.
		class Scene
		{
			readonly NSStoryboard sb;
			readonly XElement objects;
			readonly Dictionary<string, NSObject> byId = new Dictionary<string, NSObject>();
			readonly Dictionary<string, Type> outletTypes = new Dictionary<string, Type>();
			public readonly List<NSObject> All = new List<NSObject>();

			public Scene(NSStoryboard sb, XElement objects)
			{
				this.sb = sb;
				this.objects = objects;
				// An outlet typed with a subclass (e.g. a custom check box) gets that class when the element names none.
				foreach (var o in objects.Descendants("outlet"))
				{
					var src = o.Parent.Parent;
					var t = ClassFor((string)src.Attribute("customClass"), kinds.GetValueOrDefault(src.Name.LocalName));
					var p = t == null ? null : NSApplication.OutletProperties(t).FirstOrDefault(x => x.Name == (string)o.Attribute("property"));
					if (p != null) outletTypes[(string)o.Attribute("destination")] = p.PropertyType;
				}
				foreach (var e in objects.Elements()) Build(e, null, null);
			}

			public NSObject Object(XElement e) { return e == null ? null : byId.GetValueOrDefault((string)e.Attribute("id") ?? ""); }

			void Build(XElement e, NSView parentView, NSTabView tabView)
			{
				NSObject o = null;
				string id = (string)e.Attribute("id");
				if (id != null && kinds.TryGetValue(e.Name.LocalName, out var kind) && (string)e.Attribute("sceneMemberID") != "firstResponder")
				{
					var t = ClassFor((string)e.Attribute("customClass"), kind);
					if (outletTypes.TryGetValue(id, out var hint) && t.IsAssignableFrom(hint) && !hint.IsAbstract) t = hint;
					o = New(t);
					byId[id] = o;
					All.Add(o);
					Apply(e, o, parentView, tabView);
				}
				else if (e.Name == "application" && id != null) byId[id] = NSApplication.SharedApplication;
				foreach (var c in e.Elements()) Build(c, o as NSView ?? parentView, o as NSTabView ?? tabView);
			}

			static string A(XElement e, string attr)
			{
				return (string)e.Attribute(attr) ?? (string)e.Elements().FirstOrDefault(c => (string)c.Attribute("key") == "cell")?.Attribute(attr);
			}

			static nfloat F(XElement r, string a) { return nfloat.Parse((string)r.Attribute(a) ?? "0", CultureInfo.InvariantCulture); }

			/// <summary>
			/// Only visibility, frame, tag, enabled state, title and a few attributes per kind are
			/// taken; constraints, fonts and the rest are ignored, so frames stay as written in the
			/// XML with no Auto Layout applied.
			/// </summary>
			void Apply(XElement e, NSObject o, NSView parentView, NSTabView tabView)
			{
				if (o is NSView v)
				{
					if (parentView != null && !(o is NSTableHeaderView)) parentView.AddChild(v);
					v.Hidden = A(e, "hidden") == "YES";
					var r = e.Elements("rect").FirstOrDefault(x => (string)x.Attribute("key") == "frame");
					if (r != null) v.Frame = new CGRect(F(r, "x"), F(r, "y"), F(r, "width"), F(r, "height"));
				}
				string title = A(e, "title") ?? A(e, "stringValue");
				if (o is NSControl c)
				{
					c.Tag = int.Parse(A(e, "tag") ?? "0", CultureInfo.InvariantCulture);
					c.Enabled = A(e, "enabled") != "NO";
					if (title != null) c.StringValue = title;
				}
				switch (o)
				{
					case NSWindow w: w.Title = title ?? ""; break;
					case NSButton b:
						b.Title = title ?? "";
						string type = A(e, "type") ?? A(e, "buttonType");
						b.Kind = type == "check" || type == "switch" ? 1 : type == "radio" ? 2 : 0;
						b.State = A(e, "state") == "on" ? NSCellStateValue.On : NSCellStateValue.Off;
						break;
					case NSComboBox cb:
						cb.UsesDataSource = A(e, "usesDataSource") == "YES";
						foreach (var s in e.Descendants("objectValues").Elements()) cb.Add(new NSString(s.Value));
						break;
					case NSTableView t:
						t.AllowsMultipleSelection = A(e, "multipleSelection") == "YES";
						break;
					case NSTableColumn col:
						col.Title = (string)e.Attribute("title") ?? (string)e.Element("tableHeaderCell")?.Attribute("title") ?? "";
						if (e.Attribute("width") != null) col.Width = F(e, "width");
						col.SortKey = (string)e.Elements("sortDescriptor").FirstOrDefault()?.Attribute("sortKey");
						(Object(e.Parent?.Parent) as NSTableView)?.Columns.Add(col);
						break;
					case NSTabViewItem item:
						item.Label = (string)e.Attribute("label") ?? "";
						tabView?.Items.Add(item);
						break;
					case NSMenuItem m:
						m.Title = title ?? "";
						m.Tag = int.Parse((string)e.Attribute("tag") ?? "0", CultureInfo.InvariantCulture);
						m.State = (string)e.Attribute("state") == "on" ? NSCellStateValue.On : NSCellStateValue.Off;
						break;
					case NSTextView tv:
						tv.Editable = A(e, "editable") != "NO";
						// Only the plain text of the fragments is kept; their fonts and other
						// attributes are dropped.
						tv.Value = string.Concat(e.Descendants("fragment").Select(f => (string)f.Attribute("content")));
						break;
				}
			}

			NSObject Resolve(string id)
			{
				if (id == null) return null;
				if (byId.TryGetValue(id, out var o)) return o;
				var e = objects.Descendants().FirstOrDefault(x => (string)x.Attribute("id") == id);
				if (e == null || (string)e.Attribute("sceneMemberID") == "firstResponder") return null;
				if (e.Name.LocalName.EndsWith("Cell")) return byId[id] = new NSTextFieldCell { StringValue = (string)e.Attribute("title") ?? "" };
				throw new InvalidOperationException("Storyboard '" + sb.name + "': " + e.Name + " " + id + " can't be connected");
			}

			// Outlets (property -> destination) on the owning object; actions (selector, target) on the sending control or menu item.
			public void Connect()
			{
				foreach (var con in objects.Descendants("connections"))
				{
					var source = Object(con.Parent) ?? Object(con.Parent.Ancestors().FirstOrDefault(a => Object(a) != null));
					foreach (var x in con.Elements())
					{
						if (x.Name == "outlet")
						{
							string prop = (string)x.Attribute("property");
							var dest = Resolve((string)x.Attribute("destination"));
							if (source is NSApplication app && prop == "delegate") { app.Delegate = dest as NSApplicationDelegate; continue; }
							var p = NSApplication.OutletProperties(source.GetType()).FirstOrDefault(q => q.Name == prop)
								?? throw new InvalidOperationException("[" + source.GetType().Name + " setValue:forUndefinedKey:]: this class is not key value coding-compliant for the key " + prop);
							p.SetValue(source, dest);
						}
						else if (x.Name == "action")
						{
							string sel = (string)x.Attribute("selector");
							var target = Resolve((string)x.Attribute("target"));
							if (source is NSTableView t && (string)x.Attribute("trigger") == "doubleAction") { t.DoubleSelector = sel; t.ActionTarget ??= target; }
							else if (source is NSControl c) { c.ActionSelector = sel; c.ActionTarget = target; }
							else if (source is NSMenuItem m) { m.ActionSelector = sel; m.ActionTarget = target; }
						}
					}
				}
			}
		}
	}
}
