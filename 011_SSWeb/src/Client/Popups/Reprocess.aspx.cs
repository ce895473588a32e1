/*
 * Popup page that marks the active account's site for log reprocessing. OnInit attaches the OK
 * handler and Page_Load, and Page_Load sets the title and prompt text on every request. On OK the
 * settings are validated first. Save then loads the site settings by the active account's site ID,
 * sets CurrentAction to "reprocessing", saves them, and tells the service to update the site and
 * clear its query cache. Finally a startup script closes the popup.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using RalveLia.Config.ConfigFiles;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;


namespace SSWeb.Client.Popups
{
	/// <summary>
	/// Summary description for Reprocess.
	/// </summary>
	public class Reprocess : CustomPage
	{
        protected ButtonBarIcon btnCancel;
        protected ButtonBarIcon btnOk;
        protected System.Web.UI.WebControls.Literal lblReprocess;

        #region Page_Load
	
		protected void Page_Load(object sender, System.EventArgs e)
		{
            Title = GlobalStrings.ReprocessLogs;

            lblReprocess.Text = GlobalStrings.Reprocess;
		}
		
		#endregion
		
		#region Methods

        /// <summary>
        /// Wires up the event handlers
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            btnOk.Click += btnOk_Click;
            Load += Page_Load;
            base.OnInit(e);
        }
		
		#endregion
		
		#region Event Handlers

		private void btnOk_Click(object sender, System.EventArgs e)
		{
		    // If validation fails, nothing is saved and the popup stays open.
		    if (!ValidateSettingsAndResize()) return;
            //Save settings
            Save();

		    // add javascript to close the active popup window
		    ScriptManager.RegisterStartupScript(Page, GetType(), "OkWindow", "ClosePopup();", true);
		}
		
        
        #endregion

        private void Save()
        {

            try
            {
                ConfigSiteSettings ConfigSiteSettings = ConfigSiteSettings.GetOne(Authentication.ActiveAccount.SiteID);
                // Settings are loaded fresh for the site, so the save writes back the stored
                // values with only CurrentAction changed.
                ConfigSiteSettings.CurrentAction = "reprocessing";
                ConfigSiteSettings.Save();

                // The service is notified after the save so that it reads the new action.
                ServiceCommunication.UpdateOneSite(ConfigSiteSettings.SiteID);
                ServiceCommunication.ClearQuerySiteCache(ConfigSiteSettings.SiteID.ToString());
            }
            catch
            {
                // An exception from loading, saving or either service call lands here and is shown
                // as a failure message instead of propagating.
                ResultFailure = GlobalStrings.Error_SaveFailed;
            }
        }

    }
}
