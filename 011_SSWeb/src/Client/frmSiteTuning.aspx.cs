namespace SSWeb.Client
{
    using System;
    using System.Web;
    using System.Web.Services;
    using System.Web.UI;

    using EvbeDex.Common;
    using EvbeDex.Web;
    using EvbeDex.Web.Controls;
    using EvbeDex.Web.HttpHandlers;
    using EvbeDex.Web.WebControls;

    using SSWeb.HelperClasses;

    using RalveLia.Config.ConfigFiles;
    using RalveLia.Config.SiteTuning;

    /// <summary>
    /// Code behind for the frmSiteTuning.aspx page.
    /// </summary>
    public class frmSiteTuning : CustomPage
    {
        #region Constants and Fields

        /// <summary>
        /// MenuBar for the SiteTuning page
        /// </summary>
        protected MenuBar menuItems;

        /// <summary>
        /// Update MenuItem protected
        /// </summary>
        protected MenuItem UpdateStatus;

        /// <summary>
        /// The scan now menu item.
        /// </summary>
        protected MenuItem btnScanNow;

        /// <summary>
        /// Update MenuItem
        /// </summary>
        protected MenuItem btnScanStarted;

        /// <summary>
        /// The button that stops scanning
        /// </summary>
        protected MenuItem btnStopScan;

        /// <summary>
        /// An UpdatePanel on the page
        /// </summary>
        protected UpdatePanel UpdatePanel5;

        /// <summary>
        /// The TiledItem that represents the Details section
        /// </summary>
        protected TiledItem detailItems;

        /// <summary>
        /// The TiledItem that represents the Result section
        /// </summary>
        protected TiledItem resultItems;

        #endregion

        #region Properties

        /// <summary>
        /// Property for retrieving set Site ID
        /// </summary>
        protected int TheSiteID
        {
            get
            {
                return CurrentSite.ID;
            }
        }

        #endregion

        #region Public Methods and Operators

        public class TuningDetails
        {
            public string StartUrl { get; set; }

            public string Status { get; set; }

            public string InternalPages { get; set; }

            public string ExternalPages { get; set; }

            public string HighErrors { get; set; }

            public string MediumErrors { get; set; }

            public string LowErrors { get; set; }

            public bool IsDone { get; set; }
        }

        /// <summary>
        /// Attaches an event handler to fire when the page is initialized
        /// </summary>
        /// <param name="e">The event args.</param>
        protected override void OnInit(EventArgs e)
        {
            ((EvbeDex.MasterPages.V5.Inner)Master).EnablePageMethods();

            CommonCssHandler.RegisterCommonCssFile(this, "Reporting/");

            this.btnScanStarted.Click += new EventHandler(this.btnScanStarted_Click);
            this.btnStopScan.Click += new EventHandler(this.btnStopScan_Click);

            this.UpdateStatus.Click += this.UpdateStatus_Click;
            base.OnInit(e);
        }

        #endregion

        #region Methods

        /// <summary>
        /// Event that occurs when the refresh link is clicked.
        /// </summary>
        /// <param name="sender">The object raising the event.</param>
        /// <param name="e">The event args.</param>
        private void lnkRefresh_Click(object sender, EventArgs e)
        {
            this.UpdateStatus_Click(sender, e);
        }

        /// <summary>
        /// Page load for SiteTuning page
        /// </summary>
        /// <param name="sender">sender object</param>
        /// <param name="e">EventArgs params</param>
        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.SiteTuningOverview;

            if (IsPostBack)
            {
                return;
            }

            this.lnkRefresh_Click(sender, e);
        }

        /// <summary>
        /// Handles the Click event of the UpdateStatus control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
        private void UpdateStatus_Click(object sender, EventArgs e)
        {
            this.SetControlValues();
        }

        [WebMethod]
        public static TuningDetails UpdateData(int siteId)
        {
            if (siteId != Authentication.ActiveAccount.SiteID)
                throw new HttpException(403, "Forbidden");
            TuningDetails details = new TuningDetails();
            try
            {
                ConfigSiteTuning stuning = ServiceCommunication.GetSiteTuningSetting(siteId);
                SiteTuningErrors errors = SiteTuningErrors(siteId);
                ConfigSiteSettings settings = ConfigSiteSettings.GetOne(siteId);

                details.StartUrl = HttpUtility.HtmlEncode(stuning.url == "null" ? (settings.DomainUrl == "" ? GlobalStrings.NA : settings.DomainUrl) : stuning.url);

                details.IsDone = true;
                if (stuning.status.StartsWith("Scanning") ||
                    stuning.status.StartsWith("Queued"))
                {
                    details.IsDone = false;
                }

                if (!stuning.status.StartsWith("Scanning"))
                {
                    details.Status = HttpUtility.HtmlEncode(GetSiteTuningStatus(stuning.status));
                    details.InternalPages = stuning.pages == -1 ? "0" : stuning.pages.ToString("n0");
                    details.ExternalPages = stuning.externalPages == -1 ? "0" : stuning.externalPages.ToString("n0");
                }
                else
                {
                    string[] parts = stuning.status.SplitAndTrim(',');
                    if (parts.Length > 5)
                    {
                        details.Status = HttpUtility.HtmlEncode(parts[0]) + " - " + HttpUtility.HtmlEncode(parts[5]);
                        details.InternalPages = string.Format(GlobalStrings.CrawledUnCrawled, parts[1], parts[2]);
                        details.ExternalPages = string.Format(GlobalStrings.LimitRange, parts[3], parts[4]);
                    }
                    else
                    {
                        details.Status = HttpUtility.HtmlEncode(parts[0]);
                        details.InternalPages = "0";
                        details.ExternalPages = "0";
                        details.HighErrors = "0";
                        details.MediumErrors = "0";
                        details.LowErrors = "0";
                        return details;
                    }
                }

                details.HighErrors = errors.High.ToString("n0");
                details.MediumErrors = errors.Medium.ToString("n0");
                details.LowErrors = errors.Low.ToString("n0");
            }
            catch
            {
            }

            return details;
        }

        protected static SiteTuningErrors SiteTuningErrors(int siteId)
        {
            if (siteId <= 0)
                return null;
            return ServiceCommunication.GetSiteTuningErrors(siteId);
        }

        private void SetControlValues()
        {
            TuningDetails details = UpdateData(CurrentSite.ID);
            
            this.detailItems.HeaderText = GlobalStrings.Details;
            this.detailItems.AddSubHeader(GlobalStrings.SiteName, this.SiteSettings.DomainName);
            this.detailItems.AddSubHeader(GlobalStrings.StartUrl, "<nobr id='StartUrl'>" + details.StartUrl + "</nobr>");
            this.detailItems.AddSubHeader(GlobalStrings.Status, "<nobr id='Status'>" + details.Status + "</nobr>");
            this.detailItems.AddSubHeader(GlobalStrings.InternalPages, "<nobr id='InternalPages'>" + details.InternalPages + "</nobr>");
            this.detailItems.AddSubHeader(GlobalStrings.ExternalLinks, "<nobr id='ExternalPages'>" + details.ExternalPages + "</nobr>");

            this.resultItems.HeaderText = GlobalStrings.Issues;
            this.resultItems.AddSubHeader(string.Format(GlobalStrings.SiteTuningSeverityFormatter, GlobalStrings.High), "<nobr id='HighErrors'>" + details.HighErrors + "</nobr>");
            this.resultItems.AddSubHeader(string.Format(GlobalStrings.SiteTuningSeverityFormatter, GlobalStrings.Medium), "<nobr id='MediumErrors'>" + details.MediumErrors + "</nobr>");
            this.resultItems.AddSubHeader(string.Format(GlobalStrings.SiteTuningSeverityFormatter, GlobalStrings.Low), "<nobr id='LowErrors'>" + details.LowErrors + "</nobr>");

            ScriptManager.RegisterStartupScript(this, this.GetType(), "update", string.Format("Update({0});", TheSiteID), true);
        }

        /// <summary>
        /// Helper method used above to determine the status text.
        /// </summary>
        /// <param name="s">The status string.</param>
        /// <returns>The status string</returns>
        private static string GetSiteTuningStatus(string s)
        {
            if (s == "null")
            {
                return GlobalStrings.SiteTuningNotStarted;
            }

            if (s == "Queued")
            {
                return GlobalStrings.TuningQueued;
            }

            if (!s.StartsWith("Scanning"))
            {
                return s.Replace(s, EvbeDex.Common.ResourceManager.GetGlobalResourceString("@" + s));
            }

            return s;
        }

        /// <summary>
        /// Scan has started
        /// </summary>
        /// <param name="sender">sender object</param>
        /// <param name="e">EventArgs params</param>
        private void btnScanStarted_Click(object sender, EventArgs e)
        {
            ServiceCommunication.GetSiteTuningSetting(CurrentSite.ID);
            this.UpdateStatus_Click(sender, e);
        }

        /// <summary>
        /// Stops the scan
        /// </summary>
        /// <param name="sender">sender object</param>
        /// <param name="e">EventArgs params</param>
        private void btnStopScan_Click(object sender, EventArgs e)
        {
            ServiceCommunication.StopSiteTuning(CurrentSite.ID);
            this.UpdateStatus_Click(sender, e);
        }

        #endregion
    }
}
