/*
 * Lets a user create or edit a scheduled email of one of their custom reports, and sends anyone
 * without enterprise functionality to Default.aspx. The "Edit" query value chooses the mode. If it
 * is empty, or none of the current user's scheduled reports has that GUID, the page acts as an add
 * form; otherwise EditReport finds that report and keeps it. On first load the drop-downs are
 * filled, then either the To address is prefilled or the stored report is copied into the fields.
 * Save validates the addresses, writes every field into the report (a new one is first appended to
 * the user's list), saves the user and closes the popup.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Web.UI;
using System.Web.UI.WebControls;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Licensing;
using RalveLia.Config.ConfigFiles;
using EvbeDex.Common.Utilities.Text;
using EvbeDex.Common;

namespace SSWeb.Client
{
    public class frmEmailReport : CustomPage
    {
        /// <summary>
        /// Cache for EditReport; it stays null in add mode or when no report matches the Edit GUID.
        /// </summary>
        private ConfigScheduledReport _editReport;
        protected EvbeDex.Web.WebControls.MenuBar menuItems;
        protected EvbeDex.Web.WebControls.MenuItem btnSave;
        protected UpdatePanel pnlUpdate;
        protected EvbeDex.HyperControls.SettingsContainer tblOptions;
        protected EvbeDex.HyperControls.DropDownSetting lstReports;
        protected EvbeDex.HyperControls.DropDownSetting lstFrequency;
        protected EvbeDex.HyperControls.TextSetting txtTo;
        protected EvbeDex.HyperControls.TextSetting txtCC;
        protected EvbeDex.HyperControls.TextSetting txtSubject;
        protected EvbeDex.HyperControls.DropDownSetting lstEmailFormat;
        protected EvbeDex.HyperControls.DropDownSetting lstLanguage;
        protected EvbeDex.HyperControls.CheckBoxSetting chkCharts;
        protected EvbeDex.HyperControls.MultiLineTextSetting txtMessage;

        /// <summary>
        /// A missing Edit parameter becomes an empty string, so the HasValue checks never see null.
        /// </summary>
        private string EditGuid { get { return Request.QueryString["Edit"] ?? ""; } }
        private bool IsAddMode { get { return !EditGuid.HasValue(); } }
        /// <summary>
        /// While the cache is null and a GUID is given, every read searches the user's scheduled
        /// reports again, so an unmatched GUID costs one search per access.
        /// </summary>
        private ConfigScheduledReport EditReport { 
            get 
            {
                // If no report object is loaded and we're not in add mode, try to load it up.
                if (_editReport == null && EditGuid.HasValue())
                    _editReport = CurrentUser.ScheduledReports.FirstOrDefault(s => s.GUID == EditGuid); 

                return _editReport;
            }
        }

        #region Properties
        #endregion

        #region Constructors
        #endregion

        #region Methods
        #endregion

        #region Events
        protected override void OnInit(EventArgs e)
        {
            btnSave.Click += SaveButton_Click;
            this.Load += Page_Load;
            base.OnInit(e);
        }
        #endregion

        #region EventHandlers
        private void Page_Load(Object sender, EventArgs e)
        {
            //handle the page title
            Title = GlobalStrings.ScheduledEmailReport;

            if (!LicensingHelper.HasEnterpriseFunctionality)
            {
                // The single-argument Redirect ends the response, so the form setup below does not
                // run for unlicensed users.
                Response.Redirect("~/Default.aspx");
            }

            if (!IsPostBack)
            {
                // Lists must be filled before SetFields, because SetFields can only select values
                // that already exist in them.
                SetLists();

                // An Edit GUID that matches none of the user's reports is treated like add mode
                // rather than failing.
                if (IsAddMode || EditReport == null)
                    SetFieldsForNew();
                else
                    SetFields();
                lstReports.Focus();
            }
        }

        /// <summary>
        /// Each address field is split on commas and semicolons, and blank pieces are skipped. The
        /// first invalid address ends the check with a field-specific message. CC may be empty, but
        /// To needs at least one valid address, so a To of " ;, " fails at the emailSet check.
        /// </summary>
        private bool ValidateInput(out string errorText)
        {
            errorText = "";
            bool emailSet = false;
            foreach (string email in txtTo.Text.Split(new[] { ',', ';' }))
            {
                string emailString = email.Trim();
                if (emailString.Length > 0)
                {
                    if (!Parser.VerifyEmail(emailString))
                    {
                        errorText = GlobalStrings.Error_InvalidEmail;
                        return false;
                    }
                    emailSet = true;
                }
            }

            foreach (string email in txtCC.Text.Split(new[] { ',', ';' }))
            {
                string emailString = email.Trim();
                if (emailString.Length > 0 && !Parser.VerifyEmail(emailString))
                {
                    errorText = GlobalStrings.Error_InvalidEmailCC;
                    return false;
                }
            }

            if (!emailSet)
            {
                errorText = GlobalStrings.Error_InvalidEmail;
                return false;
            }

            return true;
        }

        /// <summary>
        /// Builds one entry per XML file in App_Data/Translations, with entries sorted by native
        /// name through the SortedList. The culture code is the file name up to the first dot, so
        /// "de.xml" gives value "de" shown as "Deutsch". An unknown code stays as its own display
        /// text.
        /// </summary>
        private void SetLanguageList(string sellang)
        {
            lstLanguage.Items.Clear();

            // Create a list of languages, ordering them by their native language
            SortedList languages = new SortedList();
            DirectoryInfo DI = new DirectoryInfo(EvbeDex.Web.WebPath.PhysicalAppPath + @"App_Data/Translations");
            // A missing folder gives an empty language list instead of an exception.
            foreach (FileInfo fi in DI.Exists ? DI.GetFiles("*.xml") : new FileInfo[0])
            {
                string cultureName = fi.Name.Split('.')[0];
                string nativeName = cultureName;
                try
                {
                    CultureInfo culture = new CultureInfo(cultureName);
                    nativeName = culture.NativeName;
                }
                catch
                {
                }
                languages.Add(nativeName, new ListItem(nativeName, cultureName));
            }
            // sel stops after the first match. With no stored language, both the full UI culture
            // name and its two-letter code count, so with UI culture "fr-FR" either "fr-FR.xml" or
            // "fr.xml" is selected, whichever sorts first.
            bool sel = false;
            foreach (string key in languages.Keys)
            {
                ListItem lang = (ListItem)languages[key];
                if (sellang.IsNullOrEmpty())
                {
                    if ((lang.Value == Thread.CurrentThread.CurrentUICulture.ToString() || lang.Value == Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName) && !sel)
                    {
                        sel = true;
                        lang.Selected = true;
                    }
                }
                else
                {
                    if (lang.Value == sellang && !sel)
                    {
                        sel = true;
                        lang.Selected = true;
                    }
                }
                lstLanguage.Items.Add(lang);
            }

        }


        /// <summary>
        /// Sets the drop down lists
        /// </summary>
        private void SetLists()
        {
            // These numeric values are what Save parses into Frequency and what SetFields
            // reselects through Frequency.ToString().
            lstFrequency.Items.Clear();
            lstFrequency.Items.Add(GlobalStrings.Monthly, 30);
            lstFrequency.Items.Add(GlobalStrings.Weekly, 7);
            lstFrequency.Items.Add(GlobalStrings.Daily, 1);
            

            lstEmailFormat.Items.Clear();
            // Values are cast to EmailFormats in Save and matched as integer text in SetFields;
            // only 0, 2 and 3 are offered.
            lstEmailFormat.Items.Add(GlobalStrings.EmailFormatHtml, 0);
            lstEmailFormat.Items.Add(GlobalStrings.EmailFormatHtmlPlusPdf, 2);
            lstEmailFormat.Items.Add(GlobalStrings.EmailFormatHtmlPlusCsv, 3);

            SetLanguageList((EditReport != null) ? EditReport.LanguageOverride : "");


            // Each value is "custom," plus the report GUID, which Save splits back into ReportType
            // and ReportID.
            ConfigUser user = ConfigUser.GetOne(Authentication.ActiveAccount.SiteID, Authentication.ActiveAccount.Username, Authentication.IsImpersonating);
            foreach (CustomReport c in user.CustomReports)
            {
                string name = c.name;
                // Names starting with "@" are resource keys and are replaced by their localized
                // text.
                if (name.StartsWith("@"))
                {
                    name = EvbeDex.Common.ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent(name);
                }

                lstReports.Items.Add(name, "custom," + c.guid);
            }
            // With no custom reports the list is disabled and an error is shown, since a schedule
            // needs a report to send.
            lstReports.Enabled = lstReports.Items.Count > 0;

            if (lstReports.Items.Count == 0)
            {
                ResultFailure = GlobalStrings.NoCustomReports;
            }
        }

        /// <summary>
        /// Sets fields for new
        /// </summary>
        private void SetFieldsForNew()
        {
            ConfigUser user = ConfigUser.GetOne(Authentication.ActiveAccount.SiteID, Authentication.ActiveAccount.Username, Authentication.IsImpersonating);
            // New schedules default to the user's password-recovery address.
            txtTo.Text = user.EmailForPasswordRecovery;
        }


        /// <summary>
        /// Sets the fields from the report being edited
        /// </summary>
        private void SetFields()
        {
            // Rebuilds the "type,ID" list value; Save stored the type in lowercase, so it matches
            // the "custom," prefix.
            lstReports.DropDownList.SelectValue(EditReport.ReportType + "," + EditReport.ReportID);
            lstFrequency.DropDownList.SelectValue(EditReport.Frequency.ToString());
            txtTo.Text = EditReport.ToAddress;
            txtCC.Text = EditReport.CCAddress;
            txtSubject.Text = EditReport.SubjectOverride;
            txtMessage.Text = EditReport.Message;
            chkCharts.Checked = EditReport.ShowCharts;
            lstEmailFormat.DropDownList.SelectValue(((int)EditReport.EmailFormat).ToString());
        }

        /// <summary>
        /// Event handler for save button being clicked
        /// </summary>
        private void SaveButton_Click(Object sender, EventArgs e)
        {
            // The popup closes only on success, so a validation or save error stays visible.
            if (Save())
                ScriptManager.RegisterStartupScript(this, GetType(), "closeup", "DoPopupWindowClose();", true); //Close via AJAX
        }

        /// <summary>
        /// Saves our configuration
        /// </summary>
        private bool Save()
        {
            if (!ValidateSettings())
                return false;

            string errorText;
            if (!ValidateInput(out errorText))
            {
                ResultFailure = errorText;
                return false;
            }

            try
            {
                ConfigScheduledReport report = EditReport;

                // Verify we need to create a new report (addmode, or load failed which is otherwise bad http params)
                if (IsAddMode || report == null)
                {
                    report = new ConfigScheduledReport() { DateLastSentUTC = DateTime.UtcNow, GUID = Guid.NewGuid().ToString("N") };
                    CurrentUser.ScheduledReports.Add(report);
                }

                // The split is limited to two parts, so any later commas stay in the ID:
                // "custom,abc" gives type "custom" and ID "abc".
                report.ReportType = lstReports.SelectedValue.Split(new[] { ',' }, 2)[0].ToLower(System.Globalization.CultureInfo.InvariantCulture);
                report.ReportID = lstReports.SelectedValue.Split(new[] { ',' }, 2)[1];

                report.Frequency = int.Parse(lstFrequency.SelectedValue);
                report.EmailFormat = (ConfigScheduledReport.EmailFormats)int.Parse(lstEmailFormat.SelectedValue);

                report.ToAddress = txtTo.Text;
                report.CCAddress = txtCC.Text;
                report.SubjectOverride = txtSubject.Text;
                report.Message = txtMessage.Text;
                report.ShowCharts = chkCharts.Checked;
                // Falls back to an empty string when no language is selected, the same value
                // SetLists passes for "no override".
                report.LanguageOverride = lstLanguage.SelectedValue ?? "";

                // Saving the user writes the scheduled report list along with the rest of the
                // user's configuration.
                CurrentUser.Save();

                return true;
            }
            catch (Exception ex)
            {
                // Any failure while building or saving is shown as the exception message instead
                // of being thrown.
                ResultFailure = ex.Message;
                return false;
            }
        }
        #endregion
    }
}
