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
        string text;
        if (Authentication.SystemAdminLoggedIn || Authentication.ActiveAccount.SecurityLevel == AuthenticationSecurityLevel.SystemAdmin)
        {
            text = "SA";
        }
        else if (Authentication.ActiveAccount.SecurityLevel == AuthenticationSecurityLevel.DomainAdmin)
        {
            text = "DA";
        }
        else
        {
            text = "U";
        }
        if (string.IsNullOrEmpty(_versionForHelp))
        {
            _versionForHelp = Assembly.GetExecutingAssembly().GetName().Version.ToString(3);
        }
        string text2 = $"default.aspx?p={text}&v={_versionForHelp}&lang={Thread.CurrentThread.CurrentCulture}";
        return new Uri(new Uri(ConfigFileLoader.ContentBaseHelpUrl.TrimEnd('/') + "/"), text2).ToString();
    }
}
