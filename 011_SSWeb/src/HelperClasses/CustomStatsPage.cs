/*
 * Gives report pages localized strings, lazily loaded context for the signed-in user and site, and
 * product name and version strings. CurrentUser is resolved from the active account on first
 * access. CurrentSite, SiteSettings and SiteSeoSettings are keyed by that user's SiteID, and
 * SiteSeoSearchEngines needs both CurrentSite and SiteSeoSettings, so the user is always loaded
 * first. Each of these instance properties is fetched at most once per page object. The name and
 * version values live in static fields and are shared by every page in the application domain.
 */
using EvbeDex.Common;
using EvbeDex.Web;
using SSWeb.HelperClasses.Licensing;
using SSWeb.HelperClasses.Utility;
using RalveLia.Config;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Reflection;
using System.Web;
using System.Web.UI;
using EvbeDex.Common.Utilities.TimeZone;
namespace SSWeb.HelperClasses
{
	public class CustomStatsPage : CustomPageBase
	{
		// Gets the resource string from the global resources file, given the resource ID.
		public string GlobalString(string ID)
		{
			return ResourceManager.GetGlobalResourceString(ID);
		}

		public string PageString(string ID)
		{
			// Pages use this to read their own keys; the lookup is prefixed by the page's type
			// name.
			return GetPageResourceString(ID);
		}
		
		// Returns the resource string for this page given the ID
		protected string GetPageResourceString(string ID)
		{
			// Only this exact namespace prefix is removed; a type from any other namespace keeps
			// its full name in the key.
			const string wwwRoot = "SSWeb.";
			// Gets the type of this instance, and strips off the namespace in front of it.
			var t = GetType().BaseType.ToString();
			if (t.StartsWith(wwwRoot))
				t = t.Substring(wwwRoot.Length);

			// Gets the resource string from the page resource file, given the resource ID.
			return ResourceManager.GetGlobalResourceString(t + "_" + ID, t + "_");
		}
	
		/// <summary>
		/// Cached for the life of this page instance; null means not yet loaded.
		/// </summary>
		private ConfigUser _currentUser;
		protected ConfigUser CurrentUser
		{
			get
			{
				if (_currentUser == null)
				{
				    var account = Authentication.ActiveAccount;
                    // The impersonation flag is passed through, so the loaded user reflects the
                    // impersonated account when one is active.
                    _currentUser = ConfigUser.GetOne(account.SiteID, account.Username, Authentication.IsImpersonating);
				}
				return _currentUser;
			}
		}

		private ConfigSite _currentSite;
		protected ConfigSite CurrentSite
		{
			get
			{
				if (_currentSite == null)
				{
					// Touching CurrentSite forces CurrentUser to load, because the site is found
					// by the user's SiteID.
					_currentSite = ConfigSite.GetOne(CurrentUser.SiteID);
				}
				return _currentSite;
			}
		}
        /// <summary>
        /// Converts from UTC time to the local time for the current site
        /// </summary>
        /// <param name="utcTime"></param>
        /// <returns></returns>
        protected DateTime GetSiteLocalTimeFromUtc(DateTime utcTime)
        {
            try
            {
                // The zone comes from the site's stored TimeZoneIndex. If that lookup or the
                // conversion throws, the UTC value is returned unchanged and no error reaches the
                // caller.
                var tz = TimeZoneImporter.GetValidTimeZone(CurrentSite.GetSiteSettings().TimeZoneIndex, true);
                var retVal = tz.ConvertFromUtc(utcTime);
                return retVal;
            }
            catch
            {
                return utcTime;
            }
        }

		// The path to the skin's images
		public string SkinImages
		{
			get
			{
				// Built from the page's current theme, so pages with different themes get
				// different image folders.
				return WebPath.VirtualSkinPath + Page.Theme + @"/Images/";
			}
		}

		// The path to the skin's css
		public string SkinPath
		{
			get
			{
				return WebPath.VirtualSkinPath + Page.Theme + @"/";
			}
		}

