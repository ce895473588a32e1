/*
 * Event handlers that supply theme settings to the CSS handlers: the skin GUID, custom CSS text
 * and LESS colour variables. Each handler reads the application settings and swallows failures, so
 * a broken setting yields an empty or partial value instead of an error.
 */
using System;
using System.Collections.Generic;
using EvbeDex.Web.HttpHandlers;
using SSWeb.HelperClasses.Files;

namespace SSWeb.HelperClasses.Utility;
public static class WebsiteSkinning
{
    public static void CommonCssHandler_OnGetSkinGuid(object sender, CommonCssHandler.CssGuidEventArgs args)
    {
        // Set before the try, so a failed settings read still leaves an empty GUID instead of the
        // caller's value.
        args.CssGuid = "";
        try
        {
            args.CssGuid = AppConfigFile.Settings.SystemThemeGuid;
        }
        catch (Exception)
        {
        }
    }

    public static void CssHandler_OnGetCustomCss(object sender, CssHandler.GetCustomCssEventArgs args)
    {
        args.CustomCss = "";
        try
        {
            // Custom CSS needs both personalization and the custom-CSS switch; if either is off,
            // the CSS stays empty.
            if (!AppConfigFile.Settings.SystemAllowPersonlization)
            {
                return;
            }
            if (AppConfigFile.Settings.SystemEnableCustomCss)
            {
                args.CustomCss = AppConfigFile.Settings.SystemCustomCss;
            }
        }
        catch (Exception)
        {
        }
    }

    public static void CssHandler_OnGetLessVariables(object sender, CssHandler.GetLessVariablesEventArgs args)
    {
        // With personalization off, LessVariables keeps whatever value the caller supplied. On an
        // exception, only the variables added before it remain.
        if (AppConfigFile.Settings.SystemAllowPersonlization)
        {
            args.LessVariables = new Dictionary<string, string>();
            try
            {
                args.LessVariables.Add("@pagetitle-bg-color", AppConfigFile.Settings.SystemPersonalizationPrimaryColor);
                args.LessVariables.Add("@buttonbar-color", AppConfigFile.Settings.SystemPersonalizationSecondaryColor);
                args.LessVariables.Add("@base-link-color", AppConfigFile.Settings.SystemPersonalizationLinkColor);
            }
            catch (Exception)
            {
            }
        }
    }
}
