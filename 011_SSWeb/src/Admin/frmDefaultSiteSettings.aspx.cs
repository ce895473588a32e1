// Provides the backend logic for the frmDefaultSiteSettings web form page.
// Provides a way to edit the logger defautl site  configuration file

using System;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using EvbeDex.HyperControls;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;
using RalveLia.Config;
using EvbeDex.Common.Utilities.TimeZone;
using TimeZoneInfo = EvbeDex.Common.Utilities.TimeZone.TimeZoneInfo;

namespace SSWeb.Admin
{
    /// <summary>
    /// Page for editing the default site settings held in AppConfigFile.Settings. On the first
    /// request it builds the drop-downs and then shows the stored values. Saving reads every
    /// control back into the same settings object and assigns it once.
    /// </summary>
    public class frmDefaultSiteSettings : CustomPage
    {
        protected ButtonBarIcon btnSave;
        protected HyperTabStrip HyperTabStrip1;
        protected HyperTabItem HyperTabItem1;
        protected HyperTabItem HyperTabItem2;
        protected HyperTabItem HyperTabItem3;
        protected UpdatePanel UpdatePanel3;
        protected HyperMultiPage MP1;
        protected HyperPageView OptionsTab;
        protected SettingsContainer tblAdministrativeEmails;
        protected TextSetting txtDefaultSmarterLogDirText;
        protected DropDownSetting lstTimeZone;
        protected CheckBoxSetting chkSeoEnabled;
        protected MultiLineTextSetting txtDefaultDocuments;
        protected HyperPageView AutoDeletionTab;
        protected SettingsContainer tblOptions;
        protected DropDownSetting lstMonthsToKeepSmStats;
        protected DropDownSetting lstDefaultLogFileDays;
        protected HyperPageView SeoOptionsTab;
        protected SSWeb.UserControls.SiteSeoSettings ucSiteSeoSettings;
        protected SSWeb.UserControls.SiteSeoSearchEngineSettings ucSiteSeoSearchEngineSettings;

        /// <summary>
        /// The handlers are attached here so they exist before the Load and Click events fire. The
        /// page never needs to remember to wire them later.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            // Needed for Init
            this.Load += new System.EventHandler(this.Page_Load);
            this.btnSave.Click += new System.EventHandler(this.btnSave_Click);
            base.OnInit(e);
        }

        #region Page_Load
        /// <summary>
        /// ASP.NET raises Load before the Click handler. Because the controls are only loaded on
        /// the first request, a postback keeps the values the user typed for btnSave_Click to read.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            DoAllPostbackInitialization();

