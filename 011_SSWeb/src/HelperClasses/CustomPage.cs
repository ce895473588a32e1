/*
 * Base page that picks the theme and master page, blocks requests by URL and by page role, and
 * loads the current user's site, settings and SEO data once per page instance into cached fields.
 * The page events depend on one another in order: OnPreInit sets Theme and MasterPageFile, OnInit
 * sends unauthenticated Client requests and non-admin Admin requests to Login.aspx, and OnLoad
 * runs HasPermissions before the base load and before it sets the title. A static field holds the
 * product friendly-name resource key, which every request shares. SetLanguage sets the thread
 * cultures from the browser, from a cookie or from a value passed in.
 */
using System;
using System.Drawing.Imaging;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.SEO;
using RalveLia.Config.SiteTuning;
using EvbeDex.Common;
using EvbeDex.Common.Licensing.Models;
using EvbeDex.Common.Utilities.TimeZone;
using EvbeDex.Web;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses.Licensing;
using SSWeb.HelperClasses.Security;
using SSWeb.HelperClasses.Skinning;

namespace SSWeb.HelperClasses
{
    public class CustomPage : CustomPageBase
    {
        #region Constructors/Destructors

        public CustomPage()
        {
            // Turned off for every derived page, so ASP.NET does not check postback arguments
            // against the values registered during rendering.
            EnableEventValidation = false;
        }

        #endregion Constructors/Destructors

        #region Fields

        /// <summary>
        /// Static, so every request shares it. An empty value means the key has not been worked out
        /// yet, and the next read of a name property calls RefreshApplicationFriendlyName.
        /// </summary>
        private static string _applicationFriendlyName = string.Empty;
        /// <summary>
        /// Per-page caches. The lazy properties below fill each one on its first read, and it keeps
        /// that value for the life of the page instance.
        /// </summary>
        private ConfigSite _currentSite;
        private ConfigUser _currentUser;
        private SeoSearchEngine[] _siteSeoSearchEngines;
        private ConfigSeoSettings _siteSeoSettings;
        private ConfigSiteSettings _siteSettings;
        private SiteTuningErrors _siteSiteTuningErrors;
        private ConfigSiteTuning _siteTuningSettings;
        public bool ShowSearchRow = false;
        public bool ShowShareInfo = false;
        /// <summary>
        /// CustomMasterPage.ExtraHelpID reads this value and sanitizes it for script before it is
        /// output.
        /// </summary>
        public string ExtraHelpId = "";

        #endregion Fields

        #region Properties

        /// <summary>
        /// This is also true under a free licence, unlike IsEnterpriseButNotFree, which checks the
        /// edition alone.
        /// </summary>
        protected bool IsEnterprise =>
            LicensingHelper.Edition == EditionType.Enterprise || LicensingHelper.IsFree;

        public static bool IsEnterpriseButNotFree => LicensingHelper.Edition == EditionType.Enterprise;

        public string VPath => WebPath.VirtualAppPath;

        /// <summary>
        /// For the theme Default this gives VirtualSkinPath + "Default/Images/".
        /// </summary>
        public string SkinImages => WebPath.VirtualSkinPath + Page.Theme + "/Images/";

        /// <summary>
        /// Reading this also loads CurrentUser, because the site is looked up by the user's SiteID.
        /// </summary>
        protected ConfigSite CurrentSite => _currentSite ?? (_currentSite = ConfigSite.GetOne(CurrentUser.SiteID));

        protected ConfigUser CurrentUser
        {
            get
            {
                if (_currentUser != null) return _currentUser;
                // The user is loaded from the active account's site and username, and the
                // impersonation flag is passed along. The result is cached, so later reads on this
                // page reuse it.
                Authentication auth = Authentication.ActiveAccount;
                _currentUser = ConfigUser.GetOne(auth.SiteID, auth.Username, Authentication.IsImpersonating);
                return _currentUser;
            }
        }

        public static string ApplicationFriendlyName
        {
            get
            {
                if (string.IsNullOrEmpty(_applicationFriendlyName))
                {
                    RefreshApplicationFriendlyName();
                }

                // The stored value is a resource key, not display text, so it is resolved on every
                // read.
                return ResourceManager.GetGlobalResourceString(_applicationFriendlyName);
            }
        }

