/*
 * Edits one site user's account and report preferences: the user named by the "username" query
 * value, a new user when no user is found, or the signed-in account when action is "mysettings".
 * OnInit calls LoadEditUser first, so TheUser and IsAddMode are set before any other step runs.
 * Page_Load checks access; on the first request only, it fills the lists, sets what is visible,
 * copies the user's values into the controls and loads skins. On save, the form is checked, copied
 * onto a new or existing ConfigUser through FillUserSettings and saved. The session's remembered
 * report dates are then reset, and a skin cookie may be written.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using RalveLia;
using SSWeb.HelperClasses;
using EvbeDex.Web;
using EvbeDex.Web.WebControls;
using EvbeDex.Web.Controls;
using EvbeDex.HyperControls;
using RalveLia.Config;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Events;
using MenuItem = EvbeDex.Web.WebControls.MenuItem;

namespace SSWeb.Client
{
    public partial class frmUser : CustomPage
    {
        /// <summary>
        /// Set on every request by LoadEditUser; null means the page is adding a new user.
        /// </summary>
        private ConfigUser TheUser;

        protected MenuBar menuItems;
        protected MenuItem btnSave;
        protected MenuItem btnShowPassword;
        protected MenuItem btnCancel;
        protected UpdatePanel UpdatePanel3;
        protected HyperTabStrip HyperTabStrip1;
        protected HyperTabItem HyperTabItem1;
        protected HyperTabItem HyperTabItem2;
        protected UpdatePanel UpdatePanel5;
        protected HyperMultiPage MP1;
        protected HyperPageView UserTab;
        protected TextSetting txtUserName;
        protected TextSetting txtEmailAddress;
        protected PasswordSetting txtCurrentPassword;
        protected PasswordSetting txtNewPassword;
        protected PasswordSetting txtNewPasswordConfirmed;
        protected CheckBoxSetting chkDomainAdmin;
        protected DropDownSetting lstSkins;
        protected HyperPageView ReportOptionsTab;

        protected DropDownSetting lstDefaultDateRange;
        protected DropDownSetting lstDefaultRows;
        protected DropDownSetting lstSeoReportCharts;
        protected CheckBoxSetting chkResolveIps;
        protected CheckBoxSetting chkShowPercentages;
        protected CheckBoxSetting chkAutoGenerate;

        /// <summary>
        /// A missing "action" value becomes an empty string, so the page is then not in my-settings
        /// mode.
        /// </summary>
        private bool IsMySettings
        {
            get
            {
                return (Request.QueryString["action"] ?? "").EqualsInvariant("mysettings");
            }
        }

        /// <summary>
        /// Not kept between requests; LoadEditUser recomputes it each time from whether TheUser was
        /// found.
        /// </summary>
        private bool IsAddMode
        {
            get;
            set;
        }

        /// <summary>
        /// Kept in session state so the value outlives this page; a missing entry reads back as
        /// null. A successful save sets both dates.
        /// </summary>
        private DateTime? LastSelectedStartDate
        {
            get { return (DateTime?)Session["lastSelectedStartDate"]; }
            set { Session["lastSelectedStartDate"] = value; }
        }

        private DateTime? LastSelectedEndDate
        {
            get { return (DateTime?)Session["lastSelectedEndDate"]; }
            set { Session["lastSelectedEndDate"] = value; }
        }

        /// <summary>
        /// Kept in view state so the skin chosen on the first request survives postbacks for the
        /// comparison in btnSave_Click. It stays empty when no list item matched or the list is
        /// hidden.
        /// </summary>
        public string SkinLoadedOnLoad
        {
            get { return (ViewState["SkinLoadedOnLoad"] ?? "").ToString(); }
            set { ViewState["SkinLoadedOnLoad"] = value; }
        }

        #region Standard events

        /// <summary>
        /// LoadEditUser runs before anything else because the cancel button setup here and every
        /// later step depend on TheUser and IsAddMode. In my-settings mode Cancel links back to
        /// frmUsers.aspx; otherwise it closes the popup window through client script.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            LoadEditUser();

            btnShowPassword.Click += new EventHandler(btnShowPassword_Click);
            btnSave.Click += new EventHandler(btnSave_Click);

            if (IsMySettings)
            {
                btnCancel.Text = GlobalStrings.Cancel;
                btnCancel.NavigateUrl = "frmUsers.aspx";
            }
            else
            {
                btnCancel.Text = GlobalStrings.Close;
                btnCancel.ClientSideCommand = "DoPopupWindowClose();";
            }
            Load += new EventHandler(Page_Load);
            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            // Users without access are sent to the logout page, and the rest of the load is
            // skipped.
            if (!CheckHasPermissions())
            {
                Response.Redirect(WebPath.VirtualAppPath + "Logout.aspx");
                return;
            }

            Title = IsMySettings ? GlobalStrings.AccountSettings : GlobalStrings.User;
            SetControlText();
            // The lists and field values are filled only on the first request, so a postback does
            // not overwrite what the user typed.
            if (!IsPostBack)
            {
                // Only an explicit true asks the parent window to refresh its 'UserSettings'
                // section; a missing or false value does nothing.
                bool? shouldUpdateSection = Request.QueryBool("updateSection");
                if (shouldUpdateSection.HasValue && shouldUpdateSection == true)
                {
                    ScriptManager.RegisterClientScriptBlock(this.Page, GetType(), "UpdateSectionSettings", "parent.UpdateSection('UserSettings');", true);
                }
                FillLists();
                ShowHideElements();
                SetFields();
                LoadSkins();
            }
        }

        private void LoadEditUser()
        {
            // The lookup is limited to the active account's site. An empty or missing name skips
            // the lookup and leaves add mode.
            var loadedUserName = IsMySettings ? Authentication.ActiveAccount.Username : Request.QueryString["username"];
            TheUser = !string.IsNullOrEmpty(loadedUserName) ? ConfigUser.GetOne(Authentication.ActiveAccount.SiteID, loadedUserName, false) : null;
            IsAddMode = TheUser == null;
        }

        private void SetControlText()
        {
            txtNewPassword.LabelText = IsAddMode ? GlobalStrings.Password : GlobalStrings.PasswordNew;
        }

        private void FillLists()
        {
            // Each item's value is the enum member name, so FillUserSettings can parse it back
            // with Enum.Parse.
            lstDefaultDateRange.Items.Add(GlobalStrings.DateRange_Today, ReportRequestDateRangeOption.Today.ToString());
            lstDefaultDateRange.Items.Add(GlobalStrings.DateRange_Yesterday, ReportRequestDateRangeOption.Yesterday.ToString());
            lstDefaultDateRange.Items.Add(GlobalStrings.DateRange_Last7Days, ReportRequestDateRangeOption.Last7Days.ToString());
            lstDefaultDateRange.Items.Add(GlobalStrings.DateRange_WeekToDate, ReportRequestDateRangeOption.WeekToDate.ToString());
            lstDefaultDateRange.Items.Add(GlobalStrings.DateRange_Last30Days, ReportRequestDateRangeOption.Last30Days.ToString());
            lstDefaultDateRange.Items.Add(GlobalStrings.DateRange_Last90Days, ReportRequestDateRangeOption.Last90Days.ToString());
            lstDefaultDateRange.Items.Add(GlobalStrings.DateRange_Last365Days, ReportRequestDateRangeOption.Last365Days.ToString());
            lstDefaultDateRange.Items.Add(GlobalStrings.DateRange_MonthToDate, ReportRequestDateRangeOption.MonthToDate.ToString());
            // RowOptionsList is comma-separated, and "0" is labelled All but keeps 0 as its value.
            // For example, "10,25,0" gives the items 10, 25 and All.
            foreach (string rowOption in AppConfigFile.Settings.RowOptionsList.Split(','))
            {
                lstDefaultRows.Items.Add(rowOption == "0" ? GlobalStrings.All : rowOption, rowOption);
            }

            // These three values must match the switches in SetFields and FillUserSettings.
            lstSeoReportCharts.Items.Add(GlobalStrings.None, "none");
            lstSeoReportCharts.Items.Add(GlobalStrings.All, "all");
            lstSeoReportCharts.Items.Add(SSWeb.HelperClasses.Strings.Client.frmUser.TrendReportsOnly, "trendonly");
        }

        private void ShowHideElements()
        {
            txtCurrentPassword.ReadOnly = false;
            txtUserName.ReadOnly = !IsAddMode;
            // The domain admin box is shown only to domain or system admins. The show-password
            // button appears only for a system admin editing an existing user; my-settings mode
            // hides both again below.
            chkDomainAdmin.Visible = Authentication.ActiveAccount.SecurityLevel == AuthenticationSecurityLevel.DomainAdmin || Authentication.ActiveAccount.SecurityLevel == AuthenticationSecurityLevel.SystemAdmin;
            btnShowPassword.Visible = Authentication.SystemAdminLoggedIn && !IsAddMode;

            // The current password field starts hidden in both modes; only btnShowPassword_Click
            // makes it visible.
            if (IsMySettings)
            {
                chkDomainAdmin.Visible = false;
                btnShowPassword.Visible = false;
                btnCancel.Visible = false;
                txtCurrentPassword.Visible = false;
            }
            else
            {
                txtCurrentPassword.Visible = false;
            }
        }

        private void SetFields()
        {
            // A new user starts with Last7Days, 25 rows, all charts, percentages and
            // auto-generation on, and IP resolving off.
            if (IsAddMode)
            {
                lstDefaultDateRange.DropDownList.SelectValue(ReportRequestDateRangeOption.Last7Days.ToString());
                lstDefaultRows.DropDownList.SelectValue("25");
                lstSeoReportCharts.DropDownList.SelectValue("all");
                chkShowPercentages.Checked = true;
                chkAutoGenerate.Checked = true;
                chkResolveIps.Checked = false;
                return;
            }

            txtUserName.Text = TheUser.UserName;
            // The box is checked for an "admin" security level or for the site owner. For the
            // owner it is disabled, so FillUserSettings leaves the owner's security level
            // untouched.
            chkDomainAdmin.Checked = TheUser.SecurityLevel.EqualsInvariant("admin") || TheUser.IsSiteOwner;
            chkResolveIps.Checked = TheUser.ResolveIPs;
            chkAutoGenerate.Checked = TheUser.AutoGenReports;
            if (TheUser.IsSiteOwner)
            {
                chkDomainAdmin.Enabled = false;
            }
            if (Authentication.SystemAdminLoggedIn)
            {
                // The stored password is loaded only when a system admin is signed in; it stays
                // hidden until the show-password button is clicked.
                txtCurrentPassword.Text = TheUser.Password.Trim();
            }
            txtEmailAddress.Text = TheUser.EmailForPasswordRecovery;

            lstDefaultDateRange.DropDownList.SelectValue(TheUser.DefaultDateRange.ToString());
            lstDefaultRows.DropDownList.SelectValue(TheUser.DefaultRowCount.ToString());

            // Starts as "none", so any chart option outside the three cases below selects None.
            string chartValue = "none";
            switch (TheUser.SeoChartVisibility)
            {
                case RalveLia.Config.SEO.SeoChartViewOption.AllCharts:
                    chartValue = "all";
                    break;
                case RalveLia.Config.SEO.SeoChartViewOption.None:
                    chartValue = "none";
                    break;
                case RalveLia.Config.SEO.SeoChartViewOption.TrendOnly:
                    chartValue = "trendonly";
                    break;
            }
            lstSeoReportCharts.DropDownList.SelectValue(chartValue);

            chkShowPercentages.Checked = TheUser.ShowPercentagesInReportColumns;
        }

        private void LoadSkins()
        {
            // Skins are offered only when both the site settings and the app config allow user
            // overrides. A hidden list makes FillUserSettings and both save paths skip the skin
            // and its cookie.
            if (CurrentSite.GetSiteSettings().AllowSkinOverrideByUser && AppConfigFile.Settings.AllowSkinOverrideBySite)
            {
                string[] skins = SkinXml.GetSTIF3Skins();

                // The first item has an empty value for the site default; skin items use the skin
                // name as both text and value.
                lstSkins.Items.Add(GlobalStrings.UseSiteDefault, "");

                foreach (string s in skins)
                {
                    lstSkins.Items.Add(s, s);
                }

                string userSkin = "";
                if (!IsAddMode)
                {
                    userSkin = TheUser.Skin;
                }

                // Matching is done on item text, and the first match is selected and remembered.
                // If nothing matches, nothing is selected and SkinLoadedOnLoad stays empty.
                foreach (ListItem li in lstSkins.Items)
                {
                    if (li.Text == userSkin)
                    {
                        lstSkins.DropDownList.SelectValue(li.Text);
                        SkinLoadedOnLoad = li.Text;
                        break;
                    }
                }
            }
            else { lstSkins.Visible = false; }
        }
        #endregion

        #region Button events

        /// <summary>
        /// Shows the current password, filled in SetFields for system admins, as read-only text,
        /// then hides the button.
        /// </summary>
        private void btnShowPassword_Click(object sender, EventArgs e)
        {
            txtCurrentPassword.ReadOnly = true;
            txtCurrentPassword.Visible = true;
            btnShowPassword.Visible = false;
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            // ValidateSettings runs first, and any failure stops the save before AddUser or
            // SaveUser runs.
            if (!ValidateSettings())
            {
                return;
            }

            string errorText;
            if ((IsAddMode ? AddUser(out errorText) : SaveUser(out errorText)))
            {
                DateTime startDate, endDate;
                // The session start and end dates are recomputed from CurrentUser's default range
                // in the site's time zone.
                ReportRequest.GetDateRange(CurrentUser.DefaultDateRange, SiteSettings.TimeZoneIndex, out startDate, out endDate, false);
                LastSelectedStartDate = startDate;
                LastSelectedEndDate = endDate;
                // My-settings mode shows a success message on the page; otherwise the popup is
                // closed once the response loads.
                if (IsMySettings)
                {
                    ResultSuccess = GlobalStrings.SettingsSaved;
                }
                else
                {
                    ScriptManager.RegisterStartupScript(this, GetType(), "closeup", "DoPopupWindowClose();", true);
                }
            }
            else
            {
                ResultFailure = errorText;
            }

            // Runs whether or not the save succeeded. The client refresh() script is registered
            // whenever the selected skin differs from the one loaded on the first request.
            if (SkinLoadedOnLoad != lstSkins.SelectedValue)
            {
                ScriptManager.RegisterStartupScript(this.Page, GetType(), "refreshSkin", "refresh();", true);
            }
        }

        #endregion

        /// <summary>
        /// The "SS4Skin" cookie holds the selected skin value for ten days. Session["Theme"] is
        /// cleared.
        /// </summary>
        private void SetSkinSessionAndCookie()
        {
            HttpCookie skinCookie = new HttpCookie("SS4Skin", lstSkins.SelectedItem.Value);
            skinCookie.Expires = DateTime.Now.AddDays(10);
            Response.Cookies.Add(skinCookie);
            Session["Theme"] = null;
        }

        /// <summary>
        /// Order matters: validation, then a new user with the active site, trimmed name and
        /// password, and the default event groups and profiles. The form settings come next, then
        /// the save. Any exception turns into the generic FailedToSaveSettings message.
        /// </summary>
        private bool AddUser(out string errorText)
        {
            try
            {
                if (!CustomValidation(out errorText))
                {
                    return false;
                }

                var newUser = new ConfigUser
                {
                    SiteID = Authentication.ActiveAccount.SiteID,
                    UserName = txtUserName.Text.Trim(),
                    Password = txtNewPassword.Text.Trim(),
                    EventGroups = EventGroupHandler.LoadDefaultEventGroups(),
                    EventProfiles = EventProfileHandler.LoadDefaultEventProfiles()
                };
                FillUserSettings(newUser);
                newUser.Save();
                if (lstSkins.Visible)
                {
                    SetSkinSessionAndCookie();
                }
                return true;
            }
            catch
            {
                errorText = GlobalStrings.FailedToSaveSettings;
                return false;
            }
        }

        /// <summary>
        /// CustomValidation checks nothing outside add mode, so here it passes and the password
        /// rule in HandlePasswordChange is the only check. Any exception gives
        /// FailedToSaveSettings.
        /// </summary>
        private bool SaveUser(out string errorText)
        {
            try
            {
                if (!CustomValidation(out errorText))
                {
                    return false;
                }

                if (!HandlePasswordChange(out errorText))
                {
                    return false;
                }
                FillUserSettings(TheUser);
                TheUser.Save();
                if (lstSkins.Visible)
                {
                    SetSkinSessionAndCookie();
                }
                return true;
            }
            catch
            {
                errorText = GlobalStrings.FailedToSaveSettings;
                return false;
            }
        }

        /// <summary>
        /// A blank new password keeps the current one. A non-blank one must equal the confirmation:
        /// "abc" against "abd" fails with ErrorPasswordNoMatch, while "" against "x" passes and
        /// changes nothing.
        /// </summary>
        private bool HandlePasswordChange(out string errorText)
        {
            errorText = "";
            string newPass1 = txtNewPassword.Text.Trim();
            string newPass2 = txtNewPasswordConfirmed.Text.Trim();
            if (newPass1.Length > 0 && newPass1 != newPass2)
            {
                errorText = GlobalStrings.ErrorPasswordNoMatch;
                return false;
            }

            if ((newPass1.Length > 0))
            {
                TheUser.Password = newPass1.Trim();
            }

            return true;
        }

        private void FillUserSettings(ConfigUser user)
        {
            // TryParse writes 0 into DefaultRowCount when the selected value does not parse.
            int.TryParse(lstDefaultRows.SelectedValue, out user.DefaultRowCount);
            user.ResolveIPs = chkResolveIps.Checked;
            user.AutoGenReports = chkAutoGenerate.Checked;
            user.EmailForPasswordRecovery = txtEmailAddress.Text.Trim();
            // A value outside the three cases leaves SeoChartVisibility as it was.
            switch (lstSeoReportCharts.SelectedValue)
            {
                case "none":
                    user.SeoChartVisibility = RalveLia.Config.SEO.SeoChartViewOption.None;
                    break;
                case "all":
                    user.SeoChartVisibility = RalveLia.Config.SEO.SeoChartViewOption.AllCharts;
                    break;
                case "trendonly":
                    user.SeoChartVisibility = RalveLia.Config.SEO.SeoChartViewOption.TrendOnly;
                    break;
            }

            // If the selected value does not parse, the exception is swallowed and
            // DefaultDateRange keeps its previous value.
            try
            {
                user.DefaultDateRange = (ReportRequestDateRangeOption)Enum.Parse(typeof(ReportRequestDateRangeOption), lstDefaultDateRange.SelectedValue);
            }
            catch
            {
            }

            if (lstSkins.Visible)
            {
                user.Skin = lstSkins.SelectedValue;
            }

            // The security level is written only while the box is enabled; SetFields disables it
            // for site owners.
            if (chkDomainAdmin.Enabled)
            {
                user.SecurityLevel = chkDomainAdmin.Checked ? "Admin" : "User";
            }

            user.ShowPercentagesInReportColumns = chkShowPercentages.Checked;
        }

        /// <summary>
        /// Only add mode is checked here: name required, password required, password and
        /// confirmation equal, and no existing user with that name on the active site. In edit mode
        /// the method returns true.
        /// </summary>
        private bool CustomValidation(out string errorText)
        {
            errorText = "";
            string newPass1 = txtNewPassword.Text.Trim();
            string newPass2 = txtNewPasswordConfirmed.Text.Trim();

            if (IsAddMode)
            {
                string newUserName = txtUserName.Text.Trim();
                if (newUserName.Length == 0)
                {
                    errorText = SSWeb.HelperClasses.Strings.Client.frmUser.Error_EmptyName;
                    return false;
                }

                if (newPass1.Length == 0)
                {
                    errorText = SSWeb.HelperClasses.Strings.Client.frmUser.Error_EmptyPassword;
                    return false;
                }

                if (newPass1 != newPass2)
                {
                    errorText = GlobalStrings.ErrorPasswordNoMatch;
                    return false;
                }

                if (ConfigUser.GetOne(Authentication.ActiveAccount.SiteID, newUserName, false) != null)
                {
                    errorText = SSWeb.HelperClasses.Strings.Client.frmUser.Error_UserAlreadyExists;
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Access is granted to an impersonating system admin, to a domain admin, or to a plain
        /// user in my-settings mode; anyone else is logged out by Page_Load.
        /// </summary>
        private bool CheckHasPermissions()
        {
            if (Authentication.SystemAdminLoggedIn && Authentication.IsImpersonating) { return true; }
            if (Authentication.ActiveAccount.SecurityLevel == AuthenticationSecurityLevel.DomainAdmin) { return true; }
            if (Authentication.ActiveAccount.SecurityLevel == AuthenticationSecurityLevel.User && IsMySettings) { return true; }
            return false;
        }
    }
}
