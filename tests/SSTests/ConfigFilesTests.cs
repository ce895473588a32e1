/*
 * Checks the XML-backed configuration. A site, its settings, a user and the global settings are
 * saved, read back after resetting ConfigPath, and removed again. Missing files give empty lists,
 * defaults or nulls, while malformed files throw. ConfigSiteSettings.ToString yields a
 * comma-separated record with commas and pipes in values escaped, report definitions load from
 * embedded files, and ReportRequest date ranges count from the site's local day. UseTempConfig
 * sets the static AppConfigFile.ConfigPath to a fresh folder, which is why the class joins the
 * AppConfigFile collection.
 */
using System;
using System.IO;
using RalveLia.Config;
using RalveLia.Config.ImportFilters;
using Xunit;

namespace SSTests
{
    // Tests that set AppConfigFile.ConfigPath share this collection, so they do not run at once.
    [Collection("AppConfigFile")]
    public class ConfigFilesTests
    {
        /// <summary>
        /// Points the static ConfigPath at a new empty folder, where all later reads and writes of
        /// the test go.
        /// </summary>
        private static string UseTempConfig()
        {
            string dir = Path.Combine(Path.GetTempPath(), "configfiles_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            AppConfigFile.ConfigPath = dir;
            return dir;
        }

        [Fact]
        public void SiteUserAndSettingsAreSavedAndReadBack()
        {
            string dir = UseTempConfig();
            ConfigServer.AddLocalHost();
            int serverId = ConfigServer.GetOneByIP("127.0.0.1").ID;
            // On an empty config GetFreeSiteID gives 1, as asserted after the reload.
            var site = new ConfigSite { ID = AppConfigFile.GetFreeSiteID(), Name = "example.com", ServerID = serverId };
            site.Save();
            new ConfigSiteSettings { SiteID = site.ID, ServerID = serverId, DomainName = "example.com", LogFileFormat = "W3Cex" }.Save();
            new ConfigUser { SiteID = site.ID, UserName = "Bob", Password = "pw", IsSiteOwner = true }.Save();
            ConfigSettings settings = AppConfigFile.Settings;
            settings.Skin = "Blue";
            // The changed settings object is assigned back through the setter before the reload
            // below reads Skin.
            AppConfigFile.Settings = settings;

            AppConfigFile.ConfigPath = dir; // drops what is held in memory

            Assert.Equal(1, site.ID);
            Assert.Equal("example.com", ConfigSite.GetOne(site.ID).Name);
            Assert.Equal(serverId, Assert.Single(ConfigServer.GetOne(serverId).GetSites()).ServerID);
            Assert.Equal("W3Cex", ConfigSite.GetOne(site.ID).GetSiteSettings().LogFileFormat);
            // The user was saved as "Bob" and is found as "bob", so the user lookup ignores case.
            Assert.Equal("pw", ConfigUser.GetOne(site.ID, "bob").Password);
            Assert.Equal("Bob", ConfigUser.GetSiteOwner(site.ID).UserName);
            Assert.Equal("Blue", AppConfigFile.Settings.Skin);
            // The reloaded settings carry as many page extensions as the default list.
            Assert.Equal(ConfigSettings.LoadDefaultPageExtensions().Count, AppConfigFile.Settings.PageExtensions.Count);
            // Site id 1 has its own file, Sites/Site1.xml, in the config folder.
            Assert.True(File.Exists(Path.Combine(dir, "Sites", "Site1.xml")));

            // Deleting the site also leaves no users for it.
            ConfigSite.Delete(site.ID);
            Assert.Null(ConfigSite.GetOne(site.ID));
            Assert.Empty(ConfigUser.GetAllForSite(site.ID));
        }

        [Fact]
        public void MissingFilesGiveDefaultsAndBrokenFilesThrow()
        {
            string dir = UseTempConfig();
            // With nothing on disk, sites are empty, the skin is Default, and unknown site
            // settings or users come back null.
            Assert.Empty(ConfigSite.GetAll());
            Assert.Equal("Default", AppConfigFile.Settings.Skin);
            Assert.Null(ConfigSiteSettings.GetOne(7));
            Assert.Null(ConfigUser.GetOne(7, "nobody", false));
            // Even with no files, site 0 answers for Administrator with security level Admin.
            Assert.Equal("Admin", ConfigUser.GetOne(0, "Administrator").SecurityLevel);

            // A truncated AppConfig.xml and a Site7.xml that is not XML: reading either must fail.
            File.WriteAllText(Path.Combine(dir, "AppConfig.xml"), "<AppConfig><Sites><ConfigSite>");
            Directory.CreateDirectory(Path.Combine(dir, "Sites"));
            File.WriteAllText(Path.Combine(dir, "Sites", "Site7.xml"), "not xml");

            Assert.ThrowsAny<Exception>(() => ConfigSite.GetAll());
            // GetOneNoException returns null for site 7 instead of throwing, while reading that
            // site's settings throws.
            Assert.Null(ConfigSite.GetOneNoException(7));
            Assert.ThrowsAny<Exception>(() => ConfigSiteSettings.GetOne(7));
        }

        [Fact]
        public void SiteRecordForTheServiceHoldsItsFieldsInPlace()
        {
            // The domain holds a comma and a pipe to test the record's escaping. TimeZoneIndex 35
            // comes back as T35.
            var settings = new ConfigSiteSettings { ServerID = 2, SiteID = 9, DomainName = "a,b|c", CurrentAction = "paused", TimeZoneIndex = 35 };
            settings.LogLocations.Add(new ConfigLogLocation { FilePath = "/logs", FileWildcard = "*.txt", MaxDays = 4 });
            settings.importFilterList.Add(new DirectoryImportFilter { filterValue = "/admin" });
            settings.importFilterList.Add(new DirectoryImportFilter { filterValue = "/shop", matchBehavior = ImportFilterMatchBehaviorType.InclusiveMatchingOnly });
            settings.importFilterList.Add(new IpImportFilter { filterValue = "10.0.0.1" });
            settings.FtpSettings.Enabled = true;

            // Splitting on commas is only sound because commas inside values are escaped. A raw
            // comma would shift every later field.
            string[] fields = settings.ToString().Split(',');

            // The record has 47 fields, each pinned to its place. For example, the domain is at 6,
            // the log folder and wildcard at 8 and 9, and MaxDays 4 at 19.
            Assert.Equal(47, fields.Length);
            Assert.Equal(new[] { "2", "9" }, new[] { fields[0], fields[1] });
            Assert.Equal("a@@COMMA@@b@@PIPE@@c", fields[6]);
            Assert.Equal(new[] { "/logs", "*.txt" }, new[] { fields[8], fields[9] });
            Assert.Equal("paused", fields[12]);
            Assert.Equal(new[] { "4", "T35", "10.0.0.1" }, new[] { fields[19], fields[20], fields[21] });
            Assert.Equal("True", fields[28]);
            // Both directory filters share field 40, joined by an escaped comma. The
            // inclusive-only one is wrapped in >> and <<, the other has no marks, and the IP
            // filter went to field 21.
            Assert.Equal("/admin@@COMMA@@>>/shop<<", fields[40]);
        }

        [Fact]
        public void ReportDefinitionsLoadFromTheEmbeddedFiles()
        {
            UseTempConfig();
            var user = new ConfigUser { SiteID = 1, UserName = "u" };

            // With false, GetReport finds Traffic; with true it returns null, as the last assert
            // shows.
            ConfigReport report = ConfigReport.GetReport("Traffic", false, user);

            Assert.Equal(1, report.tableColumns);
            ConfigReportItem daily = report.ReportItems[0];
            Assert.Equal("Daily Activity", daily.reportItemName);
            // The loaded query keeps the #!SITEID!# token unfilled.
            Assert.Contains("fDailyTotals(#!SITEID!#", daily.query);
            Assert.Equal("Day", daily.graphItem.graphItems[0].xCordField);
            Assert.True(SSReportItemConfigFile.GetUniqueFilterFields().ContainsKey("URIStemText"));
            // Top Pages offers five filter fields to this user.
            Assert.Equal(5, ConfigReportItemFilter.getFields("Top Pages", false, user).Length);
            Assert.Null(ConfigReport.GetReport("Traffic", true, user));
        }

        [Fact]
        public void DateRangesCountFromTheSiteDay()
        {
            DateTime start = DateTime.MinValue, stop = DateTime.MinValue;
            DateTime today = DateTime.UtcNow.Date; // time zone 90 (Reykjavik) is UTC all year

            // Last7Days ends today and starts six days earlier, seven days counting both ends.
            ReportRequest.GetDateRange(ReportRequestDateRangeOption.Last7Days, 90, ref start, ref stop);
            Assert.Equal(new[] { today.AddDays(-6), today }, new[] { start, stop });

            // lastmonth is anchored on yesterday. If today is 1 March, yesterday is in February,
            // so month is 1 February and the range runs from 1 January to 31 January.
            ReportRequest.GetDateRange(ReportRequestDateRangeOption.lastmonth, 90, out start, out stop, true);
            DateTime month = new DateTime(today.AddDays(-1).Year, today.AddDays(-1).Month, 1);
            Assert.Equal(new[] { month.AddMonths(-1), month.AddDays(-1) }, new[] { start, stop });
        }
    }
}
