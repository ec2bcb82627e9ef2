global using System;
global using System.IO;
global using AppKit;
global using Xunit;
global using G = LibLorbetoMac.modGlobals;
using LibYW7;
using yWriterMac;

namespace Mac.Tests
{
	// The tests' plumbing: typed events into the stand-in, what it showed back, and sample projects saved and opened.
	static class Driver
	{
		// Points the stand-in at the typed events (or at input); returns the writer that collects what it shows.
		public static StringWriter Type(string events, TextReader input = null)
		{
			var shown = new StringWriter();
			NSApplication.Input = input ?? new StringReader(events);
			NSApplication.Output = shown;
			return shown;
		}

		// Types the events at the window's modal loop; returns what was shown, without "\r" (console output too when asked).
		public static string Run(NSWindow window, string events, TextReader input = null, bool console = false)
		{
			return Shown(Type(events, input), console, () => NSApplication.SharedApplication.RunModalForWindow(window)).Replace("\r", "");
		}

		// Where the app's update check goes when a test starts no update server: this machine, where nothing answers.
		public const string NoUpdates = "http://127.0.0.1:9/";

		// Starts the app as the program does, its data folder at data and, unless settings is null, a settings file holding them.
		public static string Start(string data, TextReader input, string settings, bool console, params string[] args)
		{
			Environment.SetEnvironmentVariable("XDG_DATA_HOME", data);
			if (Environment.GetEnvironmentVariable("UPDATE_SERVER") == null) Environment.SetEnvironmentVariable("UPDATE_SERVER", NoUpdates);
			string ini = Path.Combine(data, "yWriterMac", "yWriterMac.ini");
			Directory.CreateDirectory(Path.GetDirectoryName(ini));
			if (settings != null) File.WriteAllText(ini, "[Settings]\nMacAlphaWarningShown=True\n" + settings);
			return Shown(Type(null, input), console, () => NSApplication.Main(args));
		}

		static string Shown(StringWriter shown, bool console, Action run)
		{
			TextWriter before = Console.Out;
			if (console) Console.SetOut(shown);
			try { run(); }
			finally { if (console) Console.SetOut(before); }
			return shown.ToString();
		}

		// Saves the project as name.yw7 in a new temp folder.
		public static clsProject Saved(clsProject p, string name = "Novel")
		{
			p.FileWithPath = Path.Combine(Directory.CreateTempSubdirectory().FullName, name + ".yw7");
			Assert.True(p.CriticalSave());
			return p;
		}

		// Loads the saved project into a shown project window.
		public static ProjectWindowController OpenProject(clsProject p)
		{
			var pwc = G.GetWindowController("frmMain", "ProjectWindowController") as ProjectWindowController;
			Assert.True(pwc.LoadProject(p.FileWithPath));
			pwc.ShowWindow(null);
			return pwc;
		}
	}
}
