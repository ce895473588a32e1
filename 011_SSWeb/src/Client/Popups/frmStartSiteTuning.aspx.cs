/*
 * Collects the site address for site tuning, stores it in the tuning settings and starts a tuning
 * run for the current site.
 */
using System;
using System.Web.SessionState;
using System.Web.UI;
using SSWeb.HelperClasses;

namespace SSWeb.Client.Popups
{
    public partial class frmStartSiteTuning : CustomPage
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.SiteTuning;
            if (!IsPostBack)
                InitializeControls();
            txtSiteUrl.Focus();
        }

        protected override void OnInit(EventArgs e)
        {
            btnSave.Click += btnSave_Click;
            Load += Page_Load;
            base.OnInit(e);
        }

        private void InitializeControls()
        {
            var tuning = ServiceCommunication.GetSiteTuningSetting();
            // A stored url holding the literal text null falls back to the site's domain URL.
            var url = tuning.url == "null" ? SiteSettings.DomainUrl : tuning.url;
            txtSiteUrl.Text = url;
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            if (!ValidateSettingsAndResize())
                return;
            var tuning = ServiceCommunication.GetSiteTuningSetting();
            string url = txtSiteUrl.Text.Trim();
            url = url.ToLower().StartsWith("http") ? url : "http://" + url;
            tuning.url = url;
            // The site's domain URL is filled from this address only while it is still blank. An
            // existing domain URL is left unchanged.
            if (SiteSettings.DomainUrl.Trim() == "")
            {
                SiteSettings.DomainUrl = url;
                SiteSettings.Save();
            }
            ServiceCommunication.SetSiteTuning(tuning);
            // The tuning settings are stored before the start call, so the new url is already in
            // place when tuning is requested.
            ServiceCommunication.StartSiteTuning(CurrentSite.ID);
            ScriptManager.RegisterStartupScript(Page, GetType(), "StartScan", "ClosePopup();", true);
        }
    }
}
