/*
 * Builds the help link for the current user from their security level, the application's
 * three-part version and the current thread's culture.
 */
using System;
using System.Reflection;
using System.Threading;
using System.Web;
using System.Web.UI;
using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses.Files;

namespace SSWeb.HelperClasses.Utility;
public static class UtilityFunctions
{
    private static string _versionForHelp = "";

    public static string GetHelpUrl()
    {
        string userLevel;
        // A signed-in system admin, or an active account at system-admin level, gets SA; a domain
        // admin gets DA; anyone else gets U.
        if (Authentication.SystemAdminLoggedIn || Authentication.ActiveAccount.SecurityLevel == AuthenticationSecurityLevel.SystemAdmin)
        {
            userLevel = "SA";
        }
        else if (Authentication.ActiveAccount.SecurityLevel == AuthenticationSecurityLevel.DomainAdmin)
        {
            userLevel = "DA";
        }
        else
        {
            userLevel = "U";
        }
        if (string.IsNullOrEmpty(_versionForHelp))
        {
            // Computed once, e.g. "4.1.2", and reused on later calls.
            _versionForHelp = Assembly.GetExecutingAssembly().GetName().Version.ToString(3);
        }
        string relativeUrl = $"default.aspx?p={userLevel}&v={_versionForHelp}&lang={Thread.CurrentThread.CurrentCulture}";
        // Trailing slashes are trimmed and exactly one is added, so the relative path is appended
        // to the base path rather than replacing its last segment: a base ending in /help becomes
        // /help/default.aspx?...
        return new Uri(new Uri(ConfigFileLoader.ContentBaseHelpUrl.TrimEnd('/') + "/"), relativeUrl).ToString();
    }
}
