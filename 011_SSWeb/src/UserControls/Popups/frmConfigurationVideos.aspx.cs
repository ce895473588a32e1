using System;
using RalveLia.Config.ConfigFiles;

namespace SSWeb.UserControls.Popups
{
    /// <summary>
    /// Page that allows the user to pick a configuration wizard video to view.
    /// </summary>
    public partial class frmConfigurationVideos : HelperClasses.CustomPage
    {
        #region Public Properties
        /// <summary>
        /// Overview Video
        /// </summary>
        public string VideoURL
        {
            get
            {
                return "http://help.vendor.example/stats/v11/External/Video-ConfigureStats.aspx";
            }
        }
        #endregion

        #region Events
        /// <summary>
        /// Handles the Page load event for the form
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            Title = HelperClasses.GlobalStrings.ConfigurationTutorials;
            btnYes.ClientSideScriptOnClick = "window.open('" + VideoURL + "', '_blank'); ClosePopup(); return false;";

            // Opening this page switches off the admin first-run popup; the settings object is
            // assigned back so the change is kept.
            if (AppConfigFile.Settings.DoAdminGettingStartedPopup)
            {
                var settings = AppConfigFile.Settings;
                settings.DoAdminGettingStartedPopup = false;
                AppConfigFile.Settings = settings;
            }
        }
        #endregion
    }
}
