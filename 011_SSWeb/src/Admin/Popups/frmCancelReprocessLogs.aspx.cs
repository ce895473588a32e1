/*
 * Cancels log reprocessing for the site given by the SiteID query value. On OK it marks that
 * site's settings as paused and saves them, tells the service to reload the site and clear its
 * query cache, asks it to abort reprocessing, and closes the popup; any exception leaves the popup
 * open with an error.
 */
namespace SSWeb.Admin.Popups
{
    using RalveLia.Config.ConfigFiles;
    using SSWeb.HelperClasses;
    using System;
    using System.Web;
    using System.Web.UI;
    using System.Web.UI.WebControls;

    /// <summary>
    /// Cancels log reprocessing for a site
    /// </summary>
    public class frmCancelReprocessLogs : CustomPage
    {
        protected EvbeDex.Web.Controls.ButtonBarIcon btnCancel;
        protected EvbeDex.Web.Controls.ButtonBarIcon btnOk;
        protected Literal lblCancelReprocess;

        /// <summary>
        /// Gets the site id to cancel reprocessing for
        /// </summary>
        protected int? TheSiteId
        {
            get
            {
                // Null when SiteID is absent or unreadable per QueryInt; callers fall back to 0.
                return this.Request.QueryInt("SiteID");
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
            this.Title =GlobalStrings.CancelLogReprocess;
            this.SetCancelMessge();
        }
        
        private void SetCancelMessge()
        {
            try
            {
                this.lblCancelReprocess.Text = GlobalStrings.CancelReprocessMessage;
            }
            catch
            {
                this.ResultFailure = GlobalStrings.Error_Loading;
            }
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            try
            {
                // The paused state is saved before the service is told to update the site, so the
                // update is sent after the new state is stored.
                var theSiteSettings = ConfigSiteSettings.GetOne(this.TheSiteId ?? 0);
                theSiteSettings.CurrentAction = "paused";
                theSiteSettings.Save();

                ServiceCommunication.UpdateOneSite(theSiteSettings.SiteID);
                ServiceCommunication.ClearQuerySiteCache(theSiteSettings.SiteID.ToString());

                ServiceCommunication.AbortOneSiteReprocessing(this.TheSiteId ?? 0);

                // The popup is closed only when every preceding call completed without throwing.
                ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "OkWindow", "ClosePopup();", true);
            }
            catch
            {
                this.ResultFailure = GlobalStrings.Error;
            }
        }
    }
}
