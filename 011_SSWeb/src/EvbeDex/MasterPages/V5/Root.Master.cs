/*
 * Builds the frameset shell that hosts the site's pages: header actions, a navigator sidebar whose
 * panel controls are loaded into an update panel, and a content frame whose src is chosen late in
 * the request. During load, the query string and cookies pick the current navigation section
 * (SetupSection), and CreateSidebar then builds panels and navigator links for that section.
 * During prerender, SetupRedirection takes the one-shot Session["RedirectURL"] and picks the frame
 * page from the user type and the site settings. State is shared through the session keys
 * NavigationSessionCurrent, RootFirstLoad and RedirectURL, and through the SessionKey,
 * PanelLoadedState and PageTitle hidden fields.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Common;
using EvbeDex.Web;
using EvbeDex.Web.Controls;
using EvbeDex.Web.WebControls;
using EvbeDex.HyperControls;
using SSWeb.HelperClasses;
using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses.Utility;

namespace EvbeDex.MasterPages.V5
{
    /// <summary>
    /// Main master page for pages that are contained within the main frameset
    /// </summary>
    public partial class Root : CustomMasterPage
    {
        public static string DefaultLogoutPage = "Logout.aspx";
        public static string DefaultPage = "Default.aspx";
        /// <summary>
        /// Format string for the help modal: {0} takes the page URL and {1} takes extra
        /// information.
        /// </summary>
        public static string DefaultHelpPage = "Common/Modals/frmHelp.aspx?url={0}&extraInfo={1}";
        /// <summary>
        /// Default login page for after login.  The trend report on the year
        /// shows the overall picture of the site, so it is desirable to show that page
        /// first.
        /// </summary>
        public static string DefaultEntryPage { get { return "Client/frmViewReports.aspx?Custom=False" +
            "&ReportType=ReportItem&subReportName=Traffic_Trend"; } }
        public string GetUpdatesFunc { get { return "SSWeb.Services.svcRealTimeService.GetUpdates"; } }
        /// <summary>
        /// Interval written as the invariant string "60000", which is one minute when read as
        /// milliseconds.
        /// </summary>
        public string GetUpdatesFuncMs { get { return 60000.ToString(CultureInfo.InvariantCulture); } }
        private readonly bool sectionChanged;
        public LinkButton lnkUpdate;
        public StyledUpdatePanel StyledUpdatePanel1;
        public int TotalSectionCount;
        /// <summary>
        /// Set to the frame's src in SetupRedirection; it is also handed to panel controls and used
        /// in the update postback argument.
        /// </summary>
        private string currentPage = "";
        public string ProcessingText { get { return GlobalStrings.Processing; } }
        public string LoadingRequestText { get { return GlobalStrings.LoadingRequest; } }
        public string LoadingText { get { return GlobalStrings.Loading; } }
        public string SectionIsLoadingText { get { return GlobalStrings.SectionIsLoading; } }
        /// <summary>
        /// Rendered into page script as the literal text false, not as a .NET boolean.
        /// </summary>
        public string SyncPanels { get { return "false"; } }
        public string DefaultAspx { get { return WebPath.VirtualAppPath + DefaultPage; } }
        public string LogoutAspx { get { return WebPath.VirtualAppPath + DefaultLogoutPage; } }
        /// <summary>
        /// Turns the postback call into one whose argument is computed in the browser:
        /// __doPostBack('&lt;id&gt;','') becomes __doPostBack('&lt;id&gt;',name + "|" +
        /// currentPage), so the script calling it must have name and currentPage in scope.
        /// </summary>
        public string UpdateLink { get { return Page.ClientScript.GetPostBackEventReference(lnkUpdate, "").Replace("''", "name + \"|\" + currentPage"); } }

        /// <summary>
        /// Default page for administrators. The license manager is shown when a license redirect is pending.
        /// </summary>
        public string DefaultAdminPage
        {
            get
            {
                // Any failure while reading the license cookie is ignored, and control falls
                // through to the sites preview.
                try
                {
                    var doLicenseRedirect = CookieParser.GetCookieHashValue(Request, "doLicenseRedirect");
                    if (!string.IsNullOrEmpty(doLicenseRedirect) && doLicenseRedirect.EqualsInvariant("true"))
                    {
                        // The session section is moved to AdminSettings so the navigator matches
                        // the license manager shown in the frame.
                        NavigationSection.SetCurrentSection(Session, "AdminSettings", "NavigationSessionCurrent");
                        return "Admin/frmLicenseManager.aspx";
                    }
                }
                catch { }

                // Both outcomes return the same preview page; only this branch also moves the
                // session section to Sites.
                if (Request.QueryString["ViewSites"].HasValue())
                {
                    NavigationSection.SetCurrentSection(Session, "Sites", "NavigationSessionCurrent");
                    return "Admin/frmEmptyPreviewOuter.aspx?type=sites";
                }
                return "Admin/frmEmptyPreviewOuter.aspx?type=sites";
            }
        }

        /// <summary>
        /// Key that identifies the panel state of this page, created on first use
        /// </summary>
        public string sessionKey
        {
            get
            {
                // Created on first read as a 32-digit hex GUID with no hyphens, and kept in a
                // hidden field so the same key round-trips on every postback of this page.
                if (SessionKey.Value.IsNullOrEmpty())
                    SessionKey.Value = Guid.NewGuid().ToString("n");
                return SessionKey.Value;
            }
        }
        
        /// <summary>
        /// Wires up the update link and the help menu
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            // Handlers are attached during init, before postback events are raised, so an update
            // postback reaches lnkUpdate_Click.
            lnkUpdate.Click += lnkUpdate_Click;
            HA.RenderHelpMenu += HA_RenderHelpMenu;
            // The global menu item is hidden from the start; BuildGlobalNewButton hides it again
            // on first requests.
            HeaderNav.ShowGlobalMenuItem = false;
            base.OnInit(e);
        }

        /// <summary>
        /// Performs redirect logic if necessary (dependent upon current sections)
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            // Runs after load and all postback events and before children prerender, so the frame
            // src reflects the section chosen earlier in the request.
            SetupRedirection();
            base.OnPreRender(e);
        }

        /// <summary>
        /// Populate sections and create sidebar
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            // Service references make the script manager emit client proxies; GetUpdatesFunc names
            // a method reached through the first one.
            ScriptManager1.Services.Add(new ServiceReference("~/Services/svcRealTimeService.asmx"));
            ScriptManager1.Services.Add(new ServiceReference("~/Services/svcLocalGrid.asmx"));
            ScriptManager1.EnablePageMethods = true;

            // Each argument is a semicolon-separated list of CSS folders registered as a group.
            EvbeDex.Web.HttpHandlers.CommonCssHandler.RegisterCommonCssFile(this, "Common/;FontAwesome/;HyperControls/;Stats/");
            EvbeDex.Web.HttpHandlers.CommonCssHandler.RegisterCommonCssFile(this, "Root/;Popup/");
            HyperController.RegisterCSSFile(Page, "HyperTreeView");
            // The panels' grid and tree scripts load with the shell: a panel that a partial update
            // brings then finds them in place.
            foreach (var script in new[] { "HyperGrid.js", "SuperHyperGrid.js", "HyperTreeView.js" })
                ClientScriptProxy.Current.RegisterClientScriptResource(this, typeof(HyperGrid), "EvbeDex.HyperControls." + script);
            EvbeDex.Web.HttpHandlers.JavascriptHandler.RegisterCommonJSFile(this, "Notify/");
            
            // Resources are registered before the base call raises this master's Load event.
            base.OnLoad(e);

            // The toggle cookie is read into the session before the client-side ClearTreeToggle
            // startup script runs in the browser.
            CookieParser.ParseTreeToggle(Request, Session);
            ScriptManager.RegisterStartupScript(Page, GetType(), "ClearTreeToggle", @"ClearTreeToggle(); showTintedLoaderOnAjax = false;
", true);

            // A missing session value counts as a first load, so the block below runs once per
            // session.
            var firstLoadFlag = true;
            if (Session["RootFirstLoad"] != null)
                firstLoadFlag = (bool)Session["RootFirstLoad"];
            if (firstLoadFlag)
            {
                // Only a system administrator who is not inside a site (SiteID 0), with the
                // getting-started popup enabled in config, gets the videos window.
                if (Authentication.SystemAdminLoggedIn && Authentication.ActiveAccount.SiteID == 0 && AppConfigFile.Settings.DoAdminGettingStartedPopup)
                {
                    // The doubled braces survive formatting as single ones, giving
                    // setTimeout(function () {
                    // SpawnHyperWindow('<app>/Common/Modals/frmConfigurationVideos.aspx', 500,
                    // 205, null); }, 500); which opens a 500 by 205 window after 500 ms.
                    var r = string.Format("setTimeout(function () {{ SpawnHyperWindow('{0}', {1}, {2}, null); }}, 500);", WebPath.VirtualAppPath + "Common/Modals/frmConfigurationVideos.aspx", 500, 205);
                    Page.ClientScript.RegisterClientScriptBlock(GetType(), "DoPopupStatus", r, true);
                }

                // The flag is cleared whether or not the popup was registered.
                Session["RootFirstLoad"] = false;
            }

            // SetupSection must run before CreateSidebar, which reads the section it stores;
            // SetupActions fills HA.AlertsCount before PopupReminders reads it.
            SetupSection();
            CreateSidebar();
            SetupActions();
            CreateRadWindowFuncs();
            ScriptManager.RegisterStartupScript(Page, GetType(), "ClearTreeToggle", @"ClearTreeToggle();
", true);
            // Mobile links, reminders and the global menu are set up only on the first GET, not on
            // postbacks.
            if (!IsPostBack)
            {
                if (BrowserHelper.IsMobileBrowser())
                {
                    AddiOSLinks();
                    EvbeDex.Web.HttpHandlers.JavascriptHandler.RegisterCommonJSFile(this, "Specific/BookMarkBubble");
                }

                PopupReminders();

                // True when a system administrator is impersonating a site (SiteID above 0 and an
                // Impersonating query value).
                var hideUserListing = Authentication.SystemAdminLoggedIn && Authentication.ActiveAccount.SiteID > 0 && !string.IsNullOrEmpty(Request.QueryString["Impersonating"]);
                BuildGlobalNewButton(Authentication.SystemAdminLoggedIn && !hideUserListing);
                
                
            }
            
        }

        /// <summary>
        /// Adds the iOS device links.
        /// </summary>
        private void AddiOSLinks()
        {
            var skinPath = WebPath.VirtualSkinPath + "Default/Images/iOS/stats";
            // The format-detection meta stops iPhone from turning @ text or numbers into links.
            const string option = "telephone=no"; //iPhone (disables detection of @ symbols as email text fields or phone numbers)

            // Mobile browsers get a fixed 1024-pixel layout width.
            Page.Header.Controls.Add(new LiteralControl
                ("<meta name='viewport' content='width=1024' />\r\n"));
            
            Page.Header.Controls.Add(new LiteralControl
                ("<meta name='format-detection' content='" + option + "' />\r\n"));

            //iPad Portrait + Landscape
            Page.Header.Controls.Add(new LiteralControl
                (string.Format("<link rel='apple-touch-startup-image' href='{0}/startup-ipad-pt.png' ", skinPath) +
                "media='screen and (min-device-width: 481px) and (max-device-width: 1024px) and (orientation:portrait)' />\r\n"));
            Page.Header.Controls.Add(new LiteralControl
                (string.Format("<link rel='apple-touch-startup-image' href='{0}/startup-ipad-ls.png' ", skinPath) +
                "media='screen and (min-device-width: 481px) and (max-device-width: 1024px) and (orientation:landscape)' />\r\n"));

            //iPhone
            Page.Header.Controls.Add(new LiteralControl
                (string.Format("<link rel='apple-touch-startup-image' href='{0}/startup.png' />\r\n", skinPath)));

            Page.Header.Controls.Add(new LiteralControl
                (string.Format("<link rel='apple-touch-icon-precomposed' href='{0}/apple-touch-icon.png' />\r\n", skinPath)));
            Page.Header.Controls.Add(new LiteralControl
                (string.Format("<link rel='apple-touch-icon-precomposed' sizes='72x72' href='{0}/apple-touch-ipad.png' />\r\n", skinPath)));
            Page.Header.Controls.Add(new LiteralControl
                (string.Format("<link rel='apple-touch-icon-precomposed' sizes='114x114' href='{0}/apple-touch-iphone4.png' />\r\n", skinPath)));
        }

        /// <summary>
        /// Handles printing to <paramref name="args"/>' HelpMenuHtml
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        private void HA_RenderHelpMenu(object sender, EvbeDex.Web.Controls.HeaderActions.GenerateHelpMenuEventArgs args)
        {
            // Builds one help list item with a nested list and hands the markup to the header
            // through args.
            var html = new StringBuilder();
            var aboutHyperLink = string.Format("'{0}Common/Modals/frmAbout.aspx', 450, 200", WebPath.VirtualAppPath);
            var configSettings = AppConfigFile.Settings;
            
            html.AppendFormat("<li id=\"help_resources\"><a>{0}</a>", ResourceManager.GetGlobalResourceString("@Help"));
            html.Append("<ul>");
            {
                // A custom help entry is added only when both its text and its URL are configured.
                if (!configSettings.CustomHelpText.IsNullOrEmpty() && !configSettings.CustomHelpUrl.IsNullOrEmpty())
                {
                    var help_url = configSettings.CustomHelpUrl;
                    if(!help_url.StartsWith("http"))
                        help_url = "http://" + help_url;
                    html.AppendFormat("<li><a href=\"{0}\" target=\"_blank\">{1}</a></li>", help_url, configSettings.CustomHelpText);
                }
                html.AppendFormat("<li><a href=\"javascript:ShowHelpForThisPage()\">{0}</a></li>", GlobalStrings.HelpForPage);
                // The search entry appends &page=search to the URL returned by GetHelpUrl.
                html.AppendFormat("<li><a href=\"{1}\" target=\"_blank\">{0}</a>", Strings.MENU.HelpSearch, UtilityFunctions.GetHelpUrl() + "&page=search");
                // aboutHyperLink supplies the URL, width 450 and height 200 to SpawnHyperWindow,
                // and the click returns that call's result.
                html.AppendFormat("<li class=\"separator\"><a href=\"\" onClick=\"return SpawnHyperWindow({0});\">{1}</a></li>", aboutHyperLink, GlobalStrings.AboutThisProduct);
            }
            html.Append("</ul></li>");

            args.HelpMenuHtml = html.ToString();
        }

        /// <summary>
        /// Setup <see cref="SetupSection"/> here, since we need that to happen as early as possible
        /// </summary>
        protected void SetupSection()
        {
            // Section name from the query string, or null when none is given.
            var newSec = Request.QueryString["section"];
            // On a first request without rtnClientID, the query section or a site-based default is
            // used; on postbacks or with rtnClientID, the TopBarSection cookie decides.
            if (!IsPostBack && Request.QueryString["rtnClientID"] == null)
            {
                if (newSec != null)
                    NavigationSection.SetCurrentSection(Session, newSec, "NavigationSessionCurrent");
                else if (NavigationSection.GetUserType.Invoke().ToLowerInvariant() == "user")
                {
                    // Precedence for users: null settings or log files go to SiteActivity, then
                    // SEO goes to UserSeo, then enabled tuning goes to UserSiteTuning, else
                    // SiteActivity. For example, log files off, SEO off and tuning enabled gives
                    // UserSiteTuning.
                    var webSettings = ConfigSite.GetOne(Authentication.ActiveAccount.SiteID).GetSiteSettings();
                    if (webSettings == null) newSec = "SiteActivity";
                    else if (webSettings.LogFileEnabled) newSec = "SiteActivity";
                    else if (webSettings.SeoEnabled) newSec = "UserSeo";
                    else if (webSettings.siteTuning != null && webSettings.siteTuning.enabled.HasValue && webSettings.siteTuning.enabled.Value) newSec = "UserSiteTuning";
                    else newSec = "SiteActivity";
                    // Non-user types with no section query leave the session section unchanged.
                    NavigationSection.SetCurrentSection(Session, newSec, "NavigationSessionCurrent");
                }
            }
            else
            {
                //Load existing sections
                newSec = CookieParser.GetCookieHashValue(Request, "TopBarSection");
                NavigationSection cookieSection;
                // The cookie value is accepted only if its lowercase form is a Navigation key and
                // that section's type matches the current user type; otherwise the session keeps
                // its section.
                if (!string.IsNullOrEmpty(newSec) && NavigationSection.Navigation.TryGetValue(newSec.ToLowerInvariant(), out cookieSection) && cookieSection.Type.EqualsInvariant(NavigationSection.GetUserType.Invoke()))
                    NavigationSection.SetCurrentSection(Session, newSec, "NavigationSessionCurrent");
            }
            
        }

        /// <summary>
        /// Popup any reminders as necessary
        /// </summary>
        private void PopupReminders()
        {
            // Any exception while checking alerts is swallowed, so reminders cannot stop the page
            // from loading.
            try
            {
                if (HA.AlertsCount.HasValue()) ShowAlertsPopup();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Shows the alerts popup.
        /// </summary>
        private void ShowAlertsPopup()
        {
            // The script only defines a flag and a function that opens the auto alerts popup;
            // calling it is left to client code.
            var Script = string.Format(@"var AlertsPopupOnLoad = true; 
function DoAlertsPopup() {{ GenericPopup('{0}', 'AlertsPopup', 'width=600,height=500,resizable=no,scrollbars=no,status=no,toolbar=no'); }}
", WebPath.VirtualAppPath + "Alerts/frmAlertPopup.aspx?auto=true");
            ScriptManager.RegisterStartupScript(Page, GetType(), "popupAlerts", Script, true);
        }
        
        /// <summary>
        /// Creates the RadWindow functions. Much of this was needed for RadWindow, but maintained
        /// for consistency (ie: print report behavior).
        /// </summary>
        protected void CreateRadWindowFuncs()
        {
            // The help URL fills {1}, the app path fills {0}, and the help window is 330 by 230.
            var helpURL = UtilityFunctions.GetHelpUrl();

            // ShowHelpForThisPage prefers the client variable ExtraHelpID, falls back to HelpID,
            // and opens the bare help URL when both are empty.
            Page.ClientScript.RegisterClientScriptBlock(GetType(), "helpwindowcode", string.Format(@"function ShowHelpRadWindow(){{ SpawnHyperWindow('{0}{1}', {2}, {3}, null); }}  
                function ShowLogoutRadWindow()
			    {{
                        location.href = '{0}Logout.aspx';
			    }}
                function ShowHelpForThisPage()
                {{
                    var pageid = ExtraHelpID;
                    if (pageid == null || pageid.length == 0)
                        pageid = HelpID;
                    if (pageid.length > 0)
                        window.open('{1}&page='+escape(pageid), '_blank');
                    else
                        window.open('{1}', '_blank');
                }}
", WebPath.VirtualAppPath, helpURL, 330, 230), true);
        }

        /// <summary>
        /// Adds the sidebar and panel bar controls to the outer page,
        /// to allow the actions that the server controls initiate (the
        /// ajax-based htmt interactions) to occur without invoking the
        /// trigger API.
        /// </summary>
        public void CreateSidebar()
        {
            var hideUserListing = Authentication.SystemAdminLoggedIn && Authentication.ActiveAccount.SiteID > 0 && !string.IsNullOrEmpty(Request.QueryString["Impersonating"]);
            NavigationSection section;
            // On postbacks, a missing section or one of another user type falls back to the
            // default section.
            if(IsPostBack)
            {
                section = NavigationSection.GetCurrentSection(Request);
                if (section == null || section.Type != NavigationSection.GetUserType.Invoke())
                    section = NavigationSection.GetDefaultSection();
            }
            else
            {
                // A pending license redirect forces AdminSettings: the TopBarSection entry of
                // STHashCookie is rewritten on the response, and client script shows that section
                // after 250 ms.
                var doLicenseRedirect = CookieParser.GetCookieHashValue(Request, "doLicenseRedirect");
                if(!string.IsNullOrEmpty(doLicenseRedirect) && doLicenseRedirect.EqualsInvariant("true"))
                {
                    //Force license page redirect
                    try
                    {
                        var topCookie = CookieParser.ModifyValueInCookie(Request, "STHashCookie", "TopBarSection", "AdminSettings");
                        if (topCookie != null && topCookie.Value != null)
                            Response.Cookies.Set(topCookie);
                    }
                    catch { }
                    section = NavigationSection.GetCurrentSection(Request);
                    var script = @"$(function(){ setTimeout(function(){ currentSection = 'AdminSettings'; ShowSection('AdminSettings'); }, 250); });";
                    ScriptManager.RegisterStartupScript(this, GetType(), "HighlightSection", script, true);
                }
                else
                    section = NavigationSection.GetDefaultSection(hideUserListing);
            }

            // A section with no templates still gets SectionNavigator.ascx as its panel.
            if(section.PanelBarTemplates.Count == 0)
                section.PanelBarTemplates.Add("SectionNavigator.ascx");

            var siteSettings = ConfigSiteSettings.GetOne(Authentication.CurrentUser.SiteID);
            // With SEO off, the SEO link is hidden, and a userseo section is swapped for the
            // default one.
            if (siteSettings != null && !siteSettings.SeoEnabled)
            {
                HeaderNav.ShowSeo = false;
                if (section.SectionName.ToLowerInvariant() == "userseo")
                    section = NavigationSection.GetDefaultSection();
            }

            // Each template loads from ~/Common/Controls/<name>; only SmarterPanelItem controls
            // get the page URL, text, loaded-state JSON and session key, and others are added
            // unchanged.
            foreach (var control in section.PanelBarTemplates.Select(panelBar => LoadControl("~/Common/Controls/" + panelBar)))
            {
                var spi = control as SmarterPanelItem;
                if (spi != null)
                {
                    spi.SetPageURL(currentPage);
                    spi.IsInitialLoad = sectionChanged;
                    spi.PanelText = ResourceManager.GetGlobalResourceString(section.LanguageEntry);
                    spi.PanelLoadedJson = PanelLoadedState.Value;
                    spi.SessionKey = sessionKey;
                }

                // Panels sit inside the styled update panel so that partial postbacks refresh
                // them.
                StyledUpdatePanel1.ContentTemplateContainer.Controls.Add(control);
            }

            var userType = NavigationSection.GetUserType.Invoke();
            // Each entry of the navigator opens its section (the section's page in the frame, its panel here).
            foreach (var entry in HeaderNav.Controls.OfType<System.Web.UI.HtmlControls.HtmlAnchor>())
            {
                // The navigator is indexed directly, so every anchor must carry a section
                // attribute whose lowercase value is a Navigation key.
                var navSection = NavigationSection.Navigation[entry.Attributes["section"].ToLowerInvariant()];
                entry.Visible = navSection.Type.EqualsInvariant(userType) && navSection.FireCheckRequirements();
                // For example, section SiteActivity with default page Client/x.aspx gives
                // javascript:ShowSection('SiteActivity', '<app>/Client/x.aspx');
                entry.HRef = string.Format("javascript:ShowSection('{0}', '{1}');", navSection.SectionName, WebPath.VirtualAppPath + navSection.DefaultPage);
                entry.InnerHtml = ResourceManager.GetGlobalResourceString(navSection.LanguageEntry);
            }
            // Builds one ready handler that clears the t_<name> cookie of every visible section of
            // this user type except the current one. For example, with A current and B and C
            // visible, it gives SetCookieValue('t_B', '');SetCookieValue('t_C', '');
            var sb = new StringBuilder();
            sb.Append("$(function() { ");
            foreach (NavigationSection setSection in NavigationSection.Navigation.Values)
            {
                if (setSection.FireCheckRequirements() && setSection.Type.EqualsInvariant(userType))
                {
                    if(section.SectionName != setSection.SectionName)
                        sb.Append("SetCookieValue('t_" + setSection.SectionName + "', '');");
                }
            }
            sb.Append("});");
            if(!IsPostBack)
                ScriptManager.RegisterStartupScript(Page, GetType(), "ClearTree", sb.ToString(), true);

            // Registered outside the IsPostBack check, so these notifications run on postbacks
            // too; LeftBarReady is called only when the frame defines it.
            ScriptManager.RegisterStartupScript(Page, GetType(), "SBR", "SidebarAjaxLoaded();", true);
            ScriptManager.RegisterStartupScript(Page, GetType(), "LBR", "if (self.LeftBarReady) self.LeftBarReady();", true);
        }
        #region Events
        /// <summary>
        /// Updates the navigation (used for tree-node updates)
        /// </summary>
        private void lnkUpdate_Click(object sender, EventArgs e)
        {
            // The title comes from the posted ctl00$PageTitle field: as-is on async postbacks, and
            // sanitized with a null mapped to an empty string on full postbacks.
            Page.Title = ScriptManager1.IsInAsyncPostBack ? Request.Form["ctl00$PageTitle"] : Common.Utilities.XSSHelper.SanitizeForHtml(Request.Form["ctl00$PageTitle"] ?? "");
        }
        #endregion
        /// <summary>
        /// Injects the Global "New" Menu
        /// </summary>
        public void BuildGlobalNewButton(bool isAdmin)
        {
            // Both the header item and the menu are hidden whatever isAdmin is.
            HeaderNav.ShowGlobalMenuItem = false;
            menuGlobal.Visible = false;
        }

        /// <summary>
        /// Gets the popup count.
        /// </summary>
        /// <param name="alerts">The alerts.</param>
        /// <returns></returns>
        public int GetPopupCount(List<EvbeDex.Common.Events.PopupAlertItem> alerts)
        {
            // Counts alerts whose snooze time has passed; with snooze times five minutes ago and
            // five minutes ahead, the result is 1.
            return alerts.Count(pai => pai.SnoozeTimeUTC < DateTime.UtcNow);
        }

        #region Redirection Handling
        /// <summary>
        /// Setup redirection if necessary
        /// </summary>
        protected void SetupRedirection()
        {
            // The stored URL is read and cleared together, so each stored redirect is used once.
            var redirect = (string)Session["RedirectURL"];
            Session["RedirectURL"] = null;
            // Popup URLs, matched case-insensitively, replace the whole response instead of
            // loading in the frame.
            if (redirect != null && redirect.ToLowerInvariant().Contains("&ispopup=true"))
            {
                Response.Redirect(redirect);
                return;
            }

            if (!string.IsNullOrEmpty(Request.QueryString["Impersonating"]) && Authentication.CurrentUser != null)
            {
                // Under impersonation, a stored relative path gets the app path in front, for
                // example Client/frmX.aspx becomes <app>/Client/frmX.aspx; with none stored,
                // default.aspx is used and replaced below.
                redirect = redirect == null ? WebPath.VirtualAppPath + "default.aspx" : WebPath.VirtualAppPath + redirect;
                HeaderNav.Type = "User";
            }
            // A missing target or one ending in default.aspx, matched case-insensitively, is
            // replaced by a start page chosen from the user type.
            if(redirect == null || redirect.EndsWith("default.aspx", true, CultureInfo.InvariantCulture))
            {
                var type = NavigationSection.GetUserType.Invoke().ToLowerInvariant();
                // Reading DefaultAdminPage may also move the session section.
                if (type == "admin")
                    redirect = WebPath.VirtualAppPath + DefaultAdminPage;
                else
                {
                    var cSet = ConfigSite.GetOne(Authentication.ActiveAccount.SiteID).GetSiteSettings();
                    // Same precedence as SetupSection: null settings or log files lead to the
                    // trend report, then SEO, then enabled tuning, else the trend report.
                    if(cSet == null || cSet.LogFileEnabled)
                        redirect = WebPath.VirtualAppPath + DefaultEntryPage;
                    else if(cSet.SeoEnabled)
                        redirect = WebPath.VirtualAppPath + "Client/frmSeoCampaignsOverview.aspx";
                    else if(cSet.siteTuning != null && cSet.siteTuning.enabled != null && cSet.siteTuning.enabled.Value)
                        redirect = WebPath.VirtualAppPath + "Client/frmSiteTuning.aspx";
                    else
                        redirect = WebPath.VirtualAppPath + DefaultEntryPage;
                }
            }
            // The frame src and currentPage receive the same URL.
            ContentFrame.Attributes["src"] = currentPage = redirect;
        }
        #endregion
        #region Actions
        /// <summary>
        /// Sets up actions
        /// </summary>
        protected void SetupActions()
        {
            if (Authentication.SystemAdminLoggedIn)
            {
                var impersonatingUserContext = Authentication.ActiveAccount.SiteID > 0 && !string.IsNullOrEmpty(Request.QueryString["Impersonating"]);
                // An impersonating administrator is shown as the account name with its site in
                // parentheses; otherwise the system administrator label is shown.
                HA.UserName = impersonatingUserContext ? string.Format("{0} ({1})", Authentication.ActiveAccount.Username, Authentication.ActiveAccount.SiteName) : GlobalStrings.SystemAdministrator;

                // Alerts are turned off while an administrator is impersonating a site.
                HA.ShowAlerts = !impersonatingUserContext;
            }
            else if (Authentication.AuthenticatedUser.Authenticated)
                HA.UserName = string.Format("{0} ({1})", Authentication.AuthenticatedUser.Username, Authentication.AuthenticatedUser.SiteName);

            // Query-string keys match case-insensitively, so this sees the same Impersonating
            // value as the checks above.
            if(!string.IsNullOrEmpty(Request.QueryString["impersonating"]))
                HA.LogoutURL = LogoutAspx + "?logoutimpersonation=true";
            else
                HA.LogoutURL = LogoutAspx;

            if (HA.ShowAlerts)
            {
                var Script = string.Format("GenericPopup('{0}', 'AlertsPopup', 'width=600,height=400,resizable=no,scrollbars=no,status=no,toolbar=no');", WebPath.VirtualAppPath + "Alerts/frmAlertPopup.aspx");
                // Sums admin-level or user-level reminders, plus site-level ones when the site is
                // accessible; for example, 2 plus 3 gives "5", and a total of zero gives an empty
                // string.
                var numAlerts = 0;
                if (Authentication.SystemAdminLoggedIn)
                    numAlerts += RalveLia.Config.Events.EventReminderHandler.GetCount(Authentication.CurrentUser, RalveLia.Config.Events.EventEntityBase.AccessLevelType.Admin);
                else
                    numAlerts += RalveLia.Config.Events.EventReminderHandler.GetCount(Authentication.CurrentUser, RalveLia.Config.Events.EventEntityBase.AccessLevelType.User);
                if (EventAccessHelper.IsSiteAccessible)
                    numAlerts += RalveLia.Config.Events.EventReminderHandler.GetCount(Authentication.CurrentUser, RalveLia.Config.Events.EventEntityBase.AccessLevelType.Site);
                HA.AlertsCount = numAlerts > 0 ? numAlerts.ToString() : "";
                HA.AlertsURL = "javascript:" + Script;
            }
        }
        #endregion
    }
}
