using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using RalveLia.Config;
using RalveLia.Config.ConfigFiles;
using EvbeDex.Web;
using SSWeb.HelperClasses;

namespace SSWeb
{
    /// <summary>A Getting Started page that gets called as the default when needed.</summary>
    public partial class Default : CustomPage
    {
        /// <summary>Arbitrary initialization code</summary>
        /// <param name="e">An event argument for page init.</param>
        protected override void OnInit(EventArgs e)
        {
            Load += Page_Load;
            base.OnInit(e);
        }

        /// <summary>Arbitrary load code</summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">An event argument for page load.</param>
        private void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.WelcomeToRalveLia;
        }

        /// <summary>Handles failure or success of initial page load. If the config file or license don't load, this page owns those views.</summary>
        /// <param name="e">An event argument for page pre-initialization.</param>
        protected override void OnPreInit(EventArgs e)
        {
            base.OnPreInit(e);
            MasterPageFile = string.Format("{0}MasterPages/{1}/Root.Master", WebPath.VirtualAppPath, Theme);
            if(AppConfigFile.Settings.WelcomeWizardProgress < 3)
                Response.Redirect("~/GettingStarted.htm");
            if (!Authentication.AuthenticatedUser.Authenticated)
                Response.Redirect("~/Login.aspx");
            // SiteID opens the shell as that site's owner for the system administrator, with
            // Client/<page> in its frame when a page is named.
            int? siteId = Request.QueryInt("SiteID");
            if (siteId.HasValue && Authentication.Impersonate(siteId.Value))
            {
                Session["RedirectURL"] = Request.QueryString["page"].HasValue() ? "Client/" + Request.QueryString["page"] : null;
                Response.Redirect("~/Default.aspx?Impersonating=true");
            }
        }
    }
}
