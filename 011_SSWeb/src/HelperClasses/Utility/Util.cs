/*
 * Builds the help-site URL from the configured base, a user-level code, the application version
 * and the current thread's culture.
 */
using System.Reflection;
using System.Threading;
using RalveLia;
using RalveLia.Config;
using EvbeDex.Web;

namespace SSWeb.HelperClasses.Utility
{
	public class Util
	{
		private static string _versionForHelp = "";

		public static string GetHelpUrl()
		{
			// The default is "U", and a logged-in system admin overrides every level with "SA".
			var userlevel = "U";
			switch (Authentication.ActiveAccount.SecurityLevel)
			{
				case AuthenticationSecurityLevel.DomainAdmin:
					userlevel = "DA";
					break;
				case AuthenticationSecurityLevel.User:
					userlevel = "U";
					break;
				case AuthenticationSecurityLevel.SystemAdmin:
					userlevel = "SA";
					break;
			}
			if (Authentication.SystemAdminLoggedIn)
				userlevel = "SA";

			// A slash is added only when missing. For example, a base ending in "help" becomes
			// "help/default.aspx".
			string baseUrl = string.Format("{0}{1}default.aspx", Global.Content_BaseHelpUrl,
			                               Global.Content_BaseHelpUrl.EndsWith("/") ? "" : "/");
			string help = string.Format("{0}?p={1}&v={2}&lang={3}", baseUrl, userlevel, VersionForHelp,
			                            Thread.CurrentThread.CurrentCulture.ToString());

			return help;
		}

		public static string VersionForHelp
		{
			get
			{
				if (string.IsNullOrEmpty(_versionForHelp))
				{
					_versionForHelp = Assembly.GetExecutingAssembly().GetName().Version.ToString(3);
				}
				return _versionForHelp;
			}
		}
	}
}
