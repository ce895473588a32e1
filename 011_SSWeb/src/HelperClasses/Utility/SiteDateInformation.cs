/*
 * Holds a site's available data date range and when it was fetched; null dates mean the range
 * could not be obtained.
 */
using System;
namespace SSWeb.HelperClasses.Utility;
public class SiteDateInformation
{
    public DateTime DateLastRefreshedUtc { get; set; }

    public int SiteID { get; set; }

    public DateTime? DateEarliestAvailable { get; set; }

    public DateTime? DateLatestAvailable { get; set; }
}
