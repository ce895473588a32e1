/*
 * Runs the gather task over small generated logs and checks each store it fills: the stored
 * requests, the lookup tables, the session files, the hourly activity, the per-URI and entry-page
 * stats and the import history. Each test makes a fresh site in its own temp folder through Site
 * and writes a log into that site's log folder. It then calls Run, which starts a task and polls
 * until the task is done or about a minute has passed. UriStats reads one day's per-URI stats back
 * as sorted text, so a whole day compares in one assertion.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using SStatSvc.Config;
using SStatSvc.Control;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;
using SStatSvc.Stats;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// xUnit runs the tests of one collection one at a time, so these never run alongside the other
    /// StatsService classes that change ServiceWorker's static site list and task queue.
    /// </summary>
    [Collection("StatsService")]
    public class StatsServiceImportTests
    {
        /// <summary>
        /// Every generated log line falls on this day; ActivityStatsItem's hourly arrays are
        /// indexed by Day.Day - 1, the day of the month from zero.
        /// </summary>
        private static readonly DateTime Day = new DateTime(2020, 3, 14);
        /// <summary>
        /// Incremented before use, so the first site gets 9101; the query and report classes count
        /// from 9300 and 9400, which keeps site ids apart across classes.
        /// </summary>
        private static int nextSiteID = 9100;

        // Two visitors: 192.168.1.10 views /index.htm, /logo.gif and /about.htm; 192.168.1.11 views
        // /index.htm and gets a 404. Each log ends with a line that is no record.
        private static readonly string[][] Requests =
        {
            new[] { "10:00:00", "192.168.1.10", "/index.htm", "200", "1000" },
            new[] { "10:00:05", "192.168.1.10", "/logo.gif", "200", "500" },
            new[] { "10:01:00", "192.168.1.10", "/about.htm", "200", "2000" },
            new[] { "11:00:00", "192.168.1.11", "/index.htm", "200", "1000" },
            new[] { "11:00:02", "192.168.1.11", "/missing.htm", "404", "300" },
        };

        /// <summary>
        /// Builds one log text per format from Requests, whose fields fill the placeholders as {0}
        /// time, {1} client, {2} stem, {3} status and {4} bytes. W3Cex gets a #Fields header first,
        /// IIS puts the fields in its own comma-separated order, and any other name gives a common
        /// NCSA line, which ApacheNCSAEx extends with a "-" referrer and a quoted agent. Lines are
        /// joined with "\n" and a final "\n" is added, so the trailing bad line also ends in a
        /// newline.
        /// </summary>
        private static string Log(string format)
        {
            var lines = new List<string>();
            if (format == "W3Cex")
                lines.Add("#Fields: date time c-ip cs-method cs-uri-stem cs-uri-query sc-status sc-bytes cs(User-Agent)");
            foreach (string[] r in Requests)
            {
                if (format == "W3Cex")
                    lines.Add(string.Format("2020-03-14 {0} {1} GET {2} - {3} {4} Mozilla/5.0+(X11)", r));
                else if (format == "IIS")
                    lines.Add(string.Format("{1}, -, 3/14/20, {0}, W3SVC1, WEB1, 10.0.0.1, 15, -, {4}, {3}, 0, GET, {2}, -,", r));
                else
                    lines.Add(string.Format("{1} - - [14/Mar/2020:{0} +0000] \"GET {2} HTTP/1.1\" {3} {4}", r)
                        + (format == "ApacheNCSAEx" ? " \"-\" \"Mozilla/5.0 (X11)\"" : ""));
            }
            lines.Add("not a record");
            return string.Join("\n", lines) + "\n";
        }

        private static SiteSettings Site(string format)
        {
            // A new Guid per call gives each site folders that no other run or test can see.
            string root = Path.Combine(Path.GetTempPath(), "ssimport_" + Guid.NewGuid().ToString("N"));
            string logs = Path.Combine(root, "logs");
            Directory.CreateDirectory(logs);
            var site = new SiteSettings();
            // The site as the web UI sends it: id, format, data folder, log folder and wildcard, page extensions.
            site.ParseExt(string.Join(",", "1", Interlocked.Increment(ref nextSiteID).ToString(), "0", "0", format, "", "example.com",
                root, logs, "*.log", "", "", "", "", "0", "", "", "", "7", "-1", "", "", ".htm;.aspx"));
            return site;
        }

        /// <summary>
        /// 600 rounds of 100 ms wait about a minute; the assertion fails the test when the task has
        /// not finished, rather than letting it read half-written stats.
        /// </summary>
        private static void Run(TaskThread task)
        {
            task.StartProcessing();
            for (int i = 0; i < 600 && !task.IsDone; i++)
                Thread.Sleep(100);
            Assert.True(task.IsDone);
        }

        /// <summary>
        /// Each record becomes "value hits/views/sessions/bandwidth", for example "/index.htm
        /// 2/2/2/2000" for two hits, two views, two sessions and 2000 bytes. Sorting makes the
        /// result independent of the lookup's order.
        /// </summary>
        private static string[] UriStats(SiteSettings site, DateTime day)
        {
            var stats = new URIStatsItem(site);
            stats.Load(day);
            return stats.WrapperLookup.Values.Cast<TextStatsItemRecord>()
                .Select(r => string.Format("{0} {1}/{2}/{3}/{4}", r.Value, r.Hits, r.PageViews, r.Sessions, r.Bandwidth))
                .OrderBy(s => s).ToArray();
        }

        /// <summary>
        /// The second argument is the name DetectType must return for a line of that format: the
        /// plain NCSA line is detected as "CLF", and the line extended with referrer and agent as
        /// "NCSA".
        /// </summary>
        [Theory]
        [InlineData("W3Cex", "W3Cex")]
        [InlineData("IIS", "IIS")]
        [InlineData("NCSA", "CLF")]
        [InlineData("ApacheNCSAEx", "NCSA")]
        public void Gather_ImportsLogIntoRequestsLookupsSessionsAndDailyStats(string format, string detected)
        {
            var site = Site(format);
            string log = Log(format);
            // The name matches the site's "*.log" wildcard, and the import history is keyed by it
            // further down.
            File.WriteAllText(Path.Combine(site.LogFilePath, "in200314.log"), log);
            Assert.Equal(detected, LogFile.DetectType(log.Split('\n')[format == "W3Cex" ? 0 : 1]));

            Run(new TaskThread_Gather(site));

            var lookups = new LookupSupport(site);
            var requests = new SmarterLogFile(site, lookups, site.FullSmarterLogPath);
            requests.Open(Day, FileAccess.Read);
            var read = new List<string>();
            // Read returns null at the end of the day's stored requests; the assertion below
            // expects the five requests in log order with their fields intact and no entry for the
            // bad line.
            for (LogFileEntry e = requests.Read(); e != null; e = requests.Read())
                read.Add(string.Format("{0:HH:mm:ss} {1} {2} {3} {4}", e.LogTime, e.ClientIP, e.URIStem, e.ProtocolStatus, e.BytesSent));
            requests.Close();
            Assert.Equal(Requests.Select(r => string.Join(" ", r)), read);

            // The day is set before the lookups are queried. Four distinct ids above zero mean
            // that each stem was stored once under its own id.
            lookups.Day = Day;
            Assert.Equal(4, new[] { "/index.htm", "/logo.gif", "/about.htm", "/missing.htm" }.Select(lookups.URIStems.GetIndexNoAdd).Distinct().Count(id => id > 0));
            if (format == "ApacheNCSAEx")
                Assert.True(lookups.UserAgents.GetIndexNoAdd("Mozilla/5.0 (X11)") > 0);
            lookups.Dispose();

            var sessions = new SessionFileReader();
            sessions.Load(Day, site);
            // The first visitor's path holds all three of its requests, the image included; the
            // second visitor's path holds only /index.htm, with the 404 left out.
            Assert.Equal(new[] { 1, 3 }, sessions.AllSessionValues.Select(s => s.URIStemPath.Count).OrderBy(n => n));

            var activity = new ActivityStatsItem(site);
            activity.Load(Day);
            int hits = 0, views = 0, visits = 0;
            // Sums the 24 hourly slots of the log's day.
            for (int h = 0; h < 24; h++)
            {
                hits += activity.record.HourlyHits[Day.Day - 1, h];
                views += activity.record.HourlyPageViews[Day.Day - 1, h];
                visits += activity.record.HourlySessions[Day.Day - 1, h];
            }
            // Worked: 4 hits are the five requests minus the 404; 3 views are the .htm requests
            // with status 200 (index twice, about once), because .gif is not in the page
            // extensions; 2 visits, one per client.
            Assert.Equal(new[] { 4, 3, 2 }, new[] { hits, views, visits });
            // /logo.gif has a hit but no view, since it is not a page; /missing.htm has no entry
            // at all.
            Assert.Equal(new[] { "/about.htm 1/1/1/2000", "/index.htm 2/2/2/2000", "/logo.gif 1/0/1/500" },
                UriStats(site, Day));
            var entryPages = new EntryPagesStatsItem(site);
            entryPages.Load(Day);
            // Both visits entered the site at /index.htm.
            Assert.Equal(2, ((TextStatsItemRecord)entryPages.WrapperLookup["/index.htm"]).Sessions);

            var history = new SiteHistory(site.SiteID, site.FullSmarterLogPath, false);
            history.Load();
            var entry = (SiteHistoryEntry)history.Entries["in200314.log"];
            // The five requests count as parsed; the trailing "not a record" line counts as
            // skipped.
            Assert.Equal(new[] { 5, 1 }, new[] { entry.LinesParsed, entry.LinesSkipped });
        }
        /// <summary>
        /// The first gather sees one line at 23:55; the second sees two lines appended for the next
        /// day, at 00:05 and 01:00.
        /// </summary>
        [Fact]
        public void Gather_ResumesFromSavedPositionAndCarriesVisitsOverMidnight()
        {
            var site = Site("W3Cex");
            string file = Path.Combine(site.LogFilePath, "ex200314.log");
            // This header has no method or bytes field, so every bandwidth below is 0, as in
            // "/index.htm 1/1/1/0".
            File.WriteAllText(file, "#Fields: date time c-ip cs-uri-stem sc-status\n2020-03-14 23:55:00 192.168.1.10 /index.htm 200\n");
            Run(new TaskThread_Gather(site));
            // The lines added later are read from the saved position. The visit goes on past midnight
            // under its id; a gap longer than the session timeout starts another visit.
            File.AppendAllText(file, "2020-03-15 00:05:00 192.168.1.10 /about.htm 200\n2020-03-15 01:00:00 192.168.1.10 /index.htm 200\n");
            // The second gather runs on the same site and data folder, so it uses the position
            // that the first one saved.
            Run(new TaskThread_Gather(site));

            var first = new SessionFileReader();
            first.Load(Day, site);
            var second = new SessionFileReader();
            second.Load(Day.AddDays(1), site);
            // Single also asserts that the log's day holds exactly one visit.
            SessionItemRecord visit = first.AllSessionValues.Single();
            Assert.Equal(2, second.AllSessionValues.Count);
            // The visit carried over midnight holds two stems on the next day, the /index.htm from
            // before midnight and the /about.htm after it; the 01:00 request is the other visit on
            // that day.
            Assert.Equal(2, second.GetSession(visit.SessionID).URIStemPath.Count);

            // Each visit is counted once, on the day it began.
            foreach (DateTime day in new[] { Day, Day.AddDays(1) })
            {
                var entryPages = new EntryPagesStatsItem(site);
                entryPages.Load(day);
                // On the log's day the one entry is the 23:55 /index.htm; on the next day it is
                // the 01:00 /index.htm, since the carried visit does not enter again.
                Assert.Equal(1, ((TextStatsItemRecord)entryPages.WrapperLookup["/index.htm"]).Sessions);
                Assert.Single(entryPages.WrapperLookup);
            }
            Assert.Equal(new[] { "/index.htm 1/1/1/0" }, UriStats(site, Day));
            // On the next day /about.htm belongs to the carried visit and /index.htm to the new
            // one.
            Assert.Equal(new[] { "/about.htm 1/1/1/0", "/index.htm 1/1/1/0" }, UriStats(site, Day.AddDays(1)));
        }

        /// <summary>
        /// The stats after a first import are the baseline that reprocessing and reimporting must
        /// reproduce exactly.
        /// </summary>
        [Fact]
        public void ReprocessAndReimport_RebuildTheSameStats()
        {
            var site = Site("W3Cex");
            File.WriteAllText(Path.Combine(site.LogFilePath, "ex200314.log"), Log("W3Cex"));
            Run(new TaskThread_Gather(site));
            string[] imported = UriStats(site, Day);

            try
            {
                // Reprocessing erases the stats and queues its second phase, which rebuilds them
                // from the stored requests and sessions.
                int queued = ServiceWorker.tasks.Count;
                // The second argument selects the phase.
                Run(new TaskThread_CalculateStats(site, 1));
                // No .stat file may remain anywhere under the site's data folder.
                Assert.Empty(Directory.GetFiles(site.FullSmarterLogPath, "*.stat", SearchOption.AllDirectories));
                Assert.Equal(queued + 1, ServiceWorker.tasks.Count);
                // Phase 2 is run here directly rather than waited for in the queue; the queued
                // copy is dropped in the finally block.
                Run(new TaskThread_CalculateStats(site, 2));
                Assert.Equal(imported, UriStats(site, Day));
                var entryPages = new EntryPagesStatsItem(site);
                entryPages.Load(Day);
                Assert.Equal(2, ((TextStatsItemRecord)entryPages.WrapperLookup["/index.htm"]).Sessions);

                // Reimporting erases the site's data; the logs are then read again from the start.
                Run(new TaskThread_ReImport(site));
                // Reimporting removes the whole data folder, not only the stats.
                Assert.False(Directory.Exists(site.FullSmarterLogPath));
                Run(new TaskThread_Gather(site));
                Assert.Equal(imported, UriStats(site, Day));
            }
            finally
            {
                // The tasks the site queued do not run after the test.
                ServiceWorker.tasks.StopProcessingSite(site.SiteID);
            }
        }
    }
}
