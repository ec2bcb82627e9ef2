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
			return LorbetoComURL + "versions/" + Progname + BetaString(Beta) + "_details.txt";
		}

		public string GenVersionLink(string Progname, bool Beta)
		{
			return LorbetoComURL + "versions/" + Progname + BetaString(Beta) + "_current.txt";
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
