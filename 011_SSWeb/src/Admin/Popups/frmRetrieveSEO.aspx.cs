/*
 * Lets an administrator force SEO retrieval for one or more sites passed as a comma-separated
 * SiteIDs query value. On first load, a single selected site has its current retrieval status
 * fetched from the service, which chooses the message shown and whether OK is offered; with
 * several sites a freshly constructed status and the generic message are used. OK asks the service
 * to force retrieval for each positive site ID, then closes the popup.
 */
using RalveLia.Config.SEO;
using SSWeb.HelperClasses;
using static SSWeb.HelperClasses.Strings;
using System;
using System.Web;
using System.Web.UI;

namespace SSWeb.Admin.Popups
{
    /// <summary>
    /// Retrieves seo for a site
    /// </summary>
    public class frmRetrieveSEO : CustomPage
    {
        protected EvbeDex.Web.Controls.ButtonBarIcon btnCancel;
        protected EvbeDex.Web.Controls.ButtonBarIcon btnOk;
        protected EvbeDex.HyperControls.TextSetting lblRetrieveSeo;

        /// <summary>
        /// Gets the site ID(s) to retrieve seo for
        /// </summary>
        protected string TheSiteIDs
        {
            get
            {
                return this.Request.QueryString["SiteIDs"];
            }
        }

        protected override void OnInit(EventArgs e)
        {
            this.btnOk.Click += this.btnOk_Click;
            this.Load += Page_Load;

            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            this.Title = MENU.ReimportSeo;
            if (!this.IsPostBack)
            {
                SeoRetrievalStatus retrievalStatus = new SeoRetrievalStatus();
                var selectedSiteIDs = this.TheSiteIDs.SplitAndTrim(',');
                // Only a single selected site has its status fetched; for several sites the
                // default status is kept.
                if(selectedSiteIDs.Length == 1)
                {
                    int selectedSiteId;
                    // An unparseable ID leaves selectedSiteId at 0, which is still passed to the
                    // service.
                    int.TryParse(selectedSiteIDs[0], out selectedSiteId);
                    retrievalStatus = ServiceCommunication.GetSeoForcedRetrievalStatus(selectedSiteId);
                }

                this.lblRetrieveSeo.Text = this.GetRetrievalMessage(retrievalStatus);

                //If there is already a retrieval going on, then hide the OK button because it won't start a new one :(
                this.btnOk.Visible =
                    !retrievalStatus.isQueued ||
                    retrievalStatus.percentComplete == 100 ||
                    !SiteSettings.SeoEnabled;
            }
        }

        private string GetRetrievalMessage(SeoRetrievalStatus status)
        {
            var selectedSiteIDs = this.TheSiteIDs.SplitAndTrim(',');
            if(selectedSiteIDs.Length == 1)
            {
                int selectedSiteId;
                int.TryParse(selectedSiteIDs[0], out selectedSiteId);
                if(!RalveLia.Config.ConfigSiteSettings.GetOne(selectedSiteId).SeoEnabled)
                    return GlobalStrings.SeoNotEnabled;

                if (status.isQueued)
                {
                    // Checks run in order: SEO disabled first, then a queued retrieval by
                    // progress, e.g. 100 gives completed, 0 gives queued, 40 gives in progress at
                    // 40; the queue position is clamped to at least 1, so index 0 shows as 1.
                    if (status.percentComplete >= 100)
                        return GlobalStrings.PreviousRetrievalCompleted;
                    if (status.percentComplete <= 0)
                        return string.Format(GlobalStrings.PreviousRetrievalQueued, (status.queueIndex <= 0 ? 1 : status.queueIndex));
                    return string.Format(GlobalStrings.PreviousRetrievalInProgress, status.percentComplete);
                }
                // Even when nothing is queued, a retrieval started within the last 24 hours is
                // reported as completed.
                if (status.lastRetrievalStartDate > DateTime.Now.AddDays(-1))
                    return GlobalStrings.PreviousRetrievalCompleted;    
            }

            return GlobalStrings.RetrieveSeoMessage;
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            try
            {
                var siteIds = this.TheSiteIDs.SplitAndTrim(',');
                foreach(var siteId in siteIds)
                {
                    int id;
                    int.TryParse(siteId, out id);
                    // Unparseable entries parse to 0 and are skipped along with non-positive IDs,
                    // e.g. "3, x, 5" forces retrieval for 3 and 5.
                    if(id <= 0)
                        continue;

                    ServiceCommunication.ForceSeoRetrieval(id);    
                }
                ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "OkWindow", "ClosePopup();", true);
            }
            catch
            {
                // If a call throws midway, sites already forced stay forced while the popup shows
                // the save error.
                this.ResultFailure = GlobalStrings.Error_SaveFailed;
            }
        }
    }
}
