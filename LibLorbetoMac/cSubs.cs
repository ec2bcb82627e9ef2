/*
 * Reads the running app's version, build number and name from the main bundle's Info.plist.
 * AppVersion and AppName log any failure and return a message text instead of throwing.
 */
using System;
using System.Reflection;
using AppKit;
using Foundation;

namespace LibLorbetoMac
{
	public static class cSubs
	{
		public static string AppVersion()
		{
			try
			{
				string Vers = NSBundle.MainBundle.ObjectForInfoDictionary("CFBundleShortVersionString").ToString();
				// For example, short version 2.1 and build 37 give "2.1.37".
				return Vers + "." + Build().ToString();
			}
			catch (Exception E)
			{
				modGlobals.cLog.AddAction(E, MethodBase.GetCurrentMethod());
				return "Error reading application version";
			}
		}

		public static int Build()
		{
			// Throws if CFBundleVersion is missing or not a whole number such as 1.0.3; only
			// AppVersion catches this.
			return int.Parse(NSBundle.MainBundle.ObjectForInfoDictionary("CFBundleVersion").ToString());
		}

		public static string AppName()
		{
			try
			{
				return NSBundle.MainBundle.ObjectForInfoDictionary("CFBundleName").ToString();
			}
			catch (Exception E)
			{
				modGlobals.cLog.AddAction(E, MethodBase.GetCurrentMethod());
				return "Error reading application build";
			}
		}



	}
}
