/*
 * Adds or edits one log-file location in a site-settings object kept in Session under the UniqueID
 * query value plus "_CurrentSiteSettings". The lguid query value selects an existing location, and
 * when no location matches it the page adds a new one. OnInit builds the retention dropdown,
 * Page_Load fills the fields on the first request, and the OK click runs ValidateSettings, then
 * ValidateInput, then Add or Save. Add asks the server to verify the path and, for the first
 * location only, may settle an "auto" log format. Both Add and Save copy the form fields through
 * SetSettings, and changes are made only to the session object.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using SSWeb.HelperClasses.Utility;
using RalveLia.Config;
using Telerik.Web.UI;
using EvbeDex;
using EvbeDex.Web;
using SSWeb.HelperClasses;


namespace SSWeb.Admin.Popups
{
    public class frmLogLocation : CustomPage
    {
        protected EvbeDex.Web.Controls.ButtonBarIcon btnCancel;
        protected EvbeDex.Web.Controls.ButtonBarIcon btnOk;
        protected System.Web.UI.UpdatePanel UpdatePanel1;
        protected EvbeDex.HyperControls.SettingsContainer SettingsContainer1;
        protected EvbeDex.HyperControls.ExtensibleSetting txtEx;
        protected System.Web.UI.WebControls.TextBox txtFolder;
        protected EvbeDex.HyperControls.TextSetting txtWildcard;
        protected EvbeDex.HyperControls.DropDownSetting lstDefaultLogFileDays;

        public string UniqueInstanceID
        {
            get { return Request.QueryString["UniqueID"]; }
        }
        private string PassedLocationGUID
        {
            get { return Request.QueryString["lguid"]; }
        }
        private bool IsAddMode
        {
            get { return !PassedLocationGUID.HasValue(); }
        }
        /// <summary>
        /// Each read searches the session list again and returns null when no LocationGUID equals
        /// lguid. It needs the session settings to be present, because it dereferences
        /// CurrentSiteSettings directly.
        /// </summary>
        private ConfigLogLocation CurrentLogLocation
        {
            get { return CurrentSiteSettings.LogLocations.FirstOrDefault(p => p.LocationGUID == PassedLocationGUID); }
        }
        private ConfigSiteSettings CurrentSiteSettings
        {
            get { return Session[UniqueInstanceID + "_CurrentSiteSettings"] as ConfigSiteSettings; }
        }
        public int ServerID { get { return CurrentSiteSettings.ServerID; } }

        protected override void OnInit(EventArgs e)
        {
            // The handler is attached before base.OnInit, so it is in place before any postback
            // event is raised.
            btnOk.Click += btnSave_Click;
            base.OnInit(e);

            // The items are rebuilt on every request, postbacks included. Each item's value is a
            // day count: "0" for never, 1 to 14, 21, then months as multiples of 30, so month 3
            // has the value "90". That gives 52 items.
            lstDefaultLogFileDays.Items.Clear();
            lstDefaultLogFileDays.Items.Add(GlobalStrings.NeverDelete, "0");
            lstDefaultLogFileDays.SelectedIndex = 0;
            for (int i = 1; i <= 14; i++)
                lstDefaultLogFileDays.Items.Add(string.Format(GlobalStrings.DeleteAfterXDays, i), i.ToString());
            lstDefaultLogFileDays.Items.Add(string.Format(GlobalStrings.DeleteAfterXDays, 21), 21.ToString());
            for (int j = 1; j <= 36; j++)
                lstDefaultLogFileDays.Items.Add(string.Format(GlobalStrings.DeleteAfterXMonths, j), (j * 30).ToString());
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.LogLocation;

            if (!IsPostBack)
            {
                SetFields();
            }
        }

        private void SetFields()
        {
            // This is edit mode. If the stored MaxDays is not one of the item values (for example
            // 45), the configured default is tried next and then "0".
            if (CurrentLogLocation != null)
            {
                txtWildcard.Text = CurrentLogLocation.FileWildcard;
                txtFolder.Text = CurrentLogLocation.FilePath;

                bool success = SetListValue(lstDefaultLogFileDays.DropDownList, CurrentLogLocation.MaxDays.ToString());
                if (!success) success = SetListValue(lstDefaultLogFileDays.DropDownList, AppConfigFile.Settings.DefaultLogFileDays.ToString());
                if (!success) SetListValue(lstDefaultLogFileDays.DropDownList, "0");
            }
            else
            {
                // In add mode the page starts from the configured default, and the result of
                // SetListValue is not checked.
                SetListValue(lstDefaultLogFileDays.DropDownList, AppConfigFile.Settings.DefaultLogFileDays.ToString());
            }
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            // When ValidateSettings fails, the method returns before any message is set here.
            if (!ValidateSettings())
                return;

            bool success = false;
            string errText;

            // Add or Save is chosen by whether lguid matched a location, so an lguid that matches
            // nothing still adds a new one. If ValidateInput fails, success stays false and its
            // errText is shown.
            if (ValidateInput(out errText))
            {
                if (CurrentLogLocation == null)
                {
                    success = Add(out errText);
                }
                else
                {
                    success = Save(out errText);
                }
            }

            if (!success)
            {
                ResultFailure = errText;
            }
            else
            {
                // On success, ClosePopup() runs in the browser once the partial postback response
                // loads.
                ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "OkWindow", "ClosePopup();", true);
            }
        }

        private bool Add(out string errorText)
        {
            errorText = string.Empty;

            ConfigServer server = ConfigServer.GetOne(ServerID);
            DataTable dt;

            try
            {
                // Single quotes are doubled so the text stays inside the quoted literal, for
                // example "C:\O'Neil" becomes "C:\O''Neil". Any exception here, including an empty
                // result at Rows[0], falls to the outer catch and is reported as a communication
                // failure.
                dt = ServiceCommunication.ExecuteQuery(server.IP, string.Format("select * from verify_path('{0}', '{1}')", txtFolder.Text.Replace("'", "''"), txtWildcard.Text.Replace("'", "''"))).TableData;
                // Format detection happens only for the first location. Later locations leave
                // LogFileFormat as it is.
                if (CurrentSiteSettings.LogLocations.Count == 0)
                {
                    // A missing directory or zero matching files replaces "auto" with "W3Cex",
                    // while an explicitly chosen format is kept.
                    if (!Convert.ToBoolean(dt.Rows[0]["DirExists"]))
                    {
                        if (CurrentSiteSettings.LogFileFormat == "auto") CurrentSiteSettings.LogFileFormat = "W3Cex";
                    }
                    else if (Convert.ToInt32(dt.Rows[0]["FileMatches"]) == 0)
                    {
                        if (CurrentSiteSettings.LogFileFormat == "auto") CurrentSiteSettings.LogFileFormat = "W3Cex";
                    }
                    else if (CurrentSiteSettings.LogFileFormat == "auto")
                    {
                        // The inner try makes a failed auto_detect fall back to "W3Cex" instead of
                        // aborting the add.
                        try
                        {
                            dt = ServiceCommunication.ExecuteQuery(server.IP, string.Format("select * from auto_detect('{0}', '{1}')", txtFolder.Text.Replace("'", "''"), txtWildcard.Text.Replace("'", "''"))).TableData;

                            if (!Convert.ToBoolean(dt.Rows[0]["CouldDetect"]))
                            {
                                CurrentSiteSettings.LogFileFormat = "W3Cex";
                            }
                            else
                            {
                                CurrentSiteSettings.LogFileFormat = dt.Rows[0]["LogType"].ToString();
                            }
                        }
                        catch
                        {
                            CurrentSiteSettings.LogFileFormat = "W3Cex";
                        }
                    }

                }
            }
            catch (Exception)
            {
                errorText = string.Format(EvbeDex.Common.ResourceManager.GetGlobalResourceString("@WarningCouldNotCommunicateWithServer"), server.IP);
                return false;
            }

            // The new location is appended only after the server check has succeeded.
            ConfigLogLocation logLoc = new ConfigLogLocation();
            SetSettings(logLoc);
            CurrentSiteSettings.LogLocations.Add(logLoc);

            return true;
        }

        private bool Save(out string errorText)
        {
            errorText = string.Empty;

            // Only SetSettings is guarded, so a failure such as Convert.ToInt32 on the selected
            // value is reported with the server-communication message.
            try
            {
                SetSettings(CurrentLogLocation);
            }
            catch (Exception)
            {
                ConfigServer server = ConfigServer.GetOne(ServerID);
                errorText = string.Format(EvbeDex.Common.ResourceManager.GetGlobalResourceString("@WarningCouldNotCommunicateWithServer"), server.IP);
                return false;
            }

            return true;
        }

        private void SetSettings(ConfigLogLocation logLoc)
        {
            logLoc.FilePath = txtFolder.Text;
            logLoc.FileWildcard = txtWildcard.Text;
            // The value is a day count, so the item for 2 months stores 60.
            logLoc.MaxDays = Convert.ToInt32(lstDefaultLogFileDays.SelectedItem.Value);
        }

        private bool ValidateInput(out string errorText)
        {
            errorText = string.Empty;
            // The trimmed value is written back, so SetSettings stores the trimmed wildcard.
            txtWildcard.Text = txtWildcard.Text.Trim();

            // A pattern must contain * or ?, so "access.log" is rejected and "ex*.log" passes.
            if (txtWildcard.Text.IndexOf('*') == -1 && txtWildcard.Text.IndexOf('?') == -1)
            {
                errorText = EvbeDex.Common.ResourceManager.GetGlobalResourceString("@Error_LogWildcardsNotFound");
                return false;
            }
            // A pattern that matches everything is refused, while "*.log" is accepted.
            if (txtWildcard.Text == "*" || txtWildcard.Text == "*.*")
            {
                errorText = EvbeDex.Common.ResourceManager.GetGlobalResourceString("@Error_LogWildcardsRequireExtension");
                return false;
            }

            List<ConfigLogLocation> dirs = CurrentSiteSettings.LogLocations;
            // In edit mode the location itself is excluded, so saving it again with the same
            // folder is not a duplicate.
            if (CurrentLogLocation != null) dirs = CurrentSiteSettings.LogLocations.Where(l => l.LocationGUID != CurrentLogLocation.LocationGUID).ToList();

            // Paths are compared after trimming, but SetSettings stores txtFolder.Text untrimmed.
            // This check runs before the blank-folder check.
            if (dirs.Any(dir => dir.FilePath.Trim().EqualsInvariant(txtFolder.Text.Trim())))
            {
                errorText = EvbeDex.Common.ResourceManager.GetGlobalResourceString("@Error_LogDuplicateLocation");
                return false;
            }
            if (txtFolder.Text.Trim().HasValue())
            {
                // Any folder without a directory separator is rejected.
                if (txtFolder.Text.IndexOf(System.IO.Path.DirectorySeparatorChar) == -1)
                {
                    errorText = GlobalStrings.Error_LogLocationMissingBackslash;
                    return false;
                }
            }
            else
            {
                errorText = EvbeDex.Common.ResourceManager.GetGlobalResourceString("@Error_LogFileLocationBlank");
                return false;
            }

            return true;
        }
    }
}
