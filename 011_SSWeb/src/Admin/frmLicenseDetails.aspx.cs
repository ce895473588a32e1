/*
 * Shows the product license's key, status, expiration and site limits on a details page and wires
 * its menu buttons. Page_Load and the trial button both go through LoadDetails, which fills the
 * labels from LicensingHelper.ProductLicense and the number of configured sites.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.UI;
using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Files;
using SSWeb.HelperClasses.Licensing;
using static SSWeb.HelperClasses.Strings.Admin;
using EvbeDex.Common.Licensing;
using EvbeDex.HyperControls;
using EvbeDex.Web;
using EvbeDex.Web.WebControls;

namespace SSWeb.Admin
{
    /// <summary>
    /// Details about a specified license
    /// </summary>
    public class frmLicenseDetails : CustomPage
    {
        protected MenuBar menuItems;
        protected MenuItem btnBuyNow;
        protected MenuItem btnTrial;
        protected MenuItem btnMoreInfo;
        protected MenuItem btnCancel;
        protected UpdatePanel UP1;
        protected SettingsContainer scDetails;
        protected TextSetting lblLicenseKey;
        protected TextSetting lblFeature;
        protected TextSetting lblStatus;
        protected TextSetting lblExpiration;
        protected TextSetting lblLimits;
        protected TextSetting lblTrial;

        protected override void OnInit(EventArgs e)
        {
            // The Buy Now URL and the click handler are set before base.OnInit runs.
            btnBuyNow.NavigateUrl = ConfigFileLoader.ContentBuyNowUrl;
            btnTrial.Click += btnTrial_Click;

            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.License;

            LoadDetails();
        }

        /// <summary>
        /// The trial handler reloads the labels and then reports that no trial is available.
        /// </summary>
        private void btnTrial_Click(object sender, EventArgs e)
        {
            string product = Request.QueryString["product"] ?? "";
            LoadDetails();

            product = product.ToLowerInvariant();

            ResultFailure = GlobalStrings.NoTrialAvailable;
        }

        /// <summary>
        /// Only the "ralvelia" product, in any case, has a details page; any other or missing
        /// value redirects to the license manager.
        /// </summary>
        private void LoadDetails()
        {
            string product = (Request.QueryString["product"] ?? "").ToLowerInvariant();
            switch (product)
            {
                case "ralvelia":
                    LoadRalveLia();
                    break;
                default:
                    Response.Redirect("frmLicenseManager.aspx");
                    break;
            }
        }

        private void LoadRalveLia()
        {
            var license = LicensingHelper.ProductLicense;
            int numSites = ConfigSite.GetAll().Count();
            string activationStatus;
            // Leased is tested before trial, so a leased trial license shows as leased; the chosen
            // text is displayed only when IsActivated is true.
            if (license.IsLeasedLicense)
            {
                activationStatus = GlobalStrings.ActivatedLease;
            }
            else if (license.IsTrialLicense)
            {
                activationStatus = GlobalStrings.ActivatedTrial;
            }
            else
            {
                activationStatus = GlobalStrings.Activated;
            }
            // A key for which HasValue is false is shown as not applicable.
            lblLicenseKey.Text = license.LicenseKey.HasValue() ? license.LicenseKey : GlobalStrings.NA;
            // An expiration year after 3000 is shown as never expiring.
            lblExpiration.Text = license.ExpirationDate.Year > 3000 ? GlobalStrings.Never : license.ExpirationDate.ToShortDateString();
            lblFeature.Text = ApplicationFriendlyName;
            lblStatus.Text = license.IsActivated ? activationStatus : GlobalStrings.Disabled;
            // A MaxSites of 0 is treated as 1 and -1 as unlimited; for example, 3 sites with
            // MaxSites 0 formats LimitRange with 3 and XSites with "1".
            int maxSites = license.MaxSites == 0 ? 1 : license.MaxSites;
            lblLimits.Text = string.Format(GlobalStrings.LimitRange, numSites, string.Format(GlobalStrings.XSites, maxSites == -1 ? GlobalStrings.Unlimited : maxSites.ToString()));

            btnBuyNow.ResourceID = "@UpgradeNow";

            // No trial is offered, so the trial row reads No and both the trial and more-info
            // buttons are hidden.
            lblTrial.Text = GlobalStrings.No;
            btnTrial.Visible = false;
            btnMoreInfo.Visible = false;
        }

    }
}