		// Finds the ID for this page
		public virtual string GetPageID()
		{
			// Lower-cased app-relative path without the extension. If VirtualAppPath is /SSWeb/,
			// the path /SSWeb/Reports/Summary.aspx becomes reports/summary. The length checks keep
			// a path equal to the prefix, or equal to .aspx, from being cut to an empty string.
			var testString = HttpContext.Current.Request.FilePath.ToLower();
			// trim off the application name
			if (testString.StartsWith(WebPath.VirtualAppPath.ToLower()) && testString.Length > WebPath.VirtualAppPath.Length)
				testString = testString.Substring(WebPath.VirtualAppPath.Length);
			// trim off aspx extension.
			if (testString.EndsWith(".aspx") && testString.Length > 5)
				testString = testString.Substring(0, testString.Length - 5);

			return testString;
		}

		public static string ApplicationFriendlyNameShort
		{
			get
			{
                return ResourceManager.GetGlobalResourceString("@ProductName_Short");
			}
		}

		
		public string ApplicationTitleString
		{
			get
			{
				// Produces the page title followed by the short product name, for example "Summary
				// - Product".
				return string.Format("{2} - {0}", ApplicationFriendlyNameShort, ApplicationVersion, Title);
			}
		}
			
		protected static string _ApplicationFullVersion;
		public static string ApplicationFullVersion
		{
			get
			{
				if (_ApplicationFullVersion == null)
				{
					// Four-part assembly version, computed once and kept in a static field; null
					// means not yet computed.
					_ApplicationFullVersion = Assembly.GetExecutingAssembly().GetName(false).Version.ToString(4);
				}
				return _ApplicationFullVersion;
			}
		}

		protected static string _ApplicationFullVersionNoBuild;
		public static string ApplicationFullVersionNoBuild
		{
			get
			{
				if (_ApplicationFullVersionNoBuild == null)
				{
					// Same as above but only three parts, so the revision number is dropped.
					_ApplicationFullVersionNoBuild = Assembly.GetExecutingAssembly().GetName(false).Version.ToString(3);
				}
				return _ApplicationFullVersionNoBuild;
			}
		}

        // Gets the friendly name of the application
        private static string _applicationFriendlyName = string.Empty;
        public static string ApplicationFriendlyName
        {
            get
            {
                // The field holds a resource key, not display text; it is resolved through the
                // resource manager on every read.
                if (string.IsNullOrEmpty(_applicationFriendlyName))
                    RefreshApplicationFriendlyName();

                return ResourceManager.GetGlobalResourceString(_applicationFriendlyName);
            }
        }

        public static string ShortApplicationFriendlyName
        {
            get
            {
                if (_applicationFriendlyName == null || _applicationFriendlyName.Length == 0)
                    RefreshApplicationFriendlyName();

                // Turns the edition key into its short form, for example @ProductName_Professional
                // becomes @ShortProductName_Professional.
                return ResourceManager.GetGlobalResourceString(_applicationFriendlyName.Replace("@ProductName", "@ShortProductName"));
            }
        }
        public static string ShortApplicationFriendlyNameResourceID
        {
            get
            {
                if (_applicationFriendlyName == null || _applicationFriendlyName.Length == 0)
                    RefreshApplicationFriendlyName();

                // Returns the short key itself rather than its resolved text, for callers that do
                // their own lookup.
                return _applicationFriendlyName.Replace("@ProductName", "@ShortProductName");
            }
        }
        /// <summary>
        /// Updates the application friendly name string
        /// </summary>
        public static void RefreshApplicationFriendlyName()
        {
            try
            {
                // The free key is the default. It is replaced only when the license is activated,
                // not free, and Professional or Enterprise; any other edition keeps the free key.
                _applicationFriendlyName = "@ProductName_Free";

                // A licensing exception is swallowed, leaving whichever key was set last, so the
                // name is never left empty.
                if (LicensingHelper.IsLicenseActivated && !LicensingHelper.IsFree)
                {
                    if (LicensingHelper.Edition == EvbeDex.Common.Licensing.Models.EditionType.Professional)
                        _applicationFriendlyName = "@ProductName_Professional";
                    else if (LicensingHelper.Edition == EvbeDex.Common.Licensing.Models.EditionType.Enterprise)
                        _applicationFriendlyName = "@ProductName_Enterprise";
                }
            }
            catch
            {

            }
            // Runs even when the license check failed, so the application name and version are
            // refreshed every time.
            Global.SetApplicationNameAndVersion();
        }

