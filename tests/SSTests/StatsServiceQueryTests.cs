using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;
using RalveLia.Config.Remoting.POCO;
using SStatSvc.Communication;
using SStatSvc.Config;
using SStatSvc.Control;
using SStatSvc.SQL;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// These tests only parse text and touch no files, sites or service state.
    /// </summary>
    public class StatsServiceQuerySqlTests
    {
        [Fact]
        public void Select_ParsesFunctionArgumentsWhereAndOrder()
        {
            // The function name is lower-cased to "ftoppages". Quoted and unquoted arguments all
            // become lower-cased strings, so 10 becomes "10" and 'MixedCase' becomes "mixedcase",
            // while paramValuesRaw keeps the original case; the order clause is lower-cased as
            // well.
            var q = (SQLSelectQuery)SQLQuery.Parse("SELECT * FROM fTopPages('1', '2024-03-01', '2024-03-02', 10, 'MixedCase') " +
                "WHERE uristemtext LIKE '*/docs/*' AND hits >= 2 ORDER BY Hits DESC");

            Assert.Equal(QueryTypes.SelectQuery, q.QueryType);
            Assert.Equal("ftoppages", q.TableName);
            Assert.Equal(new object[] { "1", "2024-03-01", "2024-03-02", "10", "mixedcase" }, q.paramValues.ToArray());
            Assert.Equal("MixedCase", q.paramValuesRaw[4]);
            Assert.Equal("hits desc", q.orderByClause);

            Assert.True(q.ValuePassesWhere("uristemtext", "/Docs/a.htm"));
            Assert.False(q.ValuePassesWhere("uristemtext", "/img/a.png"));
            Assert.True(q.ValuePassesWhere("hits", 2));
            Assert.False(q.ValuePassesWhere("hits", 1));
            // A column the where clause does not name passes with any value.
            Assert.True(q.ValuePassesWhere("views", 0));

            // Lower-case keywords, a single unquoted argument and an equality test on a quoted
            // string parse the same way.
            var brand = (SQLSelectQuery)SQLQuery.Parse("select * from fTopPages(1) where uristemtext = '/brand.htm' and hits >= 2");
            Assert.True(brand.ValuePassesWhere("uristemtext", "/brand.htm"));
            Assert.False(brand.ValuePassesWhere("hits", 1));
        }

        [Fact]
        public void UpdateDeleteInsert_ParseTheirTables()
        {
            // Set statements are stored lower-cased.
            var u = (SQLUpdateQuery)SQLQuery.Parse("update config_server set DebugLevel=3 where 1=1");
            Assert.Equal(QueryTypes.UpdateQuery, u.QueryType);
            Assert.Equal("config_server", u.TableName);
            Assert.Contains("debuglevel=3", u.setStatements.ToArray());

            var d = (SQLDeleteQuery)SQLQuery.Parse("delete from config_sites where SiteID = 5");
            Assert.Equal(QueryTypes.DeleteQuery, d.QueryType);
            Assert.Equal("config_sites", d.TableName);
            // The where clause of a delete is kept as written, not lower-cased.
            Assert.Equal("SiteID = 5", d.whereClause);

            var i = SQLQuery.Parse("insert into remote_log values ('x')");
            Assert.Equal(QueryTypes.InsertQuery, i.QueryType);
            Assert.Equal("remote_log", i.TableName);

            // A verb other than select, update, delete or insert gives UnknownQuery and an empty
            // table name.
            var other = SQLQuery.Parse("drop table config_sites");
            Assert.Equal(QueryTypes.UnknownQuery, other.QueryType);
            Assert.Equal("", other.TableName);
        }

        /// <summary>
        /// Each statement either lacks a part its verb requires or puts a reserved word in its
        /// where clause. The messages are matched case-sensitively, so the capital M of the delete
        /// message matters.
        /// </summary>
        [Theory]
        [InlineData("select * from", "must specify a table name")]
        [InlineData("select * from config_server where a = 1 set", "reserved word")]
        [InlineData("update config_server set debuglevel=3", "must specify a where statement")]
        [InlineData("delete from config_sites", "Must specify a where clause")]
        [InlineData("delete from config_sites where select", "reserved word")]
        [InlineData("insert into remote_log", "must specify a values statement")]
        public void BadStatements_Throw(string sql, string message)
        {
            // Assert.Throws requires the exact type System.Exception; a subclass would fail the
            // test.
            var ex = Assert.Throws<Exception>(() => SQLQuery.Parse(sql));
            Assert.Contains(message, ex.Message);
        }
    }

    [Collection("StatsService")]
    public class StatsServiceQueryTests : IDisposable
    {
        private static int nextSiteID = 9300;
        private readonly SiteSettings site = new SiteSettings();
        private readonly string root = Path.Combine(Path.GetTempPath(), "ssquery_" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Field initializers run before the constructor body, so this holds the service's site
        /// list from before this test's site is added, and Dispose puts it back.
        /// </summary>
        private readonly SiteSettings[] sitesBefore = ServiceWorker.AllSiteSettings;

        /// <summary>
        /// Imports a W3C log of two visits into a site of its own, as the service does, and puts the
        /// site in the service's list so that queries find it.
        /// </summary>
        public StatsServiceQueryTests()
        {
            string logs = Path.Combine(root, "logs");
            Directory.CreateDirectory(logs);
            site.ParseExt(string.Join(",", "1", Interlocked.Increment(ref nextSiteID).ToString(), "0", "0", "W3Cex", "", "example.com",
                root, logs, "*.log", "", "", "", "", "0", "", "", "", "7", "-1", "", "", ".htm;.aspx"));
            // The first visitor makes three requests, arriving from a search referrer and then
            // following internal referrers; the second requests /index.htm and gets a 404, with no
            // referrer.
            File.WriteAllText(Path.Combine(logs, "ex200314.log"), string.Join("\n",
                "#Fields: date time c-ip cs-method cs-uri-stem sc-status sc-bytes cs(User-Agent) cs(Referer)",
                "2020-03-14 10:00:00 192.168.1.10 GET /index.htm 200 1024 Mozilla/5.0+(X11) http://www.google.com/search?q=stats",
                "2020-03-14 10:00:05 192.168.1.10 GET /logo.gif 200 512 Mozilla/5.0+(X11) http://example.com/index.htm",
                "2020-03-14 10:01:00 192.168.1.10 GET /about.htm 200 2048 Mozilla/5.0+(X11) http://example.com/index.htm",
                "2020-03-14 11:00:00 192.168.1.11 GET /index.htm 200 1024 Opera/9.80 -",
                "2020-03-14 11:00:02 192.168.1.11 GET /missing.htm 404 512 Opera/9.80 -") + "\n");
            // Up to 600 rounds of 100 ms; unlike Run in the import tests, this loop does not
            // assert that the gather finished.
            var gather = new TaskThread_Gather(site);
            gather.StartProcessing();
            for (int i = 0; i < 600 && !gather.IsDone; i++)
                Thread.Sleep(100);
            // The list is replaced with a new array while the lock is held, and the old array is
            // not changed, so the array kept in sitesBefore stays intact for Dispose.
            lock (ServiceWorker.AllSiteSettingsLocker)
                ServiceWorker.AllSiteSettings = sitesBefore.Concat(new[] { site }).ToArray();
        }

        public void Dispose()
        {
            lock (ServiceWorker.AllSiteSettingsLocker)
                ServiceWorker.AllSiteSettings = sitesBefore;
            Directory.Delete(root, true);
        }

        /// <summary>
        /// Every stats call asks for this site, with the log's day as both start and stop and 10 as
        /// the fourth argument; rest adds a where or order clause, and no report variables are
        /// passed.
        /// </summary>
        private QueryDataReturn Query(string function, string rest = "")
        {
            return new SSQuery().ExecuteReturnDataReturn(string.Format("select * from {0}('{1}', '2020-03-14', '2020-03-14', 10) {2}",
                function, site.SiteID, rest), new string[0]);
        }

        /// <summary>
        /// Flattens each row to its chosen columns joined by spaces, formatted with the invariant
        /// culture so that a fractional bandwidth prints as 3.5 in any locale.
        /// </summary>
        private static string[] Rows(DataTable dt, params string[] columns)
        {
            return dt.Rows.Cast<DataRow>().Select(r => string.Join(" ", columns.Select(c => Convert.ToString(r[c], System.Globalization.CultureInfo.InvariantCulture)))).ToArray();
        }

        [Fact]
        public void StatsFunctions_AnswerWithTheCountsOfTheLog()
        {
            // Worked bandwidth: the two /index.htm requests of 1024 bytes each total 2048 and show
            // as 2, and /about.htm's 2048 bytes also show as 2.
            QueryDataReturn pages = Query("fTopPages", "order by hits desc");
            // index.htm is a default document, so its hits count under its directory.
            Assert.Equal(new[] { "/ 2 2 2 2", "/about.htm 1 1 1 2" }, Rows(pages.TableData, "URIStemText", "Hits", "Views", "Visits", "Bandwidth"));
            // The footer's "total" row sums the listed pages' hits: 2 for "/" plus 1 for
            // /about.htm makes 3.
            Assert.Equal("3", Rows(pages.FooterData, "id", "hits").Single(r => r.StartsWith("total")).Split(' ')[1]);

            Assert.Equal(new[] { "4 3 2" }, Rows(Query("fDailyTotals").TableData, "Hits", "Views", "Visits"));
            // The 404 counts as a hit and a visit under its status, but as no view.
            Assert.Equal(new[] { "200 4 3 2", "404 1 0 1" }, Rows(Query("fProtocolStatus", "order by protocolstatus").TableData, "ProtocolStatus", "Hits", "Views", "Visits"));
            // Worked: the first visitor's 1024 + 512 + 2048 = 3584 bytes show as 3.5, and its
            // three hits give two views because the image is no page; the second visitor's 404
            // adds neither hit nor bandwidth.
            Assert.Equal(new[] { "192.168.1.10 3 2 1 3.5", "192.168.1.11 1 1 1 1" }, Rows(Query("fClientIPs", "order by ip").TableData, "IP", "Hits", "Views", "Visits", "Bandwidth"));
            Assert.Equal(new[] { "2" }, Rows(Query("fUniqueVisitorsByDay").TableData, "Visitors"));
            Assert.Contains("www.google.com 1", Rows(Query("fReferrerHosts").TableData, "ReferrerHost", "Visits"));
            // The plus sign in the first visitor's logged agent comes back as a space.
            Assert.Equal(new[] { "Mozilla/5.0 (X11) 1", "Opera/9.80 1" }, Rows(Query("fUserAgents", "order by useragent").TableData, "UserAgent", "Visits"));
            // The current page is the visit's last page: /about.htm for the first visitor and
            // /index.htm for the second, whose 404 is not counted.
            Assert.Equal(new[] { "192.168.1.11 1 1 /index.htm /index.htm", "192.168.1.10 3 2 /index.htm /about.htm" },
                Rows(Query("fActiveSessions").TableData, "IP", "Hits", "Views", "EntryPoint", "CurrentPage"));
            // A where clause on the function's output keeps only the matching rows.
            Assert.Equal(new[] { "/about.htm 1 2" }, Rows(Query("fTopPages", "where uristemtext like '*about*'").TableData, "URIStemText", "Hits", "Bandwidth"));

            // Countries come from the GeoIP data file beside the service.
            string geo = Path.Combine(Path.GetDirectoryName(typeof(SSQuery).Assembly.Location), "GeoIPCity.dat");
            // Each line gives a range start, range end, country code, region and city. Here only
            // the first visitor falls inside a range, so the second is reported under "--".
            File.WriteAllText(geo, "192.168.1.0,192.168.1.10,US,CA,Los Angeles\n");
            try
            {
                Assert.Equal(new[] { "-- N/A 1 1 1", "US United States 3 2 1" },
                    Rows(Query("fGeographicCountry", "order by countrycode").TableData, "CountryCode", "Country", "Hits", "Views", "Visits"));
            }
            finally
            {
                // The file sits beside the service's assembly, where other tests would find it, so
                // it is deleted even when the assertion fails.
                File.Delete(geo);
            }

            // A report filter leaves out the rows it matches; the footer counts them apart.
            QueryDataReturn filtered = new SSQuery().ExecuteReturnDataReturn(string.Format("select * from fTopPages('{0}', '2020-03-14', '2020-03-14', 10)", site.SiteID), new[] { "Filters=*about*" });
            Assert.Equal(new[] { "/" }, Rows(filtered.TableData, "URIStemText"));
            Assert.Contains("filter 1", Rows(filtered.FooterData, "id", "hits"));
        }

        /// <summary>
        /// SiteUpdate receives the service key, a server line that carries the extension list
        /// htm,gif, and the site's own line. After it, .gif counts as a page extension, which adds
        /// /logo.gif to the top pages, and the saved site list holds ".htm;.gif".
        /// </summary>
        [Fact]
        public void SiteUpdate_PageExtensionsReachTopPagesAndSiteList()
        {
            string siteList = Path.Combine(SStatSvc.Utility.Constants.AssemblyDirectory, "SiteList.dat");
            // Loads the server settings so that ServiceKey can be read.
            ServerSettings.AssertLoaded();
            try
            {
                new SiteList().SiteUpdate(ServerSettings.Settings.ServiceKey, "OK: |||htm,gif", "OK: " + site);
                Assert.Contains("/logo.gif", Rows(Query("fTopPages").TableData, "URIStemText"));
                Assert.Contains(",.htm;.gif,", File.ReadAllText(siteList));
            }
            finally
            {
                // Stops any task the update queued for this site, and removes the site list file
                // so that later tests start without it.
                ServiceWorker.tasks.StopProcessingSite(site.SiteID);
                File.Delete(siteList);
            }
        }

        [Fact]
        public void AdminTablesAndBadQueries_AnswerAsTheCodeSays()
        {
            var query = new SSQuery();
            DataRow dates = query.ExecuteReturnDataTable(string.Format("select * from valid_dates('{0}')", site.SiteID), new string[0]).Rows[0];
            // valid_dates answers with file times in UTC: the start of the log's day and its last
            // millisecond.
            Assert.Equal(new DateTime(2020, 3, 14).ToFileTimeUtc(), dates["DateStart"]);
            Assert.Equal(new DateTime(2020, 3, 14, 23, 59, 59, 999).ToFileTimeUtc(), dates["DateStop"]);
            // FriendlyName comes from the domain name field given to ParseExt.
            Assert.Equal("example.com", query.ExecuteReturnDataTable("select * from site_status where SiteID = " + site.SiteID, new string[0]).Rows[0]["FriendlyName"]);

            // The stored error comes back in errorlist as "Query Error: " followed by text and
            // then " - disk full"; it is cleared with an empty string in the finally block so that
            // later tests see no error.
            LastErrorLog.SetError(site.SiteID, LastErrorLog.Categories.Query, "disk full");
            try
            {
                string errors = (string)query.ExecuteReturnDataTable(string.Format("select * from errorlist('{0}')", site.SiteID), new string[0]).Rows[0]["errors"];
                Assert.StartsWith("Query Error: ", errors);
                Assert.EndsWith(" - disk full", errors);
            }
            finally
            {
                LastErrorLog.SetError(site.SiteID, LastErrorLog.Categories.Query, "");
            }

            // A where clause on a column the table lacks fails; a function nobody answers, or a site
            // the service does not hold, answers with no table.
            Assert.Contains("nosuch", Assert.ThrowsAny<Exception>(() => query.ExecuteReturnDataTable("select * from config_server where nosuch = 1", new string[0])).Message);
            // The null-conditional is needed because the call may return no result at all.
            Assert.Null(Query("fNoSuchFunction")?.TableData);
            // The site id is one the service does not hold.
            Assert.Null(query.ExecuteReturnDataReturn("select * from fTopPages('999999', '2020-03-14', '2020-03-14')", new string[0]).TableData);
            // A stats function given only two arguments is refused with a message asking for at
            // least three.
            Assert.Contains("At least 3 arguments", Assert.ThrowsAny<Exception>(() => query.ExecuteReturnDataTable("select * from fTopPages('1', '2020-03-14')", new string[0])).Message);

            // The 2.x UI's deploy page sends only the version: the update ends with a logged refusal.
            bool refused = false;
            // The flag is combined with |=, so a later log entry cannot clear it once it has been
            // set.
            SStatSvc.Utility.Log.LogEntryAddedDelegate seen = (text, level) => refused |= text.Contains("Cannot update!");
            SStatSvc.Utility.Log.LogEntryAdded += seen;
            // version_update answers "OK" at once and logs the refusal afterwards, so the loop
            // below waits up to 5 seconds for that log entry.
            Assert.Equal("OK", query.ExecuteReturnDataTable("select * from version_update('4.0.918.1')", new string[0]).Rows[0]["Status"]);
            for (int i = 0; i < 100 && !refused; i++) Thread.Sleep(50);
            // The handler is removed before the assertion, so it is gone even when the test fails.
            SStatSvc.Utility.Log.LogEntryAdded -= seen;
            Assert.True(refused);
        }
    }
}
