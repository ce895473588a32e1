/*
 * The first request fills the lists, then the fields from EditSettings, a session copy of the
 * settings. It also remembers the processing server's field values in ViewState. Every request
 * rebuilds the location grid. Save validates, then writes the settings, the site record and, when
 * adding, the owner user. It then informs the service, sends the site tuning, writes the
 * processing fields only if they changed, and drops the session copy. Only log locations and
 * format are taken from the session copy; the rest comes from the form.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using RalveLia.Config.ConfigFiles;
using EvbeDex.Common.Utilities.TimeZone;
using EvbeDex.HyperControls;
using EvbeDex.Web;
using EvbeDex.Web.WebControls;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Licensing;
using SSWeb.UserControls;
using MenuItem = EvbeDex.Web.WebControls.MenuItem;
using SiteStrings = SSWeb.HelperClasses.Strings.Admin.frmSite;

namespace SSWeb.Admin
{
    /// <summary>
    /// Adds a site, or edits the one named by SiteID. The settings being edited stay in the
    /// session under this page instance's UniqueID, where the log location popup changes them,
    /// until Save writes them to the site and sends the site to its server. The site's processing
    /// rules are edited on its own frmImportSettings.
    /// </summary>
    public class frmSite : CustomPage
    {
        protected MenuBar menuItems;
        protected MenuItem btnSave;
        protected MenuItem btnProcessingRules;
        protected MenuItem btnCancel;
        protected HyperTabStrip HyperTabStrip1;
        protected HyperMultiPage MP1;
        protected NumberSetting txtSiteID;
        protected TextSetting txtDomainName;
        protected TextSetting txtDomainUrl;
        protected DropDownSetting lstServer;
        protected DropDownSetting lstTimeZone;
        protected MultiLineTextSetting txtDefaultDocuments;
        protected CheckBoxSetting chkLogFileEnabled;
        protected CheckBoxSetting chkSeoEnabled;
        protected CheckBoxSetting chkSiteTuningEnabled;
        protected SettingsContainer scSiteAdmin;
        protected TextSetting txtUserName;
        protected PasswordSetting txtPassword;
        protected TextSetting txtEmail;
        protected DropDownSetting lstLogFormat;
        protected TextSetting txtSmarterLogPath;
        protected DropDownSetting lstMonthsToKeep;
        protected TextSetting txtExportPath;
        protected TextSetting txtExportUrl;
        protected MenuBar menuLocations;
        protected HyperGrid gridLocations;
        protected CheckBoxSetting chkFtpEnabled;
        protected TextSetting txtFtpServer;
        protected NumberSetting txtFtpPort;
        protected TextSetting txtFtpUsername;
        protected PasswordSetting txtFtpPassword;
        protected TextSetting txtFtpDirectory;
        protected NumberSetting txtFtpInterval;
        protected CheckBoxSetting chkFtpResume;
        protected CheckBoxSetting chkStripAfterSemicolon;
        protected ProcServerFields ProcServerFields1;
        protected SiteSeoSettings ucSiteSeoSettings;
        protected SiteSeoSearchEngineSettings ucSiteSeoSearchEngineSettings;
        protected LinkButton lnkRefresh;

        /// <summary>
        /// A missing or unreadable SiteID gives 0, which means adding a site.
        /// </summary>
        private int EditSiteID => Request.QueryInt("SiteID") ?? 0;

        private bool IsAddMode => EditSiteID == 0;

        /// <summary>
        /// Names this page instance's session entries; the popups get it as UniqueID
        /// </summary>
        private string UniqueInstanceID => (string)(ViewState["UniqueID"] ?? (ViewState["UniqueID"] = Guid.NewGuid().ToString("N")));

        /// <summary>
        /// The settings being edited, where the log location popup finds them
        /// </summary>
        private ConfigSiteSettings EditSettings
        {
            get
            {
                // The entry is keyed per page instance, so two open site windows don't share
                // edits. When it is missing (a new instance, or after Save removed it), settings
                // are built again.
                var settings = Session[UniqueInstanceID + "_CurrentSiteSettings"] as ConfigSiteSettings;
                if (settings == null)
                {
                    // Add mode builds defaults; edit mode starts from the saved settings.
                    settings = IsAddMode ? NewSiteSettings() : ConfigSiteSettings.GetOne(EditSiteID);
                    Session[UniqueInstanceID + "_CurrentSiteSettings"] = settings;
                }
                return settings;
            }
        }

        protected override void OnInit(EventArgs e)
        {
            btnSave.Click += btnSave_Click;
            // Cancel closes on the client only, without a postback, so the session entry is not
            // removed.
            btnCancel.ClientSideCommand = "DoPopupWindowClose();";
            menuLocations.Clicked += menuLocations_Clicked;
            // The site's processing rules, in a window of its own signed in to the site.
            btnProcessingRules.ClientSideCommand = string.Format("DoNavPop('{0}Default.aspx?SiteID={1}&page=frmImportSettings.aspx', 'client')", WebPath.VirtualAppPath, EditSiteID);
            MENU_Functions.NavShortcutFunction(this);
            lnkRefresh.Click += lnkRefresh_Click;
            Load += Page_Load;
            base.OnInit(e);
        }

        private void Page_Load(object sender, EventArgs e)
        {
            Title = SiteStrings.SiteSettings;
            // The ID can be typed only when adding; ValidateInput then checks that it is free.
            txtSiteID.ReadOnly = !IsAddMode;
            // A site changes server by a move, not here; its first user, the site's
            // administrator, is made with the site.
            lstServer.Enabled = IsAddMode;
            scSiteAdmin.Visible = IsAddMode;
            btnProcessingRules.Visible = !IsAddMode;
            // Lists and fields are filled only on the first request; after that the controls keep
            // their posted values.
            if (!IsPostBack)
            {
                // Without a server there is nowhere to place a site, and NewSiteSettings takes the
                // first server.
                if (ConfigServer.GetAll().Length == 0)
                {
                    ResultFailure = SiteStrings.ErrorAddServerFirst;
                    btnSave.Visible = false;
                    return;
                }
                // An edit of a site that no longer exists stops here, before EditSettings would
                // load its settings.
                if (!IsAddMode && ConfigSite.GetOne(EditSiteID) == null)
                {
                    ResultFailure = SiteStrings.ErrorLoading;
                    btnSave.Visible = false;
                    return;
                }
                FillLists();
                SetFields();
            }
            // The grid is rebuilt on every request from the session copy, since the log location
            // popup changes it between requests.
            GenerateGrid();
        }

        private void FillLists()
        {
            foreach (ConfigServer server in ConfigServer.GetAll())
                lstServer.Items.Add(server.Name.HasValue() ? server.Name : server.IP, server.ID.ToString());
            foreach (var tz in TimeZoneImporter.ImportDefaults())
                lstTimeZone.Items.Add(tz.ToString(), tz.Index);
            if (IsAddMode)
                lstLogFormat.Items.Add(GlobalStrings.AutoDetect, "auto");
            lstLogFormat.Items.Add(GlobalStrings.LogType_Friendly_W3Cex, "W3Cex");
            lstLogFormat.Items.Add(GlobalStrings.LogType_Friendly_IIS, "IIS");
            lstLogFormat.Items.Add(GlobalStrings.LogType_Friendly_NCSA, "NCSA");
            lstLogFormat.Items.Add(GlobalStrings.LogType_Friendly_CLF, "CLF");
            lstLogFormat.Items.Add(GlobalStrings.LogType_Friendly_ApacheCLF, "ApacheCLF");
            lstLogFormat.Items.Add(GlobalStrings.LogType_Friendly_ApacheNCSAEx, "ApacheNCSAEx");
            lstLogFormat.Items.Add(GlobalStrings.LogType_Friendly_IPlanetCLF, "IPlanetCLF");
            // -1 takes the default of the settings, 0 never deletes; then 1 to 36 months.
            lstMonthsToKeep.Items.Add(GlobalStrings.Default, -1);
            lstMonthsToKeep.Items.Add(GlobalStrings.NeverDelete, 0);
            // The list ends up with 38 items: -1, 0, then 1 through 36.
            for (int i = 1; i <= 36; i++)
                lstMonthsToKeep.Items.Add(string.Format(GlobalStrings.DeleteAfterXMonths, i), i);
        }

        private void SetFields()
        {
            var settings = EditSettings;
            txtSiteID.IntegerValue = settings.SiteID;
            txtDomainName.Text = settings.DomainName;
            txtDomainUrl.Text = settings.DomainUrl;
            SetListValue(lstServer.DropDownList, settings.ServerID.ToString());
            SetListValue(lstTimeZone.DropDownList, settings.TimeZoneIndex.ToString());
            // Default documents are stored semicolon-separated and shown one per line, so
            // "index.htm;default.aspx" becomes two lines.
            txtDefaultDocuments.Text = settings.DefaultDocument.Replace(";", "\r\n");
            chkLogFileEnabled.Checked = settings.LogFileEnabled;
            chkSeoEnabled.Checked = settings.SeoEnabled;
            // siteTuning.enabled is nullable; unset shows unchecked.
            chkSiteTuningEnabled.Checked = settings.siteTuning.enabled ?? false;
            SetListValue(lstLogFormat.DropDownList, settings.LogFileFormat);
            txtSmarterLogPath.Text = settings.SmarterLogPath;
            SetListValue(lstMonthsToKeep.DropDownList, settings.SmarterLogMaxMonths.ToString());
            txtExportPath.Text = settings.LogFileExportPath;
            txtExportUrl.Text = settings.LogFileExportPathURL;
            chkFtpEnabled.Checked = settings.FtpSettings.Enabled;
            txtFtpServer.Text = settings.FtpSettings.Server;
            txtFtpPort.IntegerValue = settings.FtpSettings.Port;
            txtFtpUsername.Text = settings.FtpSettings.Username;
            txtFtpPassword.Text = settings.FtpSettings.Password;
            txtFtpDirectory.Text = settings.FtpSettings.Directory;
            txtFtpInterval.IntegerValue = settings.FtpSettings.Interval;
            chkFtpResume.Checked = settings.FtpSettings.SupportsResume;
            chkStripAfterSemicolon.Checked = settings.StripAfterSemicolon;

            // The server and its field values as loaded are remembered, so Save writes the
            // processing settings only when they changed, and to the server they were read from.
            ViewState["ProcServerID"] = settings.ServerID;
            ProcServerFields1.LoadFromServer(settings.ServerID.ToString());
            ViewState["ProcServerValues"] = ProcServerValues;
            ucSiteSeoSettings.LoadFromSiteSettings(settings);
            try
            {
                // When adding, search engine settings start from the application defaults for the
                // chosen server. A failure only shows its message; the rest of the form stays
                // usable.
                if (IsAddMode)
                    ucSiteSeoSearchEngineSettings.LoadDefaultSettings(settings.ServerID, AppConfigFile.Settings);
                else
                    ucSiteSeoSearchEngineSettings.LoadFromSiteSettings(settings.ServerID, settings);
            }
            catch (Exception ex)
            {
                ResultFailure = ex.Message;
            }
        }

        /// <summary>
        /// A new site with the default site settings, on the first server
        /// </summary>
        private static ConfigSiteSettings NewSiteSettings()
        {
            // GetFreeSiteID only proposes an ID. The user may change it, so ValidateInput checks
            // it again on save.
            ConfigSettings defaults = AppConfigFile.Settings;
            var settings = new ConfigSiteSettings
            {
                SiteID = AppConfigFile.GetFreeSiteID(),
                ServerID = ConfigServer.GetAll()[0].ID,
                DefaultDocument = defaults.DefaultDocument,
                TimeZoneIndex = defaults.DefaultTimeZone,
                SmarterLogPath = defaults.DefaultSmarterLogDir,
                SmarterLogMaxMonths = defaults.DefaultSmarterLogFileMonths,
                SeoEnabled = defaults.DefaultSeoEnabled,
                SeoMaxCampaigns = defaults.DefaultSeoMaxCampaigns,
                SeoMaxCompetitors = defaults.DefaultSeoMaxCompetitors,
                SeoMaxKeywords = defaults.DefaultSeoMaxKeywords,
                SeoMaxRankingToRetrieve = defaults.DefaultSeoMaxRankingToRetrieve,
                siteTuning = ConfigSiteTuning.GetConfigDefaults
            };
            // Tuning is tied to the proposed ID here; btnSave_Click repeats this for the ID
            // finally typed.
            settings.siteTuning.siteId = settings.SiteID;
            return settings;
        }

        private void GenerateGrid()
        {
            gridLocations.Columns = new List<HGDataColumn>
            {
                new HGCheckBoxColumn("LocationGUID"),
                new HGDataColumn("FilePath", SiteStrings.LogFilePaths) { HtmlEncode = true },
                new HGDataColumn("FileWildcard", GlobalStrings.LogWildCard) { HtmlEncode = true }
            };
            // Rows are keyed by LocationGUID, which CheckedRows returns to the delete and edit
            // actions.
            gridLocations.DataSource = EditSettings.LogLocations.Select(l => new { l.LocationGUID, l.FilePath, l.FileWildcard }).ToList();
            gridLocations.DataBind();
        }

        /// <summary>
        /// Add and Edit open the log location popup on this instance's settings (Edit on the
        /// checked row); Delete removes the checked rows.
        /// </summary>
        private void menuLocations_Clicked(object sender, MenuClickedEventArgs e)
        {
            var settings = EditSettings;
            // The popup detects the format of the first location while it is "auto", and asks
            // the site's server.
            settings.LogFileFormat = lstLogFormat.SelectedValue;
            settings.ServerID = Convert.ToInt32(lstServer.SelectedValue);
            if (e.ClickedItem.Value == "delete")
            {
                // Every checked location is removed, but only from the session copy; nothing is
                // written until Save.
                settings.LogLocations.RemoveAll(l => gridLocations.CheckedRows.Contains(l.LocationGUID));
                GenerateGrid();
                return;
            }
            // Add passes an empty GUID, which asks for a new location. Edit takes the first
            // location, in list order, whose GUID is checked; with none checked it gets null and
            // returns.
            string guid = e.ClickedItem.Value == "edit" ? settings.LogLocations.Select(l => l.LocationGUID).FirstOrDefault(gridLocations.CheckedRows.Contains) : "";
            if (guid == null)
                return;
            // UniqueID lets the popup find this instance's session settings.
            string url = string.Format("{0}Admin/Popups/frmLogLocation.aspx?lguid={1}&UniqueID={2}", WebPath.VirtualAppPath, guid, UniqueInstanceID);
            // When the popup closes, its callback posts back as lnkRefresh, which runs
            // lnkRefresh_Click.
            ScriptManager.RegisterStartupScript(this, GetType(), "ShowPopup",
                string.Format("SpawnHyperWindow(\"{0}\", 500, 300, function () {{ {1}; }});", url, ClientScript.GetPostBackEventReference(lnkRefresh, "")), true);
        }

        /// <summary>
        /// A popup closed: its changes are in the session settings
        /// </summary>
        private void lnkRefresh_Click(object sender, EventArgs e)
        {
            // This happens only while auto is selected: the popup may have stored a detected
            // format, which is then shown in the list.
            if (lstLogFormat.SelectedValue == "auto")
                SetListValue(lstLogFormat.DropDownList, EditSettings.LogFileFormat);
            GenerateGrid();
        }

        /// <summary>
        /// The server's processing settings as the fields hold them
        /// </summary>
        private string ProcServerValues => string.Join("|", ProcServerFields1.TxtSessionTimeout.Text, ProcServerFields1.TxtMaxSessions.Text, ProcServerFields1.TxtReaderTimeSlice.Text,
            ProcServerFields1.TxtReaderThreads.Text, ProcServerFields1.LstBasePriority.SelectedValue, ProcServerFields1.TxtRowsBeforeSleep.Text, ProcServerFields1.TxtRowSleepTime.Text, ProcServerFields1.TxtDebugLevel.Text);

        private bool ValidateInput(out string errorText)
        {
            // Checks run in order and stop at the first failure, so errorText carries one message.
            // When adding, the site ID must be free and the licence must allow one more site; >=
            // is used because the new site adds one, so 5 sites with a limit of 5 blocks a sixth.
            // The log path must then contain a separator, so "logs" fails and "C:\logs" passes on
            // Windows. The processing fields are checked last.
            errorText = "";
            int siteId = txtSiteID.IntegerValue ?? 0;
            // 0, a negative ID or an existing site's ID is rejected; edits skip this check since
            // their ID field is read-only.
            if (IsAddMode && (siteId < 1 || ConfigSite.GetOne(siteId) != null))
                errorText = SiteStrings.InvalidSiteID;
            else if (IsAddMode && LicensingHelper.ProductLicense.MaxSites != -1 && ConfigSite.GetAll().Length >= LicensingHelper.ProductLicense.MaxSites)
                errorText = GlobalStrings.SiteLimitReached;
            else if (txtSmarterLogPath.Text.Trim().IndexOf(Path.DirectorySeparatorChar) == -1)
                errorText = SiteStrings.Error_SmarterLogLocationMissingBackslash;
            // The server's processing settings are checked only when they could be read from it.
            else if (ProcServerFields1.TxtSessionTimeout.Text.HasValue())
                ProcServerFields1.Validation(out errorText);
            // The input is valid only when no check, including ProcServerFields1.Validation, wrote
            // a message.
            return errorText.Length == 0;
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            // The form's own validation must pass before ValidateInput runs, and both must pass
            // before anything is written.
            if (!ValidateSettings())
                return;
            string errorText;
            if (!ValidateInput(out errorText))
            {
                ResultFailure = errorText;
                return;
            }

            // An edit goes onto the saved settings, so the site's action, processing rules and
            // lists edited elsewhere meanwhile are kept.
            var settings = IsAddMode ? EditSettings : ConfigSiteSettings.GetOne(EditSiteID);
            // When adding, the ID and server come from the form, and the tuning ID follows the
            // site ID.
            if (IsAddMode)
            {
                settings.SiteID = txtSiteID.IntegerValue.Value;
                settings.siteTuning.siteId = settings.SiteID;
                settings.ServerID = Convert.ToInt32(lstServer.SelectedValue);
            }
            // Log locations and format live only in the session copy, where the popup edits them,
            // so they are carried onto the settings being saved.
            settings.LogLocations = EditSettings.LogLocations;
            settings.LogFileFormat = EditSettings.LogFileFormat;
            SetSettings(settings);
            try
            {
                // Settings are saved first, then the site record, then the owner user. Any failure
                // shows one message, and the parts saved before it stay saved.
                settings.Save();
                // Adding creates the site record with the form's ID and server, while editing
                // loads the existing record. Either way, its name follows DomainName.
                ConfigSite site = IsAddMode ? new ConfigSite { ID = settings.SiteID, ServerID = settings.ServerID } : ConfigSite.GetOne(settings.SiteID);
                site.Name = settings.DomainName;
                site.Save();
                // The first user is the site owner at Admin level, built from the trimmed admin
                // fields.
                if (IsAddMode)
                    new ConfigUser { SiteID = settings.SiteID, UserName = txtUserName.Text.Trim(), Password = txtPassword.Text.Trim(), EmailForPasswordRecovery = txtEmail.Text.Trim(), IsSiteOwner = true, SecurityLevel = "Admin" }.Save();
            }
            catch
            {
                ResultFailure = SiteStrings.Error_SiteNotCreated;
                return;
            }

            // The site is saved; a server that can't be reached gets it on the next site list pass.
            try
            {
                // A "not authorized" reply is flagged in the session under MRS_Not_Authorized;
                // other replies are not examined.
                if (ServiceCommunication.UpdateOneSite(settings.SiteID) == "not authorized")
                    Session["MRS_Not_Authorized"] = true;
                // Tuning is sent whatever the update replied. A failure in either call is
                // swallowed, so Save still closes the popup.
                ServiceCommunication.SetSiteTuning(settings.siteTuning);
            }
            catch { }
            // Written only when changed: the service restarts on each change of its settings.
            if (ProcServerFields1.TxtSessionTimeout.Text.HasValue() && ProcServerValues != (string)ViewState["ProcServerValues"])
                ProcServerFields1.SaveToServer(ConfigServer.GetOne((int)ViewState["ProcServerID"]).IP);

            // Removing the entry ends this edit, so the next open starts from the saved settings.
            Session.Remove(UniqueInstanceID + "_CurrentSiteSettings");
            ScriptManager.RegisterStartupScript(this, GetType(), "closewindow", "DoPopupWindowClose();", true);
        }

        private void SetSettings(ConfigSiteSettings settings)
        {
            settings.DomainName = txtDomainName.Text.Trim();
            string url = txtDomainUrl.Text.Trim();
            settings.DomainUrl = url.Length == 0 || url.StartsWithInvariant("http") ? url : "http://" + url;
            settings.TimeZoneIndex = Convert.ToInt32(lstTimeZone.SelectedValue);
            // Lines are trimmed and blank ones dropped before joining, so "index.htm\r\n\r\n
            // default.aspx " becomes "index.htm;default.aspx".
            settings.DefaultDocument = string.Join(";", txtDefaultDocuments.Text.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries).Select(d => d.Trim()).Where(d => d.Length > 0));
            settings.LogFileEnabled = chkLogFileEnabled.Checked;
            settings.SeoEnabled = chkSeoEnabled.Checked;
            settings.siteTuning.enabled = chkSiteTuningEnabled.Checked;
            // "auto" keeps what the log location popup detected, else W3C (the service's default).
            if (lstLogFormat.SelectedValue != "auto")
                settings.LogFileFormat = lstLogFormat.SelectedValue;
            else if (settings.LogFileFormat == "auto")
                settings.LogFileFormat = "W3Cex";
            settings.SmarterLogPath = txtSmarterLogPath.Text.Trim();
            // The value is -1 for the default, 0 for never delete, or a month count from 1 to 36,
            // as FillLists built the list.
            settings.SmarterLogMaxMonths = Convert.ToInt32(lstMonthsToKeep.SelectedValue);
            settings.LogFileExportPath = txtExportPath.Text.Trim();
            settings.LogFileExportPathURL = txtExportUrl.Text.Trim();
            settings.FtpSettings.Enabled = chkFtpEnabled.Checked;
            settings.FtpSettings.Server = txtFtpServer.Text.Trim();
            // An empty port becomes 21, and an empty interval below becomes 24.
            settings.FtpSettings.Port = txtFtpPort.IntegerValue ?? 21;
            settings.FtpSettings.Username = txtFtpUsername.Text.Trim();
            // An empty password box leaves the stored password in place rather than clearing it.
            if (txtFtpPassword.Text.HasValue())
                settings.FtpSettings.Password = txtFtpPassword.Text;
            settings.FtpSettings.Directory = txtFtpDirectory.Text.Trim();
            settings.FtpSettings.Interval = txtFtpInterval.IntegerValue ?? 24;
            settings.FtpSettings.SupportsResume = chkFtpResume.Checked;
            settings.StripAfterSemicolon = chkStripAfterSemicolon.Checked;
            // The SEO and search engine controls write their own fields onto the same settings
            // object, after the form fields.
            ucSiteSeoSettings.SetSiteSettings(settings);
            ucSiteSeoSearchEngineSettings.SetSiteSettings(settings);
        }
    }
}
