/*
 * Lets the user start a forced SEO retrieval for the current site. On first load it asks the
 * service for the site's retrieval status, shows a matching message, and shows OK only when
 * nothing is queued or the queued run is at 100 percent. OK queues the retrieval and closes the
 * popup, or shows a save failure.
 */
using System;
using RalveLia.Config.SEO;
using SSWeb.HelperClasses;

namespace SSWeb.Client.Popups
{
    public partial class frmRetrieveSEO : CustomPage
    {
        protected override void OnInit(EventArgs e)
        {
            btnOk.Click += btnOk_Click;
            Load += (Page_Load);

            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.ForceSeoRetrieval;

            if (!IsPostBack)
            {
                SeoRetrievalStatus status = ServiceCommunication.GetSeoForcedRetrievalStatus(CurrentUser.SiteID);
                lblRetrieveSeo.Text = GetRetrievalMessage(status);
                btnOk.Visible = !status.isQueued || status.percentComplete == 100;
            }
        }

        /// <summary>
        /// A queued run is described by its progress: 100 or more is complete, 0 or less is waiting
        /// with its queue position (positions of 0 or less show as 1), and anything between shows
        /// the percent. When nothing is queued, a run started within the last day counts as
        /// completed.
        /// </summary>
        private string GetRetrievalMessage(SeoRetrievalStatus status)
        {
            if (status.isQueued)
            {
                if (status.percentComplete >= 100)
                    return GlobalStrings.PreviousRetrievalCompleted;
                if (status.percentComplete <= 0)
                    return string.Format(GlobalStrings.PreviousRetrievalQueued, status.queueIndex <= 0 ? 1 : status.queueIndex);
                return string.Format(GlobalStrings.PreviousRetrievalInProgress, status.percentComplete);
            }

            if (status.lastRetrievalStartDate > DateTime.Now.AddDays(-1)) return GlobalStrings.PreviousRetrievalCompleted;
            return GlobalStrings.RetrieveSeoMessage;
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            try
            {
                ServiceCommunication.ForceSeoRetrieval(CurrentSite.ID);

                // Close popup
                System.Web.UI.ScriptManager.RegisterStartupScript(Page, GetType(), "OkWindow", "ClosePopup();", true);
            }
            catch
            {
                // Any exception is replaced with a generic save error, and the popup stays open.
                ResultFailure = GlobalStrings.Error_SaveFailed;
            }

        }
    }
}