        // Gets the application version string
        private static string _applicationVersion = "";
        public static string ApplicationVersion
        {
            get
            {
                // An empty string means not yet computed. If the assembly version cannot be read,
                // the fixed fallback is cached instead and the read is never retried.
                if (_applicationVersion.Length == 0)
                {
                    try
                    {
                        _applicationVersion = Assembly.GetExecutingAssembly().GetName(false).Version.ToString(3);
                    }
                    catch
                    {
                        _applicationVersion = "5.0.0";
                    }
                }

                return _applicationVersion;
            }
        }

        protected FavoriteReportRequest GetFavoriteReport(string guid)
        {
            // Linear search over a copy of the user's favorites. The first entry whose guid
            // matches exactly is returned; null if none match.
            var favReports = new List<FavoriteReportRequest>(CurrentUser.FavoriteReports);
            foreach (var test in favReports)
            {
                if (test.guid == guid)
                    return test;
            }
            return null;
        }

        protected bool ShowSpiderFilter(string reportId)
        {
            // The comparison ignores case. The two named page reports always get the filter. Any
            // other ID needs "_spider" and must not start with "act_", so "visits_spider" is true
            // and "act_spider_list" is false.
            var ID = reportId.ToLowerInvariant();
            if (ID == "pages_notindexed") return true;
            if (ID == "pages_indexed_nothitbypeople") return true;

            if (ID.Contains("_spider") == false)
                return false;

            return !ID.StartsWith("act_");
        }

        protected CustomReport GetCustomReport(string guid)
        {
            // Same first-match-by-guid lookup as favorites, over the user's custom reports.
            var cusReports = new List<CustomReport>(CurrentUser.CustomReports);
            foreach (var test in cusReports)
            {
                if (test.guid == guid)
                    return test;
            }
            return null;
        }

        protected FilterSet GetFilterSet(string guid)
        {
            // The first filter set with a matching guid, or null when none match.
            var fSets = CurrentUser.filterSets.Where(f => f.guid == guid).ToArray();
            if (fSets.Length > 0)
                return fSets[0];
            return null;
        }

        #region SiteSettings
        private ConfigSiteSettings _siteSettings;
        protected ConfigSiteSettings SiteSettings
        {
            get
            {
                if (_siteSettings == null)
                {
                    // Loaded once per page by the user's SiteID.
                    _siteSettings = ConfigSiteSettings.GetOne(CurrentUser.SiteID);
                }
                return _siteSettings;
            }
        }
        #endregion SiteSettings

        #region SiteSeoSettings
        private ConfigSeoSettings _siteSeoSettings;
        protected ConfigSeoSettings SiteSeoSettings
        {
            get
            {
                // Fetched through the service layer on first use and cached for this page.
                if (_siteSeoSettings == null)
                    _siteSeoSettings = ServiceCommunication.GetSeoSettings(CurrentUser.SiteID);

                return _siteSeoSettings;
            }
        }
        #endregion

        #region SiteSeoSearchEngines
        private SeoSearchEngine[] _siteSeoSearchEngines;
        protected SeoSearchEngine[] SiteSeoSearchEngines
        {
            get 
            {
                if (_siteSeoSearchEngines == null)
                {
                    // Lists the engines known to the site's server and keeps only those whose id
                    // is in the site's enabled list. The filtered array is cached, so later
                    // changes to the settings object are not reflected.
                    var engines = ServiceCommunication.GetSeoSearchEngines(CurrentSite.ServerID);
                    var enabledEngines = engines.Where(s => SiteSeoSettings.EnabledSearchEngineIds.Contains(s.id));
                    _siteSeoSearchEngines = enabledEngines.ToArray();
                }
                return _siteSeoSearchEngines;
            }
        }
        #endregion

    }
}
