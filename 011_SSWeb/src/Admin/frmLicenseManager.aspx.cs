/*
 * Lists product licenses in a grid, with menu and context-menu actions for activating, refreshing
 * activation, viewing details and buying. Page_Load resets a redirect cookie, sets which buttons
 * show, builds the context menu and calls GenerateGrid. GenerateGrid binds the single row built by
 * CreateRalveLiaRow. That row's Uid, RalveLia, is the value the checkbox and URL columns carry,
 * and frmLicenseDetails accepts it because it lowercases the product before matching.
 */
using System;
using System.Collections.Generic;
using System.Linq;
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
    /// Interface for managing product licences
    /// </summary>
    public class frmLicenseManager : CustomPage
    {
        protected MenuBar menuItems;
        protected MenuItem btnActivate;
        protected MenuItem btnReactivate;
        protected MenuItem btnDetails;
        protected MenuItem btnBuyNow;
        protected MenuItem btnTrial;
        protected MenuContext contextMenu;
        protected System.Web.UI.UpdatePanel UP1;
        protected HyperGrid HyperGrid1;

        private bool _showTrials = false;

        protected override void OnInit(EventArgs e)
        {
            // Activate runs a client-side script that opens the activation popup under the
            // application's virtual path instead of posting back.
            btnActivate.ClientSideCommand = string.Format("SpawnHyperWindow('{0}Admin/Popups/frmActivate.aspx', 500, 300, null)", WebPath.VirtualAppPath);
            btnReactivate.Click += btnReactivate_Click;
            btnDetails.Click += btnDetails_Click;
            btnBuyNow.NavigateUrl = ConfigFileLoader.ContentBuyNowUrl;
            btnTrial.Click += btnTrial_Click;

            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            try
            {
                // A doLicenseRedirect cookie value of true is turned to false; a missing value is
                // left alone, and any failure while reading or writing it is ignored.
                string doRedirect = CookieParser.GetCookieHashValue(Request, "doLicenseRedirect");
                if (string.IsNullOrEmpty(doRedirect) == false)
                {
                    if (doRedirect.EqualsInvariant("true"))
                    {
                        CookieParser.SetCookieHashValue(Context, "doLicenseRedirect", "false");
                    }
                }
            }
            catch { }

            Title = GlobalStrings.Licensing;

            _showTrials = false;

            // Reactivate shows only when a license key is currently stored.
            btnReactivate.Visible = string.IsNullOrEmpty(LicensingHelper.CurrentLicenseKey) == false;

            contextMenu.CreateContext(HyperGrid1, null, new [] { btnActivate, btnReactivate, btnDetails, btnBuyNow, btnTrial });
            // With _showTrials false, the trial button stays hidden and the trial column in
            // GenerateGrid is hidden too.
            btnTrial.Visible = _showTrials;

            GenerateGrid();
        }

        protected void btnTrial_Click(object sender, EventArgs e)
        {
            try
            {
                // Single throws unless exactly one row is checked; the catch then swallows the
                // error, so no message is shown in that case.
                string key = HyperGrid1.CheckedRows.Single().ToLowerInvariant();
                
                ResultFailure = GlobalStrings.NoTrialAvailable;
            }
            catch { }
        }

        /// <summary>
        /// Opens the details of the checked product, as double-clicking its row does; the grid's
        /// one row is the product's own.
        /// </summary>
        protected void btnDetails_Click(object sender, EventArgs e)
        {
            // If several rows are checked, only the first is used.
            Response.Redirect("frmLicenseDetails.aspx?product=" + (HyperGrid1.CheckedRows.FirstOrDefault() ?? "RalveLia"));
        }

        private void GenerateGrid()
        {
            HyperGrid1.Columns = new List<HGDataColumn>
            {
			    new HGCheckBoxColumn("Uid"),
			    new HGUrlColumn("Uid", "frmLicenseDetails.aspx?product={0}"),
                new HGDataColumn("Description", GlobalStrings.Feature),
                new HGDataColumn("Status", GlobalStrings.Status),
                new HGDataColumn("Expiration", GlobalStrings.Expiration),
                new HGDataColumn("Limits", GlobalStrings.Limits),
                new HGBooleanColumn("Trial", GlobalStrings.TrialAvailable)
                {
                    Visible = _showTrials
                }
		    };
            // Double-clicking uses Columns[1], the URL column, so reordering the column list
            // changes which column this cast picks.
            HyperGrid1.DoubleClickUrlColumn = (HGUrlColumn)HyperGrid1.Columns[1];

            var licenseItems = new List<LicenseItem>();

            // Add the RalveLia row
            licenseItems.Add(CreateRalveLiaRow());

            // Rows that came back null are dropped before binding.
            licenseItems = licenseItems.Where(r => r != null).ToList();

            HyperGrid1.DataSource = licenseItems;
            HyperGrid1.DataBind();
        }

        protected void btnReactivate_Click(object sender, EventArgs e)
        {
            var result = LicensingHelper.RefreshActivation();
            switch (result.ResultCode)
            {
                case ActivationResultCodes.OK:
                    // On OK, the refreshed license key, encrypted activation key and signature are
                    // stored, and then the friendly name is refreshed; every other result code
                    // reports a failure.
                    LicensingHelper.CurrentLicenseKey = result.LicenseData.LicenseKey;
                    LicensingHelper.CurrentActivationKey = result.LicenseData.EncryptedActivationKey;
                    LicensingHelper.CurrentActivationSignature = result.LicenseData.ActivationSignature;
                    RefreshApplicationFriendlyName();
                    ResultSuccess = SSWeb.HelperClasses.Strings.Admin.frmLicenseManager.LicenseRefreshed;
                    break;

                default:
                    ResultFailure = SSWeb.HelperClasses.Strings.Admin.frmLicenseManager.UnableToRefresh;
                    break;
            }
        }

        /// <summary>
        /// Grid columns bind to these properties by name. Feature is set on each row but has no
        /// column of its own; the Feature header sits on the Description column.
        /// </summary>
        private class LicenseItem
        {
            public string Uid { get; set; }
            public string Feature { get; set; }
            public string Description { get; set; }
            public string Status { get; set; }
            public string Expiration { get; set; }
            public string Limits { get; set; }
            public bool Trial { get; set; }
        }

        private LicenseItem CreateRalveLiaRow()
        {
            var license = LicensingHelper.ProductLicense;
            // Plain Activated is the default, which leased and then trial override; the text shows
            // only for an activated license.
            string activationStatus = GlobalStrings.Activated;
            if (license.IsLeasedLicense)
            {
                activationStatus = GlobalStrings.ActivatedLease;
            }
            else if (license.IsTrialLicense)
            {
                activationStatus = GlobalStrings.ActivatedTrial;
            }
            int numSites = ConfigSite.GetAll().Count();
            var item = new LicenseItem
            {
                Uid = "RalveLia",
                Description = CustomPage.ApplicationFriendlyName,
                Feature = GlobalStrings.ProductName_Short,
                Status = license.IsActivated ? activationStatus : GlobalStrings.Disabled,
                Expiration = license.ExpirationDate.Year > 3000 ? GlobalStrings.Never : license.ExpirationDate.ToShortDateString(),
                Limits = string.Format(GlobalStrings.LimitRange, numSites, string.Format(GlobalStrings.XSites, (license.MaxSites == 0 ? 1 : license.MaxSites) == -1 ? GlobalStrings.Unlimited : (license.MaxSites == 0 ? 1 : license.MaxSites).ToString())),
                Trial = false,
            };
            return item;
        }
    }
}
