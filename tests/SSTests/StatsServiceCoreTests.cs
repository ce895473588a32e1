/*
 * Starts the statistics service inside this process, talks to it over .NET remoting on a local TCP
 * endpoint, and stops it in each test's finally block. StartService clears the service key and
 * deletes SiteList.dat so no sites from an earlier run load, then polls until SSCollect reports
 * started. StopService turns off the settings-file watcher and keeps stopping until five quiet
 * seconds pass. Sites are pushed as text lines built by Site, with Key as the connection key.
 * Results come back through the site list, query and task interfaces.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;
using Newtonsoft.Json;
using RalveLia.Config;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.Interfaces;
using RalveLia.Config.Remoting.POCO;
using SStatSvc;
using SStatSvc.Config;
using SStatSvc.Control;
using SStatSvc.Utility;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// Test classes in the same xUnit collection don't run in parallel, so only one of them drives
    /// the service at a time.
    /// </summary>
    [Collection("StatsService")]
    public class StatsServiceCoreTests
    {
        /// <summary>
        /// Connection key passed on site list calls; a call with a different key fails with Not
        /// Authorized.
        /// </summary>
        private const string Key = "core-tests-key";
        /// <summary>
        /// Server defaults line sent with each site update; its htm,html field becomes each site's
        /// ExtensionPages.
        /// </summary>
        private const string Defaults = "OK: 12|500|smtp|htm,html|asp|zip|pdf|exe|gif|7|24|";

        private static T Remote<T>(string name)
        {
            // Returns a proxy to the object published under name on the local remoting endpoint;
            // nothing is sent until a member is called.
            return (T)Activator.GetObject(typeof(T), "tcp://127.0.0.1:50003/" + name);
        }

        private static string Site(int id, string action, string dir)
        {
            // Builds one comma-separated site line with the action as the last field, for example
            // Site(2, "paused", dir) gives
            // 1,2,0,0,W3C,,site2.example,dir,dir/logs2,*.log,,,paused.
            return string.Format("1,{0},0,0,W3C,,site{0}.example,{1},{2},*.log,,,{3}", id, dir, Path.Combine(dir, "logs" + id), action);
        }

        /// <summary>
        /// Starts the service as SSCollect.OnStart does, on ServerSettings.xml without a connection key.
        /// </summary>
        private static void StartService()
        {
            ServerSettings.AssertLoaded();
            // ServiceKey is blanked and saved to ServerSettings.xml before the service reads it.
            ServerSettings.Settings.ServiceKey = "";
            ServerSettings.Settings.Save();
            // Deleting SiteList.dat keeps sites from earlier tests from loading at start.
            File.Delete(Path.Combine(Constants.AssemblyDirectory, "SiteList.dat"));
            ServiceWorker.StartService();
            // Waits up to 200 × 50 ms, ten seconds, for the start.
            for (int i = 0; i < 200 && !SSCollect.Started; i++)
                Thread.Sleep(50);
            Assert.True(SSCollect.Started);
            // RemotingStarted stays false when the TCP port could not be taken, as the message
            // says.
            Assert.True(ServiceWorker.RemotingStarted, "tcp port 50003 is taken by another process");
        }

        /// <summary>
        /// Stops the service until it stays stopped for five seconds: each event of the watcher of ServerSettings.xml
        /// begins a restart half a second later, and a restart still pending starts the service again.
        /// </summary>
        internal static void StopService()
        {
            // quiet counts 250 ms sleeps with no watcher present, and 20 of them make five
            // seconds. When a restart has brought the watcher back, the service is stopped again
            // and quiet is set to -1, so the loop's increment restarts the count at 0.
            for (int quiet = 0; quiet < 20; quiet++)
            {
                if (ServiceWorker.ServerSettingsFSW != null)
                {
                    // Watcher events are switched off first so the stop below doesn't schedule
                    // another restart.
                    ServiceWorker.ServerSettingsFSW.EnableRaisingEvents = false;
                    ServiceWorker.StopService();
                    quiet = -1;
                }
                Thread.Sleep(250);
            }
            // One last stop after the quiet period.
            ServiceWorker.StopService();
        }

        [Fact]
        public void ServiceStartsAndAnswersOverRemoting()
        {
            StartService();
            try
            {
                Assert.True(File.Exists(Path.Combine(Constants.AssemblyDirectory, "ServerSettings.xml")));
                IServiceOperations ops = Remote<IServiceOperations>("ServiceOperations");
                Assert.True(ops.GetServerMetrics(Key).MrsAuthorizationCodeOk);
                Assert.Equal(ServerSettings.Settings.DefaultSessionTimeout, ops.GetServiceConfigurationInfo().DefaultSessionTimeout);

                // config_server is read through SSQuery and compared with the loaded
                // ServerSettings.
                DataTable config = Remote<IQuery>("SSQuery").ExecuteReturnDataTable("select * from config_server", new string[0]);
                Assert.Equal(ServerSettings.Settings.LogReaderThreads.ToString(), config.Rows[0]["LogReaderThreads"]);
                Assert.Contains("Googlebot", Remote<ISettingsController>("SettingsController").GetSpiderList());
            }
            finally
            {
                StopService();
            }
        }

        [Fact]
        public void TakesSitesAndReportsTheirStatus()
        {
            string dir = Path.Combine(Path.GetTempPath(), "sscore-" + Guid.NewGuid().ToString("N"));
            StartService();
            try
            {
                ISiteList sites = Remote<ISiteList>("SiteList");
                // Site 1 has no action and site 2 is paused; only site 1 gets SEO settings, and no
                // site tuning is sent.
                sites.FullSiteUpdate(Key, Defaults, "OK: " + Site(1, "", dir) + "|" + Site(2, "paused", dir),
                    new[] { new ConfigSeoSettings { siteId = 1, maxKeywords = 5 } }, new ConfigSiteTuning[0]);

                Assert.Equal(new[] { 1, 2 }, sites.QueryStatusForAllSites(Key).Select(s => s.SiteID));
                Assert.Equal("paused", sites.QueryStatusForSite(Key, 2).Status);
                // GetAllSiteStatuses maps the sites to InQueue and Paused, while
                // QueryStatusForSite above returns the raw action text.
                Assert.Equal(new[] { "InQueue", "Paused" }, Remote<IServiceOperations>("ServiceOperations").GetAllSiteStatuses().Select(s => s.Status));
                // The htm,html field of Defaults is split into dotted extensions.
                Assert.Equal(new[] { ".htm", ".html" }, ServiceWorker.AllSiteSettings[0].ExtensionPages);
                Assert.Equal(5, Remote<ISettingsController>("SettingsController").GetSeoSettings(1).maxKeywords);
                Assert.Contains("Not Authorized", Assert.ThrowsAny<Exception>(() => sites.QueryStatusForAllSites("other-key")).Message);

                // Unlike FullSiteUpdate, SiteUpdate merges: site 1 is absent from this list yet
                // stays, site 2's action is cleared, and site 3 is added as disabled.
                sites.SiteUpdate(Key, Defaults, "OK: " + Site(2, "", dir) + "|" + Site(3, "disabled", dir));
                Assert.Equal(new[] { 1, 2, 3 }, sites.QueryStatusForAllSites(Key).Select(s => s.SiteID));
                Assert.Equal("", sites.QueryStatusForSite(Key, 2).Status);
                Assert.Equal(StatusType.Disabled, ServiceWorker.AllSiteSettings[2].Status);
                // The merged list is written to SiteList.dat.
                Assert.Contains("site3.example", File.ReadAllText(Path.Combine(Constants.AssemblyDirectory, "SiteList.dat")));
            }
            finally
            {
                StopService();
                if (Directory.Exists(dir))
                    Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void AnswersAdminTablesAndQueryFunctionsByTicket()
        {
            string dir = Path.Combine(Path.GetTempPath(), "sscore-" + Guid.NewGuid().ToString("N"));
            StartService();
            try
            {
                Remote<ISiteList>("SiteList").FullSiteUpdate(Key, Defaults, "OK: " + Site(1, "paused", dir));
                ITask task = Remote<ITask>("SSQuery");
                // StartTask returns a ticket at once; the status text begins with true once the
                // task is done.
                string ticket = task.StartTask("select * from site_status");
                for (int i = 0; i < 100 && !task.GetTaskStatus(ticket).StartsWith("true"); i++)
                    Thread.Sleep(50);
                // A finished task reports true, 100 and Done, separated by bars.
                Assert.Equal("true|100|Done", task.GetTaskStatus(ticket));
                // site_status holds the paused site pushed above.
                Assert.Equal("Paused", task.GetTaskResults(ticket).Tables[0].Rows[0]["Status"]);

                IQuery query = Remote<IQuery>("SSQuery");
                Assert.Contains("/Activity/Totals", query.GetAvailableQueries());
                // Inputs cross remoting as JSON: one site and a two-day range grouped by day.
                string inputs = JsonConvert.SerializeObject(new QueryFunctionInputs { SiteID = 1, DateStart = new DateTime(2024, 3, 1), DateStop = new DateTime(2024, 3, 2), GroupBy = QueryGroupOptions.ByDay });
                string id = query.EnqueueQuery("/Activity/Totals", inputs);
                // GetQueryStatus returns JSON for a QueryResult; polling stops when Completed is
                // set, or after 100 tries.
                for (int i = 0; i < 100 && !JsonConvert.DeserializeObject<QueryResult>(query.GetQueryStatus(id)).Completed; i++)
                    Thread.Sleep(50);
                Assert.NotNull(JsonConvert.DeserializeObject<QueryResult>(query.GetQueryResults(id)).TableData);
                // Once its results are read, the id is no longer known, so a status call throws.
                Assert.ThrowsAny<Exception>(() => query.GetQueryStatus(id));
                // An unknown query path is refused when it is enqueued.
                Assert.ThrowsAny<Exception>(() => query.EnqueueQuery("/No/Such", inputs));
            }
            finally
            {
                StopService();
                if (Directory.Exists(dir))
                    Directory.Delete(dir, true);
            }
        }
    }
}