        public static string ShortApplicationFriendlyName
        {
            get
            {
                if (string.IsNullOrEmpty(_applicationFriendlyName))
                {
                    RefreshApplicationFriendlyName();
                }

                // The key is changed before the lookup. For example, "@ProductName_Enterprise"
                // becomes "@ShortProductName_Enterprise".
                return ResourceManager.GetGlobalResourceString(_applicationFriendlyName.Replace("@ProductName", "@ShortProductName"));
            }
        }

        private static string ShortApplicationFriendlyNameResourceId
        {
            get
            {
                if (string.IsNullOrEmpty(_applicationFriendlyName))
                {
                    RefreshApplicationFriendlyName();
                }

                // This returns the unresolved key, which SetApplicationNameAndVersion publishes.
                return _applicationFriendlyName.Replace("@ProductName", "@ShortProductName");
            }
        }

        protected ConfigSiteSettings SiteSettings =>
            _siteSettings ?? (_siteSettings = ConfigSiteSettings.GetOne(CurrentUser.SiteID));

        protected ConfigSeoSettings SiteSeoSettings =>
            _siteSeoSettings ?? (_siteSeoSettings = ServiceCommunication.GetSeoSettings(CurrentUser.SiteID));

        protected ConfigSiteTuning SiteTuningSettings =>
            _siteTuningSettings ?? (_siteTuningSettings = ServiceCommunication.GetSiteTuningSetting());

        /// <summary>
        /// Only the engines of the site's server whose id is in the site's EnabledSearchEngineIds
        /// are kept. Building the list loads CurrentSite and SiteSeoSettings if they are not loaded
        /// yet.
        /// </summary>
        protected SeoSearchEngine[] SiteSeoSearchEngines =>
            _siteSeoSearchEngines ?? (_siteSeoSearchEngines =
                ServiceCommunication.GetSeoSearchEngines(CurrentSite.ServerID).Where(s => SiteSeoSettings.EnabledSearchEngineIds.Contains(s.id)).ToArray());

        public Control AutoFocusControl { get; set; }

        /// <summary>
        /// The script assigns window.onload, so it takes the place of any handler set the same way
        /// earlier. It is empty when no focus control is set.
        /// </summary>
        public string AutoFocusScript => AutoFocusControl != null
            ? $"<script language=\"javascript\">window.onload = function() {{ if (document.getElementById('{AutoFocusControl.UniqueID}') != null) document.getElementById('{AutoFocusControl.UniqueID}').focus(); }} </script>"
            : string.Empty;

        #endregion Properties

        #region Methods

        #region Init methods

        /// <summary>
        /// Determines whether the access to web applicaiton is allowed
        /// </summary>
        private bool HasPermissions()
        {
            // Access starts as allowed, and any role mapped to the page can take it away. A null
            // role list counts as empty, so such a page is allowed.
            bool isUserTypeAllowed = true;
            foreach (string role in PagePermissions.GetRolesForPage(HttpContext.Current) ?? new string[0])
            {
                switch (role.ToLowerInvariant())
                {
                    case "user":
                        // For the "user" role, an account at User level that is not impersonating
                        // is refused.
                        if (Authentication.ActiveAccount.SecurityLevel == AuthenticationSecurityLevel.User &&
                            !Authentication.IsImpersonating)
                        {
                            isUserTypeAllowed = false;
                        }
                        break;
                    case "domainadmin":
                        if (Authentication.ActiveAccount.SecurityLevel == AuthenticationSecurityLevel.User &&
                            !Authentication.IsImpersonating)
                        {
                            isUserTypeAllowed = false;
                        }
                        // Taken together with the check above, only an account at DomainAdmin
                        // level passes the "domainadmin" role, whether it is impersonating or not.
                        if (Authentication.ActiveAccount.SecurityLevel != AuthenticationSecurityLevel.DomainAdmin)
                        {
                            isUserTypeAllowed = false;
                        }
                        break;
                    case "systemadmin":
                        if (!Authentication.SystemAdminLoggedIn)
                        {
                            isUserTypeAllowed = false;
                        }
                        break;
                    // "*" and unknown role names leave the result unchanged.
                    case "*":
                        break;
                    default:
                        break;
                }
                if (!isUserTypeAllowed)
                {
                    // The first failing role sends the request to the login page, and the
                    // remaining roles are not checked.
                    Response.Redirect($"{WebPath.VirtualAppPath}Login.aspx");
                    return false;
                }
            }

            return true;
        }

