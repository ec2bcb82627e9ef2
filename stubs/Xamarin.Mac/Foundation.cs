// Stand-in for the macOS host (Xamarin.Mac Foundation, CoreGraphics and empty runtime namespaces): holds state only.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using AppKit;

// The code only names these namespaces in using directives; one type each makes them exist.
namespace ObjCRuntime { public static class Runtime { } }
namespace CoreFoundation { public static class CFRunLoop { } }
namespace CoreAnimation { public class CALayer { } }

namespace CoreGraphics
{
	public struct CGRect
	{
		public nfloat X, Y, Width, Height;
		public CGRect(nfloat x, nfloat y, nfloat width, nfloat height) { X = x; Y = y; Width = width; Height = height; }
		public override string ToString() { return "{" + X + "," + Y + "," + Width + "," + Height + "}"; }
	}
}

namespace Foundation
{
	[AttributeUsage(AttributeTargets.Class)]
	public sealed class RegisterAttribute : Attribute
	{
		public string Name;
		public bool IsWrapper;
		public RegisterAttribute() { }
		public RegisterAttribute(string name) { Name = name; }
		public RegisterAttribute(string name, bool isWrapper) { Name = name; IsWrapper = isWrapper; }
	}

	[AttributeUsage(AttributeTargets.Property)]
	public sealed class OutletAttribute : Attribute
	{
		public string Name;
		public OutletAttribute() { }
		public OutletAttribute(string name) { Name = name; }
	}

	public class ExportAttribute : Attribute
	{
		public string Selector;
		public ExportAttribute() { }
		public ExportAttribute(string selector) { Selector = selector; }
	}

	[AttributeUsage(AttributeTargets.Method)]
	public sealed class ActionAttribute : ExportAttribute
	{
		public ActionAttribute() { }
		public ActionAttribute(string selector) : base(selector) { }
	}

	public class NSObject : IDisposable
	{
		static long lastHandle;
		readonly IntPtr handle;

		/// <summary>
		/// Handle is a per-process counter value, not the address of an Objective-C object as in
		/// Xamarin.Mac, so it can't be handed to native code.
		/// </summary>
		public NSObject() { handle = new IntPtr(System.Threading.Interlocked.Increment(ref lastHandle)); }
		/// <summary>
		/// The given handle is ignored and a fresh counter value is taken, unlike Xamarin.Mac,
		/// where this constructor wraps the existing native object.
		/// </summary>
		public NSObject(IntPtr handle) : this() { }

		public IntPtr Handle { get { return handle; } }
		public virtual string DebugDescription { get { return ToString(); } }

		public static NSObject FromObject(object obj)
		{
			if (obj == null) return null;
			// Any value that isn't already an NSObject becomes an NSString of its invariant text
			// here, whereas Xamarin.Mac turns numbers and booleans into NSNumber.
			return obj as NSObject ?? new NSString(Convert.ToString(obj, CultureInfo.InvariantCulture));
		}

		public void InvokeOnMainThread(Action action) { NSApplication.SharedApplication.RunOnMain(action, true); }
		public void BeginInvokeOnMainThread(Action action) { NSApplication.SharedApplication.RunOnMain(action, false); }
		/// <summary>
		/// This and DidChangeValue are empty here, so no key-value observers hear of changes,
		/// unlike Foundation.
		/// </summary>
		public void WillChangeValue(string key) { }
		public void DidChangeValue(string key) { }
		public void Dispose() { Dispose(true); }
		protected virtual void Dispose(bool disposing) { }
	}

	public class NSString : NSObject
	{
		readonly string value;
		public NSString(string str) { value = str ?? ""; }
		public override string ToString() { return value; }
		public override bool Equals(object obj) { return obj is NSString s && s.value == value; }
		public override int GetHashCode() { return value.GetHashCode(); }
		public static implicit operator string(NSString str) { return str?.value; }
	}

	public enum NSStringEncoding : ulong { ASCIIStringEncoding = 1, UTF8StringEncoding = 4 }

	public class NSData : NSObject
	{
		internal byte[] Bytes;
		internal NSData(byte[] bytes) { Bytes = bytes; }

		public static NSData FromString(string s, NSStringEncoding encoding) { return new NSData(Enc(encoding).GetBytes(s ?? "")); }
		public NSString ToString(NSStringEncoding encoding) { return new NSString(Enc(encoding).GetString(Bytes)); }
		public override string ToString() { return Encoding.UTF8.GetString(Bytes); }
		public static implicit operator NSData(string s) { return s == null ? null : new NSData(Encoding.UTF8.GetBytes(s)); }
		static Encoding Enc(NSStringEncoding e) { return e == NSStringEncoding.ASCIIStringEncoding ? Encoding.ASCII : Encoding.UTF8; }
	}

	public class NSDictionary : NSObject { }

	public class NSError : NSObject
	{
		readonly string description = "";
		public NSError() { }
		internal NSError(string text) { description = text; }
		public override string DebugDescription { get { return description; } }
		public override string ToString() { return description; }
	}

	public class NSNotification : NSObject { }

	public struct NSRange
	{
		public nint Location, Length;
		public NSRange(nint location, nint length) { Location = location; Length = length; }
	}

	public class NSUrl : NSObject
	{
		readonly string url;
		public NSUrl(string urlString) { url = urlString; }
		public static NSUrl FromString(string s) { return s == null ? null : new NSUrl(s); }
		internal static NSUrl FromPath(string path) { return new NSUrl("file://" + path.Replace("%", "%25").Replace(" ", "%20")); }
		public string Path { get { return url.StartsWith("file://") ? Uri.UnescapeDataString(url.Substring(7)) : new Uri(url).AbsolutePath; } }
		/// <summary>
		/// Always grants access in this stub; Foundation returns false when access can't be
		/// obtained.
		/// </summary>
		public bool StartAccessingSecurityScopedResource() { return true; }
		public override string ToString() { return url; }
	}