            if (!IsPostBack)
            {
                this.LoadDisabledSeoEngines();
                // FillLists must come before SetValues. SelectValue only searches the items
                // already in a list, and appends the raw value when nothing matches.
                FillLists();
                SetValues();
            }
        }
        #endregion

        #region Load Methods
        private void LoadDisabledSeoEngines()
        {
            // The search-engine settings are read for whichever server GetValidServerId returns
            // first.
            this.ucSiteSeoSearchEngineSettings.LoadDefaultSettings(GetValidServerId(), AppConfigFile.Settings);
        }
        #endregion

        #region Save Methods
        private void btnSave_Click(object sender, EventArgs e)
        {
            Save();
        }
        #endregion

        #region Other methods

        /// <summary>
        /// Does the necessary code for any event requiring a callback / postback / ajax request.
        /// </summary>
        private void DoAllPostbackInitialization()
        {
        }

        private void FillLists()
        {
            lstMonthsToKeepSmStats.Items.Clear();
            // Item values are plain numbers, and 0 means never delete. Save turns the selected
            // value back into an int.
            lstMonthsToKeepSmStats.Items.Add(GlobalStrings.NeverDelete, 0);
            lstMonthsToKeepSmStats.SelectedIndex = 0;

            // Adds one item per month from 1 to 36, so the list has 37 items in all.
            for (int i = 1; i <= 36; i++)
            {
                lstMonthsToKeepSmStats.Items.Add(String.Format(GlobalStrings.DeleteAfterXMonths, i), i);
            }

            // Log-file retention is stored in days. The list holds 0, then 1 to 14, then 21, then
            // 36 month entries valued at months times 30, for 52 items. For example, 2 months is
            // stored as 60.
            lstDefaultLogFileDays.Items.Clear();
            lstDefaultLogFileDays.Items.Add(GlobalStrings.NeverDelete, 0);
            lstDefaultLogFileDays.SelectedIndex = 0;
            for (int i = 1; i <= 14; i++)
            {
                lstDefaultLogFileDays.Items.Add(String.Format(GlobalStrings.DeleteAfterXDays, i), i);
            }
            lstDefaultLogFileDays.Items.Add(String.Format(GlobalStrings.DeleteAfterXDays, 21), 21);
            for (int i = 1; i <= 36; i++)
            {
                // The month values run from 30 to 1080. None of them collides with the day values
                // 1 to 14 or 21.
                lstDefaultLogFileDays.Items.Add(String.Format(GlobalStrings.DeleteAfterXMonths, i), i*30);
            }

            //Timezone drop down
            lstTimeZone.Items.Clear();
            // Each time zone is keyed by its Index. That is the integer SetValues matches against
            // DefaultTimeZone and Save writes back.
            TimeZoneInfo[] info = TimeZoneImporter.ImportDefaults();
            foreach (TimeZoneInfo tz in info)
            {
                lstTimeZone.Items.Add(tz.ToString(), tz.Index);
            }
        }

        /// <summary>
        /// Loads the settings from the config settings
        /// </summary>
        private void SetValues()
        {
            // If anything throws, the controls filled before the failure keep their values and
            // only the load-failed message is shown.
            try
            {
                ConfigSettings settings = AppConfigFile.Settings;

                // Only -1 is mapped to 0 here. Any other value without a matching item is appended
                // by SelectValue.
                if (settings.DefaultSmarterLogFileMonths != -1)
                    SelectValue(lstMonthsToKeepSmStats.DropDownList, settings.DefaultSmarterLogFileMonths.ToString());
                else
                    SelectValue(lstMonthsToKeepSmStats.DropDownList, "0");

                // Any negative day count is shown as never delete.
                if (settings.DefaultLogFileDays > -1)
                    SelectValue(lstDefaultLogFileDays.DropDownList, settings.DefaultLogFileDays.ToString());
                else
                    SelectValue(lstDefaultLogFileDays.DropDownList, "0");

                txtDefaultSmarterLogDirText.Text = settings.DefaultSmarterLogDir;

                // The setting is stored separated by semicolons and shown one entry per line. For
                // example, "index.htm;default.aspx" becomes two lines, and Save joins them back.
                txtDefaultDocuments.Text = settings.DefaultDocument.Replace(";", "\r\n");

                //Select the timezone for the default timezone to use in settings configs
                SetListValue(lstTimeZone.DropDownList, settings.DefaultTimeZone.ToString());

                chkSeoEnabled.Checked = settings.DefaultSeoEnabled;

                //Seo settings
                this.ucSiteSeoSettings.LoadDefaultSettings(settings);

            }
            catch
            {
                ResultFailure = GlobalStrings.Error_LoadingFailed;
            }
        }
        #endregion

        #region Save Methods
        /// <summary>
        /// Saves the settings to the config file
        /// </summary>
        private void Save()
        {
            // Do Validation
            if (!ValidateSettings())
            {
                // When ValidateSettings returns false, nothing is written and this method sets no
                // result message.
                return;
            }



            try
            {
                // All edits go into this object, including the ones made by both SEO user
                // controls. Nothing is committed until the assignment at the end.
                ConfigSettings settings = AppConfigFile.Settings;

                // The selected value is the number given in FillLists. Picking 3 months in the
                // log-file list stores 90 days.
                settings.DefaultSmarterLogFileMonths = Convert.ToInt32(lstMonthsToKeepSmStats.SelectedItem.Value);
                settings.DefaultLogFileDays = Convert.ToInt32(lstDefaultLogFileDays.SelectedItem.Value);
                settings.DefaultSmarterLogDir = txtDefaultSmarterLogDirText.Text;
                // One a line; each is trimmed, as the box comes back with the indent the page
                // was written with before its first line.
                settings.DefaultDocument = string.Join(";", txtDefaultDocuments.Text.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries).Select(d => d.Trim()).Where(d => d.Length > 0));
                // A non-numeric value makes Convert.ToInt32 throw. The catch then reports the save
                // failure and nothing is assigned.
                settings.DefaultTimeZone = Convert.ToInt32(lstTimeZone.SelectedValue);
                settings.DefaultSeoEnabled = this.chkSeoEnabled.Checked;

                // Seo Settings
                this.ucSiteSeoSettings.SetDefaultSettings(settings);

                // Seo search engines - save disabled list in site config file
                this.ucSiteSeoSearchEngineSettings.SetDefaultSettings(GetValidServerId(), settings);

                // This single assignment commits every change. If any earlier step throws, it is
                // skipped.
                AppConfigFile.Settings = settings;

                ResultSuccess = GlobalStrings.SettingsSaved;
            }
            catch
            {
                ResultFailure = GlobalStrings.Error_SaveFailed;
            }


        }

        #endregion

        #region helper functions
        /// <summary>
        /// Selects the specified value or inserts it if it was not found
        /// </summary>
        /// <param name="lst">The list to try to select</param>
        /// <param name="value">The value to select</param>
        private void SelectValue(DropDownList lst, string value)
        {
            // Clears the selection on every other item and selects the ones whose value matches
            // exactly.
            bool found = false;

            foreach (ListItem item in lst.Items)
            {
                if (item.Value == value)
                {
                    found = item.Selected = true;
                }
                else
                {
                    item.Selected = false;
                }
            }

            if (!found)
            {
                // Keeps an unlisted stored value visible and selected. For example, a
                // DefaultLogFileDays of 45 is not among 0 to 14, 21 or 30, 60 and so on, so an
                // item with text and value "45" is appended.
                ListItem item = new ListItem(value, value);
                item.Selected = true;
                lst.Items.Add(item);
            }
        }


        /// <summary>
        /// Does a quick retrieval of server ids and returns the first.
        /// </summary>
        private int GetValidServerId()
        {
            // Uses index 0. An empty server list throws here, and when called from Save that lands
            // in the save-failed catch.
            return ConfigServer.GetAll()[0].ID;
        }
        #endregion
       


    }
}
