/*
 * Opens web pages with the system's default handler and builds the addresses of update files,
 * whose base address can be overridden.
 */
using LibLorbeto;
using Foundation;
using AppKit;

namespace LibLorbetoMac
{
	public class clsWWW
	{
		string LorbetoComURL = "http://www.vendor-site.example/";
		string LorbetoComAuURL = "http://www.vendor-site-au.example/";

		public clsWWW()
		{
		}

		public void WebSiteVisit (string URL)
		{
			NSError Err = new NSError();
			NSWorkspace.SharedWorkspace.OpenURL(NSUrl.FromString(URL), NSWorkspaceLaunchOptions.Async, new NSDictionary(), out Err);
		}

		public void VisitLorbetoCom(string Page)
		{
			WebSiteVisit(LorbetoComURL + Page);
		}

		public string GenDetailsLink(string Progname, bool Beta)
		{
			// For "Foo" with Beta set, this gives the base address followed by
			// "versions/FooBeta_details.txt".
			return UpdateBaseURL() + "versions/" + Progname + BetaString(Beta) + "_details.txt";
		}

		public string GenVersionLink(string Progname, bool Beta)
		{
			// Follows the same pattern as the details link but ends in "_current.txt".
			return UpdateBaseURL() + "versions/" + Progname + BetaString(Beta) + "_current.txt";
		}

		// The environment variable UPDATE_SERVER or the setting UpdateServer, when present, replaces the vendor's address.
		string UpdateBaseURL()
		{
			string URL = System.Environment.GetEnvironmentVariable("UPDATE_SERVER");
			if (string.IsNullOrEmpty(URL)) URL = modGlobals.cSettings.sGet("UpdateServer", "");
			if (string.IsNullOrEmpty(URL)) return LorbetoComURL;
			// A slash is added when one is missing, so that "versions/" joins correctly; the
			// vendor fallback already ends in one.
			return URL.EndsWith("/") ? URL : URL + "/";
		}

		string BetaString(bool Beta)
		{
			if (Beta)
			{
				return "Beta";
			}
			else
			{
				return "";
			}
		}
	}
}
