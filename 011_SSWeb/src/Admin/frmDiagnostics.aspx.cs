/*
 * Runs a diagnostic check scoped to one site or one server and shows its progress. The query
 * string sets the scope. The start button sets options on the shared DiagThread under a lock,
 * starts it and enables Timer1. Each tick calls Refresh_Click, which reads PercentComplete and
 * Results until the check reaches 100, then stops the timer. GetScopeString turns the thread's
 * stored limits into the heading of the finished report.
 */
using System;
using System.Text;
using System.Web;
using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses;
using DiagnosticsStrings = SSWeb.HelperClasses.Strings.Admin.frmDiagnostics;

namespace SSWeb.Admin
{
    public partial class frmDiagnostics : CustomPage
    {
        #region Public Properties
        /// <summary>
        /// One static instance serves every request and user; a start while a check runs joins it.
        /// </summary>
        public static DiagnosticThread DiagThread = new DiagnosticThread();
        public int? PassedSiteID
        {
            get { return Request.QueryInt("SiteID"); }
        }

        public int? PassedServerID
        {
            get { return Request.QueryInt("ServerID"); }
        }
        #endregion

        #region System.Web.UI.Page event handlers
        protected override void OnInit(EventArgs e)
        {
            btnStartCheck.Click += btnStartCheck_Click;
            Timer1.Tick += Refresh_Click;
            Load += Page_Load;
            base.OnInit(e);
        }

        private void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.SiteDiagnostics;
            // Without a SiteID the labels use server wording, even when no ServerID was passed
            // either.
            this.lblSiteID.LabelResourceID = PassedSiteID.HasValue ? "@SiteID" : "@ServerID" ;
            this.lblSiteName.LabelResourceID = PassedSiteID.HasValue ? "@SiteName" : "@ServerName" ;

            txtResults.TextBox.ReadOnly = true;
            if (!IsPostBack)
            {
                // With neither ID, ShowServer(0) runs, and the labels stay empty if no server is
                // found.
                if (PassedSiteID.HasValue)
                    ShowSite(PassedSiteID.GetValueOrDefault());
                else
                    ShowServer(PassedServerID.GetValueOrDefault());
            }
        }
        #endregion

        #region Button event handlers
        private void btnStartCheck_Click(object sender, EventArgs e)
        {
            lock (DiagThread)
            {
                // The options and scope of a check that is already running are left as they are.
                if (DiagThread.PercentComplete == 100)
                {
                    DiagThread.DoXml = chkXML.Checked;
                    DiagThread.DoHistory = chkSiteHistory.Checked;
                    DiagThread.DoZip = chkZipFiles.Checked;
                    // A missing ID becomes 0, which GetScopeString reads as no limit on that
                    // level.
                    DiagThread.LimitToSite = PassedSiteID.GetValueOrDefault();
                    DiagThread.LimitToServer = PassedServerID.GetValueOrDefault();
                }
                DiagThread.EnsureStarted();
            }

            // Calling Refresh_Click directly shows the status at once instead of waiting for the
            // first tick.
            Timer1.Enabled = true;
            Refresh_Click(null, null);

            scQuery.Visible = false;
            scResults.Visible = true;
            btnStartCheck.Visible = false;
            btnBack.ResourceIDGlobal = "@Close";
        }
        #endregion

        #region Refresh Click/Timer
        public void Refresh_Click(Object sender, EventArgs e)
        {
            ShowShareInfo = (DiagThread.PercentComplete < 100);

            // Stopping the timer at 100 ends the polling; a new start turns it back on.
            if (DiagThread.PercentComplete == 100)
                Timer1.Enabled = false;

            var sb = new StringBuilder();
            if (DiagThread.PercentComplete == 100)
            {
                // The heading uses the limits stored on the thread, not this page's query string,
                // because the check may have been started from another page or by another user.
                var scopeString = GetScopeString(DiagThread.LimitToServer, DiagThread.LimitToSite);
                sb.AppendFormat(DiagnosticsStrings.CompletedLine + "\r\n\r\n", scopeString);
                txtStatus.Text = GlobalStrings.Complete;
            }
            else
            {
                txtStatus.Text = string.Format(GlobalStrings.PercentCompleted, DiagThread.PercentComplete);
            }
            // Results are appended while the check is still running, so partial output shows
            // during progress.
            sb.Append(DiagThread.Results);
            txtResults.Text = sb.ToString();
        }
        #endregion

        #region Helper Methods
        private void ShowSite(int siteId)
        {
            var si = ConfigSite.GetOne(siteId);

            if (si == null)
                return;

            lblSiteID.Text = si.ID.ToString();
            lblSiteName.Text = si.Name;
        }

        private void ShowServer(int serverId)
        {
            var si = ConfigServer.GetOne(serverId);
            
            if (si == null)
                return;

            lblSiteID.Text = si.ID.ToString();
            lblSiteName.Text = si.Name;
        }

        /// <summary>
        /// The site takes precedence: with siteId 5 and serverId 2 the site text is returned. An ID
        /// that no longer resolves is shown as its number, and 0 for both returns AllSites.
        /// </summary>
        public string GetScopeString(int serverId, int siteId)
        {
            if (siteId != 0)
            {
                var si = ConfigSite.GetOne(siteId);
                return si != null
                    ? string.Format(DiagnosticsStrings.SiteX, si.Name)
                    : string.Format(DiagnosticsStrings.SiteX, siteId);
            }
            
            if (serverId != 0)
            {
                var si = ConfigServer.GetOne(serverId);
                return si != null
                    ? string.Format(DiagnosticsStrings.AllSitesForServerX, si.Name)
                    : string.Format(DiagnosticsStrings.AllSitesForServerX, serverId);
            }

            return DiagnosticsStrings.AllSites;
        }
        #endregion
    }
}
