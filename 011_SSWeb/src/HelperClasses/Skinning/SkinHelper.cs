using System;
using System.Linq;
using System.Web;
using RalveLia.Config.ConfigFiles;
using EvbeDex.Common.Utilities;
using EvbeDex.HyperControls;
using EvbeDex.Web;

namespace SSWeb.HelperClasses.Skinning
{
    public static class SkinHelper
    {
        public const string DefaultSkin = "Default";
        
        /// <summary>
        /// Returns the server skin unless site overrides are allowed; then a user skin beats the
        /// site skin, which beats the server skin.
        /// </summary>
        public static string GetTheme()
        {
            string usedSkin = (AppConfigFile.Settings.Skin ?? "").Trim();

            // some skins were renamed, e.g. previously "" was used for the default skin (which is now called Default).
            // this switch converts from old names to new ones, so saved user settings still apply after update
            if (usedSkin.Length == 0 || usedSkin.EqualsInvariant("default") || usedSkin.EqualsInvariant("horizon") || usedSkin.EqualsInvariant("viridian"))
                usedSkin = DefaultSkin;

            // Without site overrides, no session value or cookie is written here.
            if (!AppConfigFile.Settings.AllowSkinOverrideBySite)
                return usedSkin;

            ConfigUser user = Authentication.CurrentUser;

            if (user == null)
                return usedSkin;

            int siteID = user.SiteID;
            
            ConfigSite site = ConfigSite.GetOne(siteID);
            var siteSettings = ConfigSiteSettings.GetOne(siteID);

            if (site == null || siteSettings == null)
                return usedSkin;

            bool changed = false;

            // "Use Site Default" and "Use Server Default" are sentinel choices that mean fall
            // through to the next level.
            if (siteSettings.AllowSkinOverrideByUser && !string.IsNullOrEmpty(user.Skin) && user.Skin != "Use Site Default")
            {
                changed = true;
                usedSkin = user.Skin;
            }
            else if (!string.IsNullOrEmpty(siteSettings.Skin) && siteSettings.Skin != "Use Server Default")
            {
                changed = true;
                usedSkin = siteSettings.Skin;
            }

            // Session and cookie are only written when a site or user skin was chosen, so they are
            // left untouched when the server skin applies.
            if (changed)
            {
                HttpContext.Current.Session["Theme"] = usedSkin;

                var cookie = new HttpCookie("SS4Skin", usedSkin) { Expires = DateTime.Now.AddYears(10) };
                HttpContext.Current.Response.Cookies.Add(cookie);
            }

            return usedSkin;
        }

        /// <summary>
        /// True when the web site has a theme folder of that name
        /// </summary>
        public static bool ThemeExists(string theme)
        {
            return !string.IsNullOrEmpty(theme) && System.IO.Directory.Exists(System.IO.Path.Combine(WebPath.PhysicalAppPath, "App_Themes", theme));
        }

        /// <summary>
        /// Recurses through every level; a node without a Requires attribute keeps its current
        /// visibility.
        /// </summary>
        public static void AdjustTree(HyperTreeViewNodeCollection nodes)
        {
            // Hide options based on role (in newer version this url can contain more than one option. In the meantime we use two commas between options so future changes
            // in how we manage this options wont force an update )
            foreach (HyperTreeViewNode node in nodes)
            {
                if (node.Attributes.ContainsKey("Requires"))
                {
                    string req = node.Attributes["Requires"];
                    node.Visible = HasPermissions(req);
                }
                
                // Drill down
                if (node.Nodes.Count > 0)
                    AdjustTree(node.Nodes);
            }
        }

        private static bool HasPermissions(string req)
        {
            // A null requirement becomes an empty string, so one empty entry is passed rather than
            // nothing.
            return RootNavigation.NsOnCheckRequirements((req ?? "").Split(new[] { ',' }));
        }
    }
}
