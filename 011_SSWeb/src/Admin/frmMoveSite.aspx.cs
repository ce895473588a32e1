/*
 * Admin popup page that moves a site to another server. Page_Load closes the popup for the Express
 * edition, a missing SiteID or unknown site; otherwise, on first load, ShowSite fills the labels
 * and lists every other server as a destination. When the site sits on localhost or fewer than two
 * servers exist, ShowSite also disables the inputs. Saving runs DoMove, which checks the choice
 * again, calls the site-admin service and then either shows the returned error or closes the
 * popup. Site settings are loaded once per request and cached in a field.
 */
using System;
using System.Collections.Generic;
using System.Web.UI;
using System.Web.UI.WebControls;
using SSWeb.HelperClasses;
using RalveLia.Config;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Utility;

namespace SSWeb.Admin
{
    public class frmMoveSite : CustomPage
    {
        private ConfigSiteSettings _configSiteSettings;

        protected EvbeDex.Web.Controls.ButtonBarIcon btnSave;
        protected EvbeDex.Web.Controls.ButtonBarIcon btnCancel;
        protected UpdatePanel UpdatePanel2;
        protected EvbeDex.HyperControls.SettingsContainer SettingsContainer1;
        protected EvbeDex.HyperControls.TextSetting lblSiteID;
        protected EvbeDex.HyperControls.TextSetting lblSiteName;
        protected EvbeDex.HyperControls.TextSetting lblServerCurrent;
        protected EvbeDex.HyperControls.DropDownSetting lstDestinationServer;
        protected EvbeDex.HyperControls.TextSetting SmarterLogPath;
        protected EvbeDex.HyperControls.TextSetting LogExportPath;
        protected EvbeDex.HyperControls.TextSetting LogExportURL;

        /// <summary>
        /// When QueryInt gives null, 0 is used, which Page_Load treats as no site.
        /// </summary>
        public int SiteID => Request.QueryInt("SiteID") ?? 0;

        public ConfigSiteSettings SiteSettings
        {
            get
            {
                // Caches the result so the many SiteSettings reads in one request query the
                // settings only once.
                if (_configSiteSettings != null) return _configSiteSettings;
                return _configSiteSettings = ConfigSiteSettings.GetOne(SiteID);
            }
            set => _configSiteSettings = value;
        }

        protected override void OnInit(EventArgs e)
        {
            // Handlers are wired before base.OnInit so the Load event reaches Page_Load.
            btnSave.Click += btnSave_Click;
            Load += Page_Load;
            base.OnInit(e);
        }

        private void CloseWindow()
        {
            // The fixed "closepopup" key means repeated calls in one request register the script
            // only once.
            ScriptManager.RegisterStartupScript(this, GetType(), "closepopup", "ClosePopup();", true);
        }


        private void Page_Load(object sender, EventArgs e)
        {
            Title = Strings.Admin.frmMoveSite.Move;
            // The SiteID == 0 check short-circuits before SiteSettings, so GetOne is never called
            // with 0.
            if (HelperClasses.Licensing.LicensingHelper.Edition == EvbeDex.Common.Licensing.Models.EditionType.Express || SiteID == 0 || SiteSettings == null)
            {
                CloseWindow();
                return;
            }
            if (!IsPostBack)
            {
                ResultFailure = "";
                ShowSite();
            }
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            DoMove();
        }

        private void DoMove()
        {
            var services = new Services.SiteAdmin();

            var currentServer = SiteSettings.GetServer();
            // The list is empty when no other server exists, because ShowSite leaves out the
            // current server.
            if (lstDestinationServer.SelectedItem == null)
            {
                ResultFailure = Strings.Admin.frmMoveSite.Error_TwoServersMustExistToMove;
                return;
            }
            var destinationServer = ConfigServer.GetOne(Convert.ToInt32(lstDestinationServer.SelectedItem.Value));
            // Both IPs are trimmed, so a padded localhost value still matches.
            if (currentServer.IP.Trim() == "127.0.0.1" || destinationServer.IP.Trim() == "127.0.0.1") 
            {
                ResultFailure = Strings.Admin.frmMoveSite.Error_CannotMoveSiteToOrFromLocalhost;
                return;
            }

            // The destination ID comes from the list value again, and an empty log-location list
            // is passed.
            var res = services.internalMoveSite(SiteSettings.SiteID, Convert.ToInt32(lstDestinationServer.SelectedItem.Value),
                                 SmarterLogPath.Text, new List<ConfigLogLocation>(), LogExportPath.Text, LogExportURL.Text);

            // Only a result beginning with "ERROR" counts as failure; any other text, even empty,
            // closes the popup.
            if (res.StartsWith("ERROR")) 
            {
                ResultFailure = res;
                RalveLia.Config.Utility.Logging.Log.Move.Add(ResultFailure, EvbeDex.Common.Logging.LogLevels.ExtremeDebug);
            }
            else 
            {
                CloseWindow();
            }
        }

        /// <summary>
        /// The save button is left alone here; callers set its visibility separately.
        /// </summary>
        private void Enable(bool enable)
        {
            lstDestinationServer.Enabled = enable;
            SmarterLogPath.Enabled = enable;
            LogExportPath.Enabled = enable;
            LogExportURL.Enabled = enable;
        }

        private void ShowSite()
        {
            try
            {
                lblSiteID.Text = SiteSettings.SiteID.ToString();
                var site = SiteSettings.GetServer();
                // The localhost rule is tested before the server count, so its message wins when
                // both apply.
                if (site.IP == "127.0.0.1")
                {
                    ResultFailure = Strings.Admin.frmMoveSite.Error_CannotMoveSiteToOrFromLocalhost;
                    btnSave.Visible = false;
                    Enable(false);
                }
                else if (ConfigServer.GetAll().Length < 2)
                {
                    ResultFailure = Strings.Admin.frmMoveSite.Error_TwoServersMustExistToMove;
                    btnSave.Visible = false;
                    Enable(false);
                }
                else
                {
                    Enable(true);
                    btnSave.Visible = true;
                }
                lblServerCurrent.Text = string.Format("{0} ({1})", site.Name, site.ID);

                lblSiteName.Text = SiteSettings.DomainName;

                lstDestinationServer.Items.Clear();
                // Example: with servers 1, 2 and 3 and the site on 2, the list gets "Name (1)" and
                // "Name (3)" with values "1" and "3".
                foreach (var config in ConfigServer.GetAll())
                {
                    if (site.ID != config.ID)
                    {
                        lstDestinationServer.Items.Add(new ListItem(string.Format("{0} ({1})", config.Name, config.ID),
                                                                config.ID.ToString()));
                    }
                }

                SmarterLogPath.Text = SiteSettings.SmarterLogPath;
                LogExportPath.Text = SiteSettings.LogFileExportPath;
                LogExportURL.Text = SiteSettings.LogFileExportPathURL;
            }
            catch
            {
                // Any exception replaces the message with a generic loading error; fields filled
                // before the throw keep their values.
                ResultFailure = GlobalStrings.Error_LoadingFailed;
            }
        }
    }
}
