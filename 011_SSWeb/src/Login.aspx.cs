/*
 * Signs a site user or the system administrator in. On the first load, the page sends the visitor
 * to the getting-started page while the configured welcome wizard progress is below 3. On a click,
 * the site box is checked first, then the credentials, and only then is the old sign-in ended, the
 * new account stored and the browser redirected.
 */
using System;
using System.Web.UI.WebControls;
using EvbeDex.Web;
using SSWeb.HelperClasses;

namespace SSWeb
{
    /// <summary>
    /// Sign-in page: the system administrator (no site, or site "admin") or a user of a site.
    /// </summary>
    public partial class Login : CustomPage
    {
        protected TextBox txtSiteID;
        protected TextBox txtUsername;
        protected TextBox txtPassword;
        protected Button btnLogin;
        protected HyperLink lnkForgotPassword;

        protected override void OnInit(EventArgs e)
        {
            Load += Page_Load;
            btnLogin.Click += btnLogin_Click;
            base.OnInit(e);
        }

        private void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.Login;
            btnLogin.Text = GlobalStrings.Login;
            lnkForgotPassword.Text = HelperClasses.Strings.Login.ForgotPassword;
            if (!IsPostBack && AppConfigFile.Settings.WelcomeWizardProgress < 3)
                Response.Redirect("~/GettingStarted.htm");
        }

        private void btnLogin_Click(object sender, EventArgs e)
        {
            string site = txtSiteID.Text.Trim();
            int siteId;
            // An empty site or "admin" skips the lookup. A number is looked up as a site ID and
            // any other text as a site name, and when no site matches, the click stops with an
            // error before any password is checked.
            if (site.Length > 0 && !site.EqualsInvariant("admin") &&
                (int.TryParse(site, out siteId) ? ConfigSite.GetOneNoException(siteId) : ConfigSite.GetOneByName(site)) == null)
            {
                ResultFailure = HelperClasses.Strings.Login.ErrorInvalidSiteID;
                return;
            }

            Authentication auth = new Authentication();
            if (!auth.Authenticate(site, txtUsername.Text, txtPassword.Text))
            {
                ResultFailure = HelperClasses.Strings.Login.LoginFailed;
                return;
            }

            // This is the full sign-out that Logout passes when it is not only ending an
            // impersonation, and it runs before the new account is stored, so nothing of the
            // earlier sign-in is carried over.
            Authentication.SignOut(true);
            Authentication.AuthenticatedUser = auth;
            EventAccessHelper.CheckDefaultSettings();
            // A site user signs in through the welcome wizard, which sends an account that needs none on to the shell
            Response.Redirect(WebPath.VirtualAppPath + (auth.SiteID > 0 ? "Client/frmWelcome.aspx" : "Default.aspx"));
        }
    }
}
