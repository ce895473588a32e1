using System;
using System.Web.UI;
using EvbeDex.Web;
using SSWeb.HelperClasses;

namespace SSWeb
{
    /// <summary>
    /// Ends an impersonation (logoutimpersonation=true) or the sign-in, then shows the sign-in page.
    /// </summary>
    public partial class Logout : Page
    {
        protected override void OnLoad(EventArgs e)
        {
            bool impersonationOnly = Request.QueryString["logoutimpersonation"] == "true" && Authentication.IsImpersonating;
            Authentication.SignOut(!impersonationOnly);
            if (!impersonationOnly)
                Session.Abandon();
            Response.Redirect(WebPath.VirtualAppPath + (impersonationOnly ? "Default.aspx" : "Login.aspx"));
        }
    }
}
