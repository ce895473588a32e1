/*
 * Works out which skin (theme) a page uses and hides navigation tree nodes the user is not allowed
 * to see. GetTheme starts from the server's configured skin, maps blank and a few names to
 * "Default", and then, when site overrides are enabled, lets the user's or the site's skin win.
 * When an override is found, it records the choice in session state and in a ten-year "SS4Skin"
 * cookie. GetTheme2 resolves the skin from a named site and the active account in a similar way,
 * falling back to the server skin. ThemeExists checks a name against the list from SkinXml, and
 * AdjustTree walks node collections using HasPermissions.
 */
using System;
using RalveLia.Config;
using RalveLia.Interface.Config;
using EvbeDex.Web;
using SSWeb.HelperClasses;
using System.Web;
using System.Web.UI;

using EvbeDex.HyperControls;
namespace SSWeb.HelperClasses
{
    public class SkinHelper
    {
        /// <summary>
        /// Name of the default skin
        /// </summary>
        public static string DefaultSkin = "Default";

        /// <summary>
        /// Template for tree node directly linking to an action
        /// </summary>
        public const string LinkTemplate = "<a href=\"{0}\" class=\"ButtonBarImageButton\"><img src=\"{1}\" align=\"absmiddle\" border=\"0\"> {2}</a>";

        /// <summary>
        /// Checks to see if a theme is available
        /// </summary>
        /// <param name="Theme"></param>
        /// <returns></returns>
        public static bool ThemeExists(string Theme)
        {
            // "ss4" is rejected, whatever its case, before the skin list is consulted; other names
            // match without regard to case.
            if (string.Compare(Theme, "ss4", true, System.Globalization.CultureInfo.InvariantCulture) == 0)
                return false;

            string[] themes = SkinXml.GetSTIF3Skins();
            foreach (string theme in themes)
            {
                if (Theme.ToLowerInvariant() == theme.ToLowerInvariant())
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Possible theme overrides
        /// </summary>
        /// <returns></returns>
        public static string GetTheme()
        {
            // A null setting counts as empty; blank, "default", "horizon" and "viridian" all
            // become "Default".
            string theme = (AppConfigFile.Settings.Skin ?? "").Trim();
            if (theme.Length == 0 || theme.EqualsInvariant("default") || theme.EqualsInvariant("horizon") ||  theme.EqualsInvariant("viridian"))
                theme = "Default";

            // Allow the theme to be overridden by a site and user
            if (AppConfigFile.Settings.AllowSkinOverrideBySite == true)
            {
                // With no current user, the configured theme is returned unchanged and no session
                // or cookie is written.
                ConfigUser cu = Global.CurrentUser;
                if (cu != null)
                {
                    int siteID = cu.SiteID;
                    ConfigSite site = ConfigSite.GetOne(siteID);
                    ConfigSiteSettings sitesettings = ConfigSiteSettings.GetOne(siteID);
                    // Both the site record and its settings must exist, or the server theme
                    // stands.
                    if (site != null && sitesettings != null)
                    {
                        bool foundTheme = false;
                        // The user's skin wins if the site allows user overrides and the user
                        // chose anything but "Use Site Default"; otherwise the site's skin wins
                        // unless it is blank or "Use Server Default". For example, user "Use Site
                        // Default" with site "Blue" gives "Blue".
                        if (sitesettings.AllowSkinOverrideByUser && !String.IsNullOrEmpty(cu.Skin) && cu.Skin != "Use Site Default")
                        {
                            foundTheme = true;
                            theme = cu.Skin;
                        }
                        else if (!String.IsNullOrEmpty(sitesettings.Skin) && sitesettings.Skin != "Use Server Default")
                        {
                            foundTheme = true;
                            theme = sitesettings.Skin;
                        }

                        // Session and cookie are written only when an override was found.
                        if (foundTheme)
                        {
                            HttpContext.Current.Session["Theme"] = theme;
                            HttpCookie cookie = new HttpCookie("SS4Skin", theme);
                            cookie.Expires = DateTime.Now.AddYears(10);
                            HttpContext.Current.Response.Cookies.Add(cookie);
                        }
                    }
                }
            }

            return (theme);
        }

        /// <summary>
        /// Nodes with a "Requires" attribute get their visibility from HasPermissions; nodes
        /// without it keep their current visibility, and children are examined even under hidden
        /// parents.
        /// </summary>
        public static void AdjustTree(HyperTreeViewNodeCollection RTNC, Page thePage)
        {
            string req;

            foreach (HyperTreeViewNode RTV in RTNC)
            {
                if (RTV.Attributes.ContainsKey("Requires"))
                {
                    req = RTV.Attributes["Requires"];
                    RTV.Visible = HasPermissions(req);
                }
                
                // examine the children, too
                if (RTV.Nodes.Count > 0)
                {
                    AdjustTree(RTV.Nodes, thePage);
                }
            }
        }

        public static bool HasPermissions(string req)
        {
            // The requirement list is split on commas, so "A,B" becomes ["A","B"]; a null list
            // becomes a single empty entry.
            return Global.NsOnCheckRequirements((req ?? "").Split(','));
        }

        /// <summary>
        /// Get the skin used at the specified site
        /// </summary>
        /// <returns></returns>
        public static string GetTheme2(string CurrentUser)
        {
            // Returns the site or user skin for a named site, or the server skin for
            // "Administration".
            string theme = "";

            // "Administration" skips site lookup and never writes session or cookie.
            if (CurrentUser != "Administration")
            {
                if (AppConfigFile.Settings.AllowSkinOverrideBySite == true)
                {
                    RalveLia.Config.ConfigSite site;
                    // The CurrentUser string is used as a site name for the lookup.
                    site = ConfigSite.GetOneByName(CurrentUser);
                    ConfigSiteSettings sitesettings;
                    sitesettings = site.GetSiteSettings();
                    // Active Directory accounts always get the site's skin, even when user
                    // overrides are allowed.
                    if (Authentication.ActiveAccount.SecurityLevel == AuthenticationSecurityLevel.ActiveDirectory)
                    {
                        theme = sitesettings.Skin;
                    }
                    else if (sitesettings.AllowSkinOverrideByUser)
                    {
                        ConfigUser u;
                        // The user record is found by site ID and the active account's user name.
                        u = ConfigUser.GetOne(site.ID, Authentication.ActiveAccount.Username);
                        theme = u.Skin;
                    }
                    else
                    {
                        theme = sitesettings.Skin;
                    }

                    // Placeholders are resolved in order, so user "Use Site Default" with site
                    // "Use Server Default" ends at the server skin.
                    if (theme == "Use Site Default")
                        theme = sitesettings.Skin;
                    if (theme == "Use Server Default")
                        theme = AppConfigFile.Settings.Skin;
                }
                else
                {
                    theme = AppConfigFile.Settings.Skin;
                }

                // The choice is stored in session and cookie only when it is non-empty.
                if (theme != "")
                {
                    HttpContext.Current.Session["Theme"] = theme;
                    HttpCookie cookie = new HttpCookie("SS4Skin", theme);
                    cookie.Expires = DateTime.Now.AddYears(10);
                    HttpContext.Current.Response.Cookies.Add(cookie);
                }
            }
            else
            {
                theme = AppConfigFile.Settings.Skin;
            }

            // An empty result falls back to the server skin.
            if (theme == "")
            {
                theme = AppConfigFile.Settings.Skin;
            }

            return (theme);
        }
    }
}
