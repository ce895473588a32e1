/*
 * Opens an administrator's session as a chosen user of one site. On the first request the name box
 * is prefilled from the site in SiteID; OK then validates the form and checks the licence's site
 * count. If both pass, it asks Authentication.Impersonate for that user. On success the top window
 * goes to Default.aspx with Impersonating=true, and on failure a message stays in the popup.
 */
using System;
using System.Linq;
using System.Web.UI;
using EvbeDex.HyperControls;
using EvbeDex.Web;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Licensing;
using ImpersonateStrings = SSWeb.HelperClasses.Strings.Admin.Popups.frmImpersonateUser;

namespace SSWeb.Admin.Popups
{
    /// <summary>
    /// Opens the shell as a user of the site of SiteID, its owner unless another name is given.
    /// </summary>
    public class frmImpersonateUser : CustomPage
    {
        protected ButtonBarIcon btnCancel;
        protected ButtonBarIcon btnOk;
        protected SettingsContainer scUser;
        protected TextSetting txtUserName;

        /// <summary>
        /// A missing or unreadable SiteID gives 0.
        /// </summary>
        private int SiteID => Request.QueryInt("SiteID") ?? 0;

        protected override void OnInit(EventArgs e)
        {
            btnOk.Click += btnOk_Click;
            Load += Page_Load;
            base.OnInit(e);
        }

        private void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.ImpersonateUser;
            ConfigSite site = ConfigSite.GetOneNoException(SiteID);
            // This runs only on the first request, so a name typed before a postback is kept.
            // OrderByDescending on IsSiteOwner puts owners (true) first; a site with no users sets
            // the box to null.
            if (!IsPostBack && site != null)
                txtUserName.Text = site.GetUsers().OrderByDescending(u => u.IsSiteOwner).Select(u => u.UserName).FirstOrDefault();
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            // A MaxSites of -1 means no limit. For example, MaxSites 5 with 6 configured sites
            // refuses, while 5 sites proceeds to the user check.
            if (!ValidateSettings())
                return;
            // Stats of sites past the licence's number are not shown.
            if (LicensingHelper.ProductLicense.MaxSites != -1 && ConfigSite.GetAll().Length > LicensingHelper.ProductLicense.MaxSites)
                ResultFailure = ImpersonateStrings.SiteLimitExceeded;
            else if (!Authentication.Impersonate(SiteID, txtUserName.Text))
                ResultFailure = ImpersonateStrings.UserNotFound;
            else
                ScriptManager.RegisterStartupScript(this, GetType(), "OkWindow", string.Format("window.top.location.href = '{0}Default.aspx?Impersonating=true';", WebPath.VirtualAppPath), true);
        }
    }
}
