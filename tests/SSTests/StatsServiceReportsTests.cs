using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;
using ICSharpCode.SharpZipLib.Zip;
using SStatSvc.Communication;
using SStatSvc.Config;
using SStatSvc.Control;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// Reports and exports of a site whose log holds people's and a spider's hits, with referrers and agents.
    /// </summary>
    [Collection("StatsService")]
    public class StatsServiceReportsTests : IDisposable
    {
        private static int nextSiteID = 9400;
        private readonly SiteSettings site = new SiteSettings();
        private readonly string root = Path.Combine(Path.GetTempPath(), "ssreports_" + Guid.NewGuid().ToString("N"));
        private readonly SiteSettings[] sitesBefore = ServiceWorker.AllSiteSettings;

        public StatsServiceReportsTests()
        {
            string logs = Path.Combine(root, "logs");
            Directory.CreateDirectory(logs);
            site.ParseExt(string.Join(",", "1", Interlocked.Increment(ref nextSiteID).ToString(), "0", "0", "W3Cex", "", "example.com",
                root, logs, "*.log", "", "", "", "", "0", "", "", "", "7", "-1", "", "", ".htm;.aspx"));
            // The export path is set after ParseExt, under the temp root, so Dispose deletes the
            // exports along with everything else.
            site.LogFileExportPath = Path.Combine(root, "export");
            // The spider requests /robots.txt and then /docs/a.htm; the two people hit only pages
            // under /docs/.
            File.WriteAllText(Path.Combine(logs, "ex200314.log"), string.Join("\n",
                "#Fields: date time c-ip cs-method cs-uri-stem sc-status sc-bytes cs(User-Agent) cs(Referer)",
                "2020-03-14 10:00:00 192.168.1.10 GET /docs/a.htm 200 1000 Mozilla/5.0+(X11) http://www.google.com/search?q=stats",
                "2020-03-14 10:00:05 192.168.1.10 GET /docs/b.htm 200 1000 Mozilla/5.0+(X11) http://example.com/docs/a.htm",
                "2020-03-14 11:00:00 192.168.1.11 GET /docs/a.htm 200 1000 Opera/9.80 -",
                "2020-03-14 12:00:00 66.249.66.1 GET /robots.txt 200 100 Googlebot/2.1 -",
                "2020-03-14 12:00:05 66.249.66.1 GET /docs/a.htm 200 1000 Googlebot/2.1 -") + "\n");
            MasterUserAgentList.instance.Load(); // as the service does when it starts: the spiders' names
            var gather = new TaskThread_Gather(site);
            gather.StartProcessing();
            for (int i = 0; i < 600 && !gather.IsDone; i++)
                Thread.Sleep(100);
            lock (ServiceWorker.AllSiteSettingsLocker)
                ServiceWorker.AllSiteSettings = sitesBefore.Concat(new[] { site }).ToArray();
        }

        public void Dispose()
        {
            lock (ServiceWorker.AllSiteSettingsLocker)
                ServiceWorker.AllSiteSettings = sitesBefore;
            Directory.Delete(root, true);
        }

        private string[] Rows(string function, params string[] columns)
        {
            return Rows(new string[0], function, columns);
        }

        /// <summary>
        /// Ordering by the first requested column gives a stable row order for the comparisons. The
        /// variables, such as "SpiderFilter=...", are passed to the query as report settings.
        /// </summary>
        private string[] Rows(string[] variables, string function, params string[] columns)
        {
            DataTable dt = new SSQuery().ExecuteReturnDataReturn(string.Format("select * from {0}('{1}', '2020-03-14', '2020-03-14', 10) order by {2}",
                function, site.SiteID, columns[0]), variables).TableData;
            return dt.Rows.Cast<DataRow>().Select(r => string.Join(" ", columns.Select(c => r[c]))).ToArray();
        }

        [Fact]
        public void SpiderDirectories_CountOnlyTheSpidersHits()
        {
            // The spider's /robots.txt is counted as a hit under "/" with no view, and its
            // /docs/a.htm as a hit and a view under "/docs/".
            Assert.Equal(new[] { "/ 1 0 1", "/docs/ 1 1 1" }, Rows("fTopDirectories_Spider", "Directory", "Hits", "Views", "Visits"));
            // A spider filter that names the spider's agent keeps its rows, and one that names
            // another agent leaves none.
            Assert.Equal(new[] { "/ 1 0 1", "/docs/ 1 1 1" }, Rows(new[] { "SpiderFilter=Googlebot" }, "fTopDirectories_Spider", "Directory", "Hits", "Views", "Visits"));
            Assert.Empty(Rows(new[] { "SpiderFilter=Bingbot" }, "fTopDirectories_Spider", "Directory"));
            // The people's report counts the three /docs/ requests of the two people and none of
            // the spider's.
            Assert.Equal(new[] { "/docs/ 3 3 3" }, Rows("fTopDirectories", "Directory", "Hits", "Views", "Visits"));
        }

        [Fact]
        public void PagesNotIndexed_AndIndexedNotHitByPeople_ListOnlyPages()
        {
            // /docs/b.htm was hit by a person but never requested by the spider; /docs/a.htm was
            // requested by both.
            Assert.Equal(new[] { "/docs/b.htm" }, Rows("fPagesNotIndexed", "Page"));
            // The spider's /robots.txt is no page.
            Assert.Empty(Rows("fPagesIndexedNotHitByPeople", "Page"));
        }

        [Fact]
        public void RegionReport_NamesCountryAndRegionFromTheShippedCodes()
        {
            string geo = Path.Combine(Path.GetDirectoryName(typeof(SSQuery).Assembly.Location), "GeoIPCity.dat");
            // Two ranges, one for each visitor, carrying different country and region codes.
            File.WriteAllText(geo, "192.168.1.0,192.168.1.10,US,CA,Los Angeles\n192.168.1.11,192.168.1.11,CA,QC,Montreal\n");
            try
            {
                // The region code is the country code and the region code joined by "|", and the
                // names are looked up from those codes.
                Assert.Equal(new[] { "CA|QC Quebec Canada", "US|CA California United States" }, Rows("fGeographicRegion", "RegionCode", "Region", "Country"));
            }
            finally
            {
                File.Delete(geo);
            }
        }

        [Fact]
        public void Import_KeepsFirstAndLastEntry_AndNcsaExportKeepsReferrerAndAgent()
        {
            var history = new SiteHistory(site.SiteID, site.FullSmarterLogPath, false);
            history.Load();
            // The first and last log lines give these times.
            Assert.Equal(new[] { new DateTime(2020, 3, 14, 10, 0, 0), new DateTime(2020, 3, 14, 12, 0, 5) }, new[] { history.FirstEntry, history.LastEntry });

            var query = new SSQuery();
            // export_log starts the export and answers with a ticket, which export_log_check then
            // takes.
            string ticket = (string)query.ExecuteReturnDataTable("select * from export_log(" + site.SiteID + ", '2020-03-14 00:00:00', '2020-03-14 00:00:00', 'ncsa')", new string[0]).Rows[0]["Ticket"];
            DataRow check = null;
            // Waits up to 30 seconds for Done; check is assigned inside the loop condition, so
            // after the loop it holds the last answer, whose File names the zip inside the export
            // path.
            for (int i = 0; i < 300 && !(bool)(check = query.ExecuteReturnDataTable("select * from export_log_check('" + ticket + "')", new string[0]).Rows[0])["Done"]; i++)
                Thread.Sleep(100);
            using (var zip = new ZipFile(Path.Combine(site.LogFileExportPath, (string)check["File"])))
            {
                // Reads the first entry of the zip.
                string[] lines = new StreamReader(zip.GetInputStream(zip[0])).ReadToEnd().Split('\n');
                // The exported time is the logged time taken as UTC and shown in local time. The
                // missing query shows as "-", and the referrer and the agent are quoted, with the
                // agent's plus sign turned into a space.
                Assert.Contains(lines, l => l.StartsWith(string.Format("192.168.1.10 - - [{0:d/MMM/yyyy:HH:mm:ss} ", new DateTime(2020, 3, 14, 10, 0, 0, DateTimeKind.Utc).ToLocalTime())) &&
                    l.EndsWith("\"GET /docs/a.htm -\" 200 1000 \"http://www.google.com/search?q=stats\" \"Mozilla/5.0 (X11)\""));
                // A request with no referrer is exported with "-" in its place.
                Assert.Contains(lines, l => l.EndsWith("\"GET /docs/a.htm -\" 200 1000 \"-\" \"Opera/9.80\""));
            }
        }
    }
}