        #endregion

        #region General Utilities

        /// <summary>
        /// Gets a custom report by guid
        /// </summary>
        /// <returns>CustomReport, or null if not found</returns>
        protected CustomReport GetCustomReport(string guid) =>
            CurrentUser.CustomReports.FirstOrDefault(reportItem => reportItem.guid.EqualsInvariant(guid));

        /// <summary>
        /// Gets a filterset by guid
        /// </summary>
        /// <returns>FilterSet, or null if not found</returns>
        protected FilterSet GetFilterSet(string guid) => CurrentUser.filterSets.FirstOrDefault(f => f.guid.EqualsInvariant(guid));

        /// <returns>The user's favorite report with the guid, or null</returns>
        protected FavoriteReportRequest GetFavoriteReport(string guid) => CurrentUser.FavoriteReports.FirstOrDefault(f => f.guid == guid);

        /// <summary>
        /// Determines if we should offer spider filtering with certain reports
        /// </summary>
        /// <param name="reportId">Id of report to check</param>
        /// <returns>True if the spider filter should be shown</returns>
        protected bool ShowSpiderFilter(string reportId)
        {
            // These need to manually be added since they are generated dynamically
            if (reportId.EqualsInvariant("pages_notindexed") || reportId.EqualsInvariant("pages_indexed_nothitbypeople"))
            {
                return true;
            }

            // If it doesn't have _spider as part of the ID, then it doesn't have spiders
            if (!reportId.ContainsInvariant("_spider"))
            {
                return false;
            }

            // If it starts with act_ or has _trend then it is a activity report, so it doesn't show spider filtering
            if (reportId.StartsWithInvariant("act_") || reportId.ContainsInvariant("_trend"))
            {
                // For example, act_visits_spider and pages_spider_trend return false here, while
                // pages_spider reaches the final true.
                return false;
            }

            // Otherwise it has _spider in the name, so show the filter
            return true;
        }

        /// <summary>
        /// Returns the SiteTuningErrors object for the given site
        /// </summary>
        protected SiteTuningErrors SiteTuningErrors(int siteId)
        {
            // The first result fetched is cached whatever siteId it was fetched for, and later
            // calls return it even when they pass a different id. A siteId of zero or less fetches
            // nothing and returns the cached value, which is null if nothing has been cached.
            if (siteId > 0 && _siteSiteTuningErrors == null)
            {
                _siteSiteTuningErrors = ServiceCommunication.GetSiteTuningErrors(siteId);
            }
            return _siteSiteTuningErrors;
        }

        #endregion General Utilities

        #region Page Event Overrides

        /// <summary>
        /// Page PreInit event
        /// </summary>
        protected override void OnPreInit(EventArgs e)
        {
            // The changeskin query value is stored in the session, so the theme carries over to
            // later requests. The order of choice is the query value, then the session value, then
            // SkinHelper's default, then "Default" if SkinHelper throws.
            if (Request.QueryString["changeskin"] != null)
            {
                Session["Theme"] = Request.QueryString["changeskin"];
            }
            if (Session["Theme"] != null)
            {
                Theme = (string)Session["Theme"];
            }
            else
            {
                try
                {
                    // Default Skin
                    Theme = SkinHelper.GetTheme();
                }
                catch (Exception)
                {
                    Theme = "Default";
                }
            }

            // This catches names from the query string or session that no longer match a theme.
            if (!SkinHelper.ThemeExists(Theme))
            {
                Theme = "Default";
            }

            string masterPage = MasterPageMappings.GetMasterPage(HttpContext.Current);
            // The master page is replaced only when the page declares one. With theme Blue and
            // mapping X.master, the path becomes VirtualAppPath + "MasterPages/Blue/X.master".
            // ASP.NET accepts Theme and MasterPageFile only in PreInit.
            if (!string.IsNullOrEmpty(MasterPageFile))
            {
                MasterPageFile = WebPath.VirtualAppPath + "MasterPages/" + Theme + "/" + masterPage;
            }

            base.OnPreInit(e);
        }

