/*
 * Converts times into a site's local time using that site's configured time-zone index. TimeZone
 * resolves the zone for the current user's site. UtcToLocal finds the site's index in the default
 * zone list and shifts the time by that zone's current offset.
 */
using System;
using System.Linq;
using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses.Files;

namespace SSWeb.HelperClasses;
public static class SiteHelper
{
    public static EvbeDex.Common.Utilities.TimeZone.TimeZoneInfo TimeZone
    {
        get
        {
            return EvbeDex.Common.Utilities.TimeZone.TimeZoneImporter.GetValidTimeZone(ConfigSiteSettings.GetOne(Authentication.CurrentUser.SiteID).TimeZoneIndex, validateCurrentSystemTimeZone: true);
        }
    }

    public static DateTime UtcToLocal(DateTime time, int siteId)
    {
        ConfigSiteSettings configSiteSettings = ConfigSiteSettings.GetOne(siteId);
        if (configSiteSettings == null)
        {
            return time;
        }
        EvbeDex.Common.Utilities.TimeZone.TimeZoneInfo timeZoneInfo = EvbeDex.Common.Utilities.TimeZone.TimeZoneImporter.ImportDefaults().FirstOrDefault((EvbeDex.Common.Utilities.TimeZone.TimeZoneInfo p) => p.Index == configSiteSettings.TimeZoneIndex);
        if (timeZoneInfo != null)
        {
            // Adds the zone's current offset in minutes, e.g. -300 turns 15:00 into 10:00. A
            // missing site or an unmatched index returns the time unchanged.
            return time.AddMinutes(timeZoneInfo.CurrentMinuteOffset);
        }
        return time;
    }
}