	public class NSIndexSet : NSObject
	{
		internal readonly SortedSet<nuint> Items;
		internal NSIndexSet(IEnumerable<nuint> items) { Items = new SortedSet<nuint>(items); }
		public static NSIndexSet FromArray(int[] items) { return new NSIndexSet(items.Select(i => (nuint)i)); }
		public bool Contains(nuint index) { return Items.Contains(index); }
		public nuint Count { get { return (nuint)Items.Count; } }
		public nuint FirstIndex { get { return Items.Count == 0 ? (nuint)nint.MaxValue : Items.Min; } }
		public override string ToString() { return "[" + string.Join(",", Items) + "]"; }
	}

	public static class NSKeyedArchiver
	{
		public static NSData ArchivedDataWithRootObject(NSObject root)
		{
			// Only an NSIndexSet can be archived, as tagged text rather than NSKeyedArchiver's
			// binary property list; any other root throws InvalidCastException at this cast.
			var set = (NSIndexSet)root;
			return "NSIndexSet:" + string.Join(",", set.Items);
		}
	}

	public static class NSKeyedUnarchiver
	{
		public static NSObject UnarchiveObject(NSData data)
		{
			string s = data?.ToString() ?? "";
			// Data not written by ArchivedDataWithRootObject above gives null rather than being
			// decoded as a keyed archive.
			if (!s.StartsWith("NSIndexSet:")) return null;
			return new NSIndexSet(s.Substring(11).Split(',', StringSplitOptions.RemoveEmptyEntries).Select(x => (nuint)ulong.Parse(x)));
		}
	}

	public class NSBundle : NSObject
	{
		static NSBundle main;
		Dictionary<string, string> info;

		public static NSBundle MainBundle { get { return main ??= new NSBundle(); } }

		public NSObject ObjectForInfoDictionary(string key)
		{
			return InfoDictionary.TryGetValue(key, out var v) ? new NSString(v) : null;
		}

		// Info.plist next to the program (copied there by the app project), read as a flat dict of strings.
		internal Dictionary<string, string> InfoDictionary
		{
			get
			{
				if (info != null) return info;
				info = new Dictionary<string, string>();
				string file = System.IO.Path.Combine(AppContext.BaseDirectory, "Info.plist");
				if (!File.Exists(file)) return info;
				var dict = System.Xml.Linq.XDocument.Load(file).Root?.Element("dict");
				string key = null;
				foreach (var e in dict?.Elements() ?? Enumerable.Empty<System.Xml.Linq.XElement>())
				{
					if (e.Name == "key") key = e.Value;
					else if (key != null) { info[key] = e.Name == "true" || e.Name == "false" ? e.Name.LocalName : e.Value; key = null; }
				}
				return info;
			}
		}
	}

	public class NSFileManager : NSObject
	{
		public static NSFileManager DefaultManager { get; } = new NSFileManager();

		public string[] GetDirectoryContent(string path, out NSError error)
		{
			error = null;
			if (!Directory.Exists(path))
			{
				error = new NSError("The folder \u201C" + System.IO.Path.GetFileName(path) + "\u201D doesn\u2019t exist.");
				return null;
			}
			return Directory.GetFileSystemEntries(path).Select(System.IO.Path.GetFileName).OrderBy(n => n, StringComparer.Ordinal).ToArray();
		}
	}

	public class NSDate : NSObject
	{
		internal readonly DateTime Utc;
		internal NSDate(DateTime utc) { Utc = utc; }
		public override string ToString() { return Utc.ToString("yyyy-MM-dd HH:mm:ss +0000", CultureInfo.InvariantCulture); }
		public override bool Equals(object obj) { return obj is NSDate d && d.Utc == Utc; }
		public override int GetHashCode() { return Utc.GetHashCode(); }
	}

	public enum NSCalendarUnit : ulong { Year = 4, Month = 8, Day = 16, Hour = 32, Minute = 64, Second = 128, Nanosecond = 32768 }

	public class NSDateComponents : NSObject
	{
		public nint Year { get; set; }
		public nint Month { get; set; }
		public nint Day { get; set; }
		public nint Hour { get; set; }
		public nint Minute { get; set; }
		public nint Second { get; set; }
		public nint Nanosecond { get; set; }
	}

	public class NSCalendar : NSObject
	{
		public static NSCalendar CurrentCalendar { get; } = new NSCalendar();

		public nint GetComponentFromDate(NSCalendarUnit unit, NSDate date)
		{
			DateTime t = date.Utc.ToLocalTime();
			switch (unit)
			{
				case NSCalendarUnit.Year: return t.Year;
				case NSCalendarUnit.Month: return t.Month;
				case NSCalendarUnit.Day: return t.Day;
				case NSCalendarUnit.Hour: return t.Hour;
				case NSCalendarUnit.Minute: return t.Minute;
				case NSCalendarUnit.Second: return t.Second;
				default: return (nint)(t.Ticks % TimeSpan.TicksPerSecond * 100);
			}
		}

		public NSDate DateFromComponents(NSDateComponents c)
		{
			var t = new DateTime((int)c.Year, (int)c.Month, (int)c.Day, (int)c.Hour, (int)c.Minute, (int)c.Second, DateTimeKind.Local);
			return new NSDate(t.AddTicks(c.Nanosecond / 100).ToUniversalTime());
		}
	}

	public class NSSortDescriptor : NSObject
	{
		public NSSortDescriptor(string key, bool ascending) { Key = key; Ascending = ascending; }
		public string Key { get; }
		public bool Ascending { get; }
	}
}