        /// <summary>
        /// Page load event, intercepted to determine if access to the requested page is allowed
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            // Both results are cleared on each load, so TipText shows only messages set during
            // this request.
            ResultFailure = string.Empty;
            ResultSuccess = string.Empty;
            // On a failed check, base.OnLoad is skipped, so the Load handlers of derived pages do
            // not run.
            if (!HasPermissions()) return;
            base.OnLoad(e);

            // The title is extended after the base load, so a title that a derived page sets
            // during load is included. For example, "Reports" becomes "Reports - " followed by the
            // short product name.
            Page.Title = $"{Title} - {GlobalStrings.ProductName_Short}";
        }

        protected override void OnPreRender(EventArgs e)
        {
            if (AutoFocusScript.Length > 0)
            {
                // The key "AutoFocus" is registered per page type, so the block is added once per
                // page.
                ClientScript.RegisterClientScriptBlock(GetType(), "AutoFocus", AutoFocusScript);
            }
            base.OnPreRender(e);
        }

        protected override void OnInit(EventArgs e)
        {
            // A Client path needs an authenticated user with a non-zero SiteID.
            if (Request.Url.AbsolutePath.StartsWithInvariant(WebPath.VirtualAppPath + "Client"))
            {
                if (!Authentication.AuthenticatedUser.Authenticated || Authentication.ActiveAccount.SiteID == 0)
                {
                    Response.Redirect($"{WebPath.VirtualAppPath}Login.aspx");
                }
            }
            else if (Request.Url.AbsolutePath.StartsWithInvariant(WebPath.VirtualAppPath + "Admin/frmWelcome.aspx"))
            {
                if (AppConfigFile.Settings.WelcomeWizardProgress >= 3)
                {
                    Response.Redirect($"{WebPath.VirtualAppPath}Login.aspx");
                }
            }
            else if (Request.Url.AbsolutePath.StartsWithInvariant(WebPath.VirtualAppPath + "Admin") &&
                     !Authentication.SystemAdminLoggedIn)
            {
                Response.Redirect($"{WebPath.VirtualAppPath}Login.aspx");
            }

            base.OnInit(e);
        }

        #endregion Page Event Overrides

        #region Utilities

        protected static string ToBase64String(string text)
        {
            // Encoding.Default is the system code page, so only characters in that code page
            // survive the round trip with FromBase64String.
            return Convert.ToBase64String(Encoding.Default.GetBytes(text));
        }

        protected static string FromBase64String(string text)
        {
            return Encoding.Default.GetString(Convert.FromBase64String(text));
        }

        /// <summary>
        /// Converts UTC time to local time with the site setting of the current user's site.
        /// </summary>
        protected DateTime GetSiteLocalTimeFromUtc(DateTime utcTime)
        {
            try
            {
                // If the site's time zone cannot be resolved or the conversion throws, the UTC
                // time is returned unchanged.
                return TimeZoneImporter.GetValidTimeZone(CurrentSite.GetSiteSettings().TimeZoneIndex, true).ConvertFromUtc(utcTime, true);
            }
            catch
            {
                return utcTime;
            }
        }

        public virtual string GetPageID()
        {
            // The file path is lower-cased, then the application's virtual path prefix and the
            // ".aspx" suffix are stripped. With a VirtualAppPath of "/ss/", the path
            // "/ss/Client/Reports.aspx" gives "client/reports". The length checks leave a path
            // alone when it is exactly the prefix or exactly ".aspx".
            var path = HttpContext.Current.Request.FilePath.ToLower();
            if (path.Length > WebPath.VirtualAppPath.Length && path.StartsWithInvariant(WebPath.VirtualAppPath))
                path = path.Substring(WebPath.VirtualAppPath.Length);
            if (path.Length > 5 && path.EndsWithInvariant(".aspx"))
                path = path.Substring(0, path.Length - 5);
            return path;
        }

        public static void RefreshApplicationFriendlyName()
        {
            try
            {
                // The key defaults to Free, and only an activated, non-free licence changes it to
                // Professional or Enterprise. Other editions and exceptions from the licensing
                // checks leave the key at Free.
                _applicationFriendlyName = "@ProductName_Free";
                if (LicensingHelper.IsLicenseActivated && !LicensingHelper.IsFree)
                {
                    if (LicensingHelper.Edition == EditionType.Professional)
                    {
                        _applicationFriendlyName = "@ProductName_Professional";
                    }
                    else if (LicensingHelper.Edition == EditionType.Enterprise)
                    {
                        _applicationFriendlyName = "@ProductName_Enterprise";
                    }
                }
            }
            catch
            {
            }

            // This runs even when the licence checks throw, so the product name and version are
            // always published.
            SetApplicationNameAndVersion();
        }

        public static void SetApplicationNameAndVersion()
        {
            // If the key is empty here, the property getter calls RefreshApplicationFriendlyName
            // first. That fills the key, so the nested call returns right away.
            ProductNameAndVersion.ProductNameResourceID = ShortApplicationFriendlyNameResourceId;
            ProductNameAndVersion.ProductVersion = Assembly.GetExecutingAssembly().GetName(false).Version;
        }

        public static void SetLanguage(HttpRequest request, String cooklang = null)
        {
            string language = "";
            // The "resourcetest" slot on this thread is reset to "false" on every call. It becomes
            // "test" only for a "-test" language.
            Thread.SetData(Thread.GetNamedDataSlot("resourcetest"), "false");

            //Get selection from user language.
            try
            {
                if (request?.UserLanguages != null)
                    language = request?.UserLanguages[0].Split(';')[0];
                if (language.ToLower().EndsWith("-test"))
                {
                    // For example, "fr-FR-test" becomes "fr-FR", and the test slot is set.
                    language = language.Substring(0, language.Length - 5);
                    Thread.SetData(Thread.GetNamedDataSlot("resourcetest"), "test");
                }

                //override with cookie
                try
                {
                    // With no explicit value, a non-empty SelectedLanguage cookie takes the place
                    // of the browser language. An empty explicit value keeps the browser language.
                    if (cooklang == null)
                    {
                        HttpCookie cookie = request?.Cookies["SelectedLanguage"];
                        if (cookie != null && cookie.Value.Length > 0)
                        {
                            language = cookie.Value;
                        }

                    }
                    else
                    {
                        if (cooklang.Length > 0)
                            language = cooklang;
                    }
                }
                catch
                {
                }

                try
                {
                    // CreateSpecificCulture turns a neutral name into a specific culture, for
                    // example "fr" into "fr-FR". If it rejects the name, the name is tried as
                    // given.
                    Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(language);
                }
                catch (ArgumentException)
                {
                    Thread.CurrentThread.CurrentCulture = new CultureInfo(language);
                }
            }
            catch
            {
            }
            //set UI culture
            try
            {
                // The UI culture is set even if setting the formatting culture failed. It tries
                // the specific culture, then the name as given, then the part before the first
                // '-', for example "xx" from "xx-YY". If all of these fail, the UI culture is left
                // as it was.
                Thread.CurrentThread.CurrentUICulture = CultureInfo.CreateSpecificCulture(language);
            }
            catch (ArgumentException)
            {
                try
                {
                    Thread.CurrentThread.CurrentUICulture = new CultureInfo(language);
                }
                catch
                {
                    try
                    {
                        Thread.CurrentThread.CurrentUICulture = new CultureInfo(language.Split('-')[0]);
                    }
                    catch
                    {
                    }
                }
            }
        }

        public string GlobalString(string id)
        {
            return ResourceManager.GetGlobalResourceString(id);
        }

        /// <summary>
        /// The page's master must be EvbeDex.MasterPages.V5.Inner. With any other master, the cast
        /// yields null and the call throws.
        /// </summary>
        public void SetSecondaryTitle(string text)
        {
            (Page.Master as EvbeDex.MasterPages.V5.Inner).SetSecondaryTitle(text);
        }

        #endregion Utilities

        /// <summary>
		/// Returns text to display in tip box.
		/// </summary>
		public string TipText
        {
            get
            {

                StringBuilder text = new StringBuilder();
                // A success message wins: when both results are set, only the success paragraph is
                // returned. When neither is set, the result is an empty string.
                if (!string.IsNullOrEmpty(ResultSuccess))
                {
                    text.AppendFormat("<p class=\"success\">{0}</p>", ResultSuccess);
                }
                else if (!string.IsNullOrEmpty(ResultFailure))
                {
                    text.AppendFormat("<p class=\"failure\">{0}</p>", ResultFailure);
                }

                return text.ToString();
            }
        }

        #endregion Methods
    }
}
