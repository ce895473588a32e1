/*
 * Drives the web UI's admin pages over HTTP, signed in as the system administrator for each test.
 * The constructor logs in on an HttpClient that keeps cookies. Each test seeds configuration
 * through _web.WithConfig, fetches pages or posts forms back through PostBack, checks the HTML for
 * bracketed resource keys or values, and reads the stored settings back. Form fields follow the
 * WebForms convention: __EVENTTARGET names the control that raised the postback, and
 * __EVENTARGUMENT names the button chosen when a menu raised it. Sites and servers a test adds to
 * the configuration are removed again by that same test.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using RalveLia.Config;
using SStatSvc.Config;
using SStatSvc.Control;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// The C# web UI's admin pages over HTTP, signed in as the system administrator (admin/admin),
    /// with the statistics service of this process as server 1.
    /// </summary>
    [Collection("WebServer")]
    public class AdminPagesTests
    {
        /// <summary>
        /// Shared fixture of the "WebServer" collection; it supplies the base address, the web root
        /// path, WithConfig and the web-service Call used below.
        /// </summary>
        private readonly WebRootFixture _web;
        /// <summary>
        /// Each instance has its own client, so the login's session cookie is kept separate from
        /// the clients of other test classes.
        /// </summary>
        private readonly HttpClient _client;

        /// <summary>
        /// xUnit builds a new instance for each test, so every test starts with a fresh client and
        /// a fresh login.
        /// </summary>
        public AdminPagesTests(WebRootFixture web)
        {
            _web = web;
            // The CookieContainer carries the session cookie from the login to every later
            // request, and the three-minute timeout replaces HttpClient's default of 100 seconds.
            _client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { BaseAddress = web.Client.BaseAddress, Timeout = TimeSpan.FromMinutes(3) };
            // A constructor cannot await, so the login is waited on; if the login fails, Wait
            // throws and the test fails before it runs.
            PostBack("Login.aspx", "txtUsername=admin", "txtPassword=admin", "btnLogin=x").Wait();
        }

        /// <summary>
        /// Posts the page's form back with the given fields (matched by the end of their names).
        /// </summary>
        private Task<string> PostBack(string url, params string[] fields) => PostBack(_client, url, fields);

        /// <summary>
        /// Shared with AdminPopupsTests, which passes its own client; the body comes back as text,
        /// and the HTTP status is not checked.
        /// </summary>
        internal static async Task<string> PostBack(HttpClient client, string url, params string[] fields)
        {
            return await (await WebUiStartTests.Site.PostBack(client, url, fields)).Content.ReadAsStringAsync();
        }

        /// <summary>
        /// Saves a site together with its site settings on server 1, the service of this process;
        /// every caller runs it inside _web.WithConfig.
        /// </summary>
        private static void AddSite(int id, string name)
        {
            new ConfigSite { ID = id, Name = name, ServerID = 1 }.Save();
            new ConfigSiteSettings { SiteID = id, ServerID = 1 }.Save();
        }

        [Fact]
        public async Task SitesAreListedSearchedAndOpened()
        {
            // Two sites, so the search below can show one of them and hide the other.
            _web.WithConfig(() => { AddSite(71, "alpha.example"); AddSite(72, "beta.example"); });

            string list = await _client.GetStringAsync("Admin/frmSites.aspx");
            Assert.Contains("alpha.example", list);
            Assert.Contains("beta.example", list);

            // The filter is typed into FilterBox and the search bar's Go button is named as the
            // event source; only the matching site may come back.
            string found = await PostBack("Admin/frmSites.aspx", "FilterBox=beta", "__EVENTTARGET=ctl00$SPH$searchBar$btnGo");
            Assert.Contains("beta.example", found);
            Assert.DoesNotContain("alpha.example", found);
            // Clears the filter again; the page this returns is not checked.
            await PostBack("Admin/frmSites.aspx", "__EVENTTARGET=ctl00$SPH$searchBar$btnClear");

            Assert.Contains("[@Site]", await _client.GetStringAsync("Admin/frmSiteDetails.aspx?SiteID=72"));
            // Calls the page method UpdateData as JSON, the way the page's own script would; the
            // answer must contain a LogSummary property.
            HttpResponseMessage details = await _client.PostAsync("Admin/frmSiteDetails.aspx/UpdateData", new StringContent("{\"siteId\":72}", Encoding.UTF8, "application/json"));
            Assert.Contains("\"LogSummary\"", await details.Content.ReadAsStringAsync());
            // The free edition's one site: no site is left for the web services' tests to add theirs.
            _web.WithConfig(() => { ConfigSite.Delete(71); ConfigSite.Delete(72); });
        }

        [Fact]
        public async Task GlobalSmtpSettingsAreSaved()
        {
            // The address field and the server field are posted together with the Save button; the
            // page must then report that the settings were saved.
            string saved = await PostBack("Admin/frmEmailReportSettings.aspx", "txtFromAddress_SettingText=stats@example.com", "txtSMTPServer_SettingText=127.0.0.1", "__EVENTTARGET=ctl00$MPH$btnSave");
            Assert.Contains("[@SettingsSaved]", saved);
            // Checks that the saved values reached the application's configuration, not only the
            // page's answer.
            _web.WithConfig(() =>
            {
                Assert.Equal("127.0.0.1", AppConfigFile.Settings.DefaultSMTPServer);
                Assert.Equal("stats@example.com", AppConfigFile.Settings.FromEmailAddress);
            });
        }

        [Fact]
        public async Task LicenceManagerShowsFreeEditionAndActivationRefusesAForeignKey()
        {
            // Free edition: the licence page names the free product, and a key of the wrong kind
            // is refused by the activation popup's Next button.
            Assert.Contains("[@ProductName_Free]", await _client.GetStringAsync("Admin/frmLicenseManager.aspx"));
            string refused = await PostBack("Admin/Popups/frmActivate.aspx", "txtLicenseKey_SettingText=ABCD-1234", "__EVENTTARGET=ctl00$MPH$btnNext");
            Assert.Contains("[Errors.Activation_InvalidLicenseKey]", refused);
        }

        [Fact]
        public async Task DefaultSiteSettingsAndExtensionSettingsAreSaved()
        {
            // Two pages are saved one after the other, and each must report the save before the
            // stored values are compared.
            string saved = await PostBack("Admin/frmDefaultSiteSettings.aspx", "txtDefaultSmarterLogDirText_SettingText=/tmp/smarterlogs", "txtDefaultDocuments_SettingText=index.html", "__EVENTTARGET=ctl00$MPH$btnSave");
            Assert.Contains("[@SettingsSaved]", saved);
            saved = await PostBack("Admin/frmExtensionSettings.aspx", "txtImages_SettingText=png,webp", "__EVENTTARGET=ctl00$MPH$btnSave");
            Assert.Contains("[@SettingsSaved]", saved);
            _web.WithConfig(() =>
            {
                Assert.Equal("/tmp/smarterlogs", AppConfigFile.Settings.DefaultSmarterLogDir);
                Assert.Equal("index.html", AppConfigFile.Settings.DefaultDocument);
                // The posted "png,webp" is stored as ".PNG", ".WEBP": each entry is upper-cased,
                // given a leading dot and kept in the posted order.
                Assert.Equal(new[] { ".PNG", ".WEBP" }, AppConfigFile.Settings.ImageExtensions.Cast<string>().ToArray());
            });
        }

        [Fact]
        public async Task SiteDiagnosticsOpenAndAMoveFromThisMachineIsRefused()
        {
            // Site 73 lives on server 1, this machine, so the move page refuses it with the
            // localhost error key.
            _web.WithConfig(() => AddSite(73, "gamma.example"));
            Assert.Contains("gamma.example", await _client.GetStringAsync("Admin/frmDiagnostics.aspx?SiteID=73"));
            Assert.Contains("[Admin.frmMoveSite_Error_CannotMoveSiteToOrFromLocalhost]", await _client.GetStringAsync("Admin/frmMoveSite.aspx?SiteID=73"));
            _web.WithConfig(() => ConfigSite.Delete(73));
        }

        [Fact]
        public async Task ServersAreListedWithTheirStatus()
        {
            // "Local" is server 1's name, as the server-change popup's option list also shows; it
            // must appear on the page for all servers and on server 1's own page.
            Assert.Contains("Local", await _client.GetStringAsync("Admin/frmAllServiceStatus.aspx"));
            Assert.Contains("Local", await _client.GetStringAsync("Admin/frmServerStatus.aspx?ServerID=1"));
        }

        [Fact]
        public async Task SitesAreDeletedWithAndWithoutTheirFiles()
        {
            _web.WithConfig(() => { AddSite(74, "delta.example"); AddSite(75, "epsilon.example"); });
            // Site 74 is deleted with its logs checked and site 75 without; in both cases the site
            // must be gone from the configuration.
            await PostBack("Admin/Popups/frmSitesDeleteLogs.aspx?SiteID=74", "chkRemoveLogs_SettingCheck=on", "__EVENTTARGET=ctl00$MPH$btnOk");
            await PostBack("Admin/Popups/frmSitesDeleteLogs.aspx?SiteID=75", "__EVENTTARGET=ctl00$MPH$btnOk");
            _web.WithConfig(() => Assert.DoesNotContain(ConfigSite.GetAll(), s => s.ID == 74 || s.ID == 75));
        }

        [Fact]
        public async Task ServerIsEditedDefaultsArePropagatedAndASpareServerIsDeleted()
        {
            // The free edition names no new server: its name and address are not editable.
            Assert.DoesNotContain("txtServerName_SettingText", await _client.GetStringAsync("Admin/frmServer.aspx"));

            // The save is raised through the menu: __EVENTTARGET is the menu and __EVENTARGUMENT
            // its Save button. The value is then read straight from the in-process service's
            // ServerSettings.
            await PostBack("Admin/frmServer.aspx?ServerId=1", "txtSessionTimeout_SettingText=45", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave");
            Assert.Equal(45, SStatSvc.Config.ServerSettings.Settings.DefaultSessionTimeout);
            // Propagating with only the session timeout checked pushes the defaults' value onto
            // the server: the 45 just saved becomes 30.
            string saved = await PostBack("Admin/Defaults/frmServerPropagation.aspx", "chkSessionTimeout_SettingCheck=on", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave");
            Assert.Contains("[@SettingsSaved]", saved);
            Assert.Equal(30, SStatSvc.Config.ServerSettings.Settings.DefaultSessionTimeout);

            // The server preset pushes the row sleep time of the defaults (0) with the other tuning values.
            string settings = File.ReadAllText(SStatSvc.Config.ServerSettings.MainFileName);
            try
            {
                // WorkerSleepTime is set to 1 and saved first; otherwise the preset's 0 could not
                // be told apart from the value already there.
                SStatSvc.Config.ServerSettings.Settings.WorkerSleepTime = 1;
                SStatSvc.Config.ServerSettings.Settings.Save();
                await PostBack("Admin/Defaults/frmServerPropagation.aspx", "chkServerPreset_SettingCheck=on", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave");
                Assert.Equal(0, SStatSvc.Config.ServerSettings.Settings.WorkerSleepTime);
            }
            finally
            {
                // Runs even when an assertion fails: the file is written back first, and then
                // ServerSettings.AssertLoaded is called.
                File.WriteAllText(SStatSvc.Config.ServerSettings.MainFileName, settings);
                SStatSvc.Config.ServerSettings.AssertLoaded();
            }

            // Server 9 is a spare server with no sites; the delete page's OK button must remove
            // it.
            _web.WithConfig(() => new ConfigServer { ID = 9, Name = "Spare", IP = "127.0.0.9" }.Save());
            await PostBack("Admin/frmDeleteServer.aspx?ServerID=9", "__EVENTTARGET=ctl00$MPH$OKButton");
            _web.WithConfig(() => Assert.Null(ConfigServer.GetOne(9)));
        }

        [Fact]
        public async Task SkinsPageListsTheSkinFolders()
        {
            // A skin is a folder of App_Themes with a Skin.xml; adding one would restart the application, so the list is read as it is.
            string skins = await _client.GetStringAsync("Admin/frmSkins.aspx");
            // The page must render its skin-name column header and list the skin folder
            // HoverGridSkins.
            Assert.Contains("[Admin.frmSkins_SkinName]", skins);
            Assert.Contains("HoverGridSkins", skins);
        }

        [Fact]
        public async Task ReprocessingIsSetForAServersSitesAndCancelled()
        {
            // Server 8 with its own site 76; this keeps the reprocessing below away from server
            // 1's sites.
            _web.WithConfig(() => { new ConfigServer { ID = 8, Name = "Other", IP = "127.0.0.8" }.Save(); new ConfigSite { ID = 76, Name = "zeta.example", ServerID = 8 }.Save(); new ConfigSiteSettings { SiteID = 76, ServerID = 8 }.Save(); });
            try
            {
                // Confirmed without a server, the page stays.
                Assert.Equal(HttpStatusCode.OK, (await WebUiStartTests.Site.PostBack(_client, "Admin/frmReprocessServer.aspx", "__EVENTTARGET=ctl00$MPH$OKButton")).StatusCode);
                // With ServerID=8, confirming marks each site of server 8 for reprocessing, and
                // site 76 must show "reprocessing".
                await PostBack("Admin/frmReprocessServer.aspx?ServerID=8", "__EVENTTARGET=ctl00$MPH$OKButton");
                _web.WithConfig(() => Assert.Equal("reprocessing", ConfigSiteSettings.GetOne(76).CurrentAction));
                // Cancelling the reprocessing leaves the site "paused", not back at its earlier
                // action.
                await PostBack("Admin/Popups/frmCancelReprocessLogs.aspx?SiteID=76", "__EVENTTARGET=ctl00$MPH$btnOk");
                _web.WithConfig(() => Assert.Equal("paused", ConfigSiteSettings.GetOne(76).CurrentAction));
                // The status page of a site whose server is gone says so, on a postback too.
                _web.WithConfig(() => ConfigServer.Delete(8));
                // The postback is raised from the status page's image button, so the server-IP
                // error must also show on a postback and not only on the first load.
                Assert.Contains("Error_FailedToGetServerIP", await PostBack("Admin/frmSiteStatus.aspx?SiteID=76", "__EVENTTARGET=ctl00$MPH$Skintextimagebutton1"));
            }
            finally
            {
                // Deletes server 8 again in case the test stopped before it was deleted above.
                _web.WithConfig(() => { ConfigSite.Delete(76); ConfigServer.Delete(8); });
            }
        }

        [Fact]
        public async Task RawWebLogLinesOfTheDayAreListedAndDownloaded()
        {
            // Lines of the general log, written as the web application writes them.
            RalveLia.Config.Utility.Logging.Log.Folder = Path.Combine(_web.Root, "App_Data", "Logs");
            RalveLia.Config.Utility.Logging.Log.SSWeb.Add("sent report alpha");
            RalveLia.Config.Utility.Logging.Log.SSWeb.Add("sent report beta");
            RalveLia.Config.Utility.Logging.Log.SSWeb.Flush();
            RalveLia.Config.Utility.Logging.Log.Folder = null;
            // Both the search and the download are raised from this menu, told apart by their
            // __EVENTARGUMENT.
            const string menu = "__EVENTTARGET=ctl00$MPH$menuItems";
            string found = await PostBack("Admin/frmViewLogs.aspx", "txtSearchString_SettingText=alpha", menu, "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSearch");
            // Only the alpha line matches the search; the "]" before the message shows it was
            // found as a whole log line.
            Assert.Contains("] sent report alpha", found);
            Assert.DoesNotContain("sent report beta", found);

            // Taken as an HttpResponseMessage, because the string PostBack would decode the binary
            // zip as text.
            HttpResponseMessage zip = await WebUiStartTests.Site.PostBack(_client, "Admin/frmViewLogs.aspx", menu, "__EVENTARGUMENT=ctl00$MPH$menuItems$btnDownload");
            // The end-of-central-directory record is 22 bytes long when it has no archive comment,
            // so its signature sits 22 bytes from the end only if no page markup follows the zip.
            byte[] bytes = await zip.Content.ReadAsByteArrayAsync();
            // The zip alone: its end record ends the download.
            Assert.Equal(0x06054b50, BitConverter.ToInt32(bytes, bytes.Length - 22));
            // The download holds the whole log file, so the beta line is in sslog.log even though
            // the search above left it out.
            using (var archive = new ICSharpCode.SharpZipLib.Zip.ZipFile(new MemoryStream(bytes)))
                Assert.Contains("sent report beta", new StreamReader(archive.GetInputStream(archive.GetEntry("sslog.log"))).ReadToEnd());
        }

        [Fact]
        public async Task AboutAndCheckupPagesRender()
        {
            // Each of the three pages must render; the checkup page is reached under both
            // About/checkup.aspx and frmCheckUp.aspx.
            Assert.Contains("[@ProductName_Short]", await _client.GetStringAsync("Common/Modals/frmAbout.aspx"));
            Assert.Contains("Version Checks", await _client.GetStringAsync("About/checkup.aspx"));
            Assert.Contains("Version Checks", await _client.GetStringAsync("frmCheckUp.aspx"));
        }

        [Fact]
        public async Task SiteStatusAndLogsImportedListTheLogTheServiceImported()
        {
            // Logs and site data outside the web root: no file change there for the web application to see.
            string logs = Path.Combine(Path.GetTempPath(), "sslogs77-" + Guid.NewGuid().ToString("N"));
            // A unique temporary folder per run keeps runs from sharing log files.
            Directory.CreateDirectory(logs);
            // A W3C extended log with a header and two good data rows; the status page below must
            // count 2 good rows and 0 bad.
            File.WriteAllText(Path.Combine(logs, "ex200315.log"), "#Fields: date time c-ip cs-method cs-uri-stem cs-uri-query sc-status sc-bytes cs(User-Agent)\n" +
                "2020-03-15 10:00:00 192.168.1.10 GET /index.htm - 200 1000 Mozilla/5.0\n2020-03-15 10:00:05 192.168.1.10 GET /about.htm - 200 500 Mozilla/5.0\n");
            _web.WithConfig(() => AddSite(77, "status.example"));
            try
            {
                // Saving the site's log folder sends the site to the service, which imports its log.
                _web.Call("SiteAdmin", "UpdateSite2", "authUserName", "admin", "authPassword", "admin", "SiteID", "77", "DomainName", "status.example", "LogDirectory", logs,
                    "LogFormat", "W3Cex", "LogWildcard", "*.log", "LogDaysBeforeDelete", "-1", "SmarterLogDirectory", Path.Combine(logs, "data"),
                    "SmarterLogMonthsBeforeDelete", "-1", "ExportPath", "", "ExportPathURL", "", "TimeZoneIndex", "-1");
                // The site's settings are taken from the service's list, where UpdateSite2 has
                // just placed them; First throws if the site never arrived.
                var gather = new SStatSvc.Control.TaskThread_Gather(SStatSvc.Control.ServiceWorker.AllSiteSettings.First(x => x.SiteID == 77));
                gather.StartProcessing();
                // Polls for up to 600 × 100 ms = 60 s; if the import is not done by then the loop
                // just ends, and the assertions below fail instead.
                for (int i = 0; i < 600 && !gather.IsDone; i++)
                    System.Threading.Thread.Sleep(100);

                // The status page's import history: file, time, good and bad rows.
                string status = await _client.GetStringAsync("Admin/frmSiteStatus.aspx?SiteID=77");
                Assert.Contains("status.example", status);
                // One row of the import history: the file name, any time, then 2 good rows and 0
                // bad rows, in that order.
                Assert.Matches("ex200315\\.log</td><td>[^<]+</td><td>2</td><td>0</td>", status);
                Assert.Contains("ex200315.log", await _client.GetStringAsync("Admin/frmLogsImported.aspx?SiteID=77"));

                // The status page's pause button must leave the site's action at "paused".
                await PostBack("Admin/frmSiteStatus.aspx?SiteID=77", "__EVENTTARGET=ctl00$MPH$PauseSite");
                _web.WithConfig(() => Assert.Equal("paused", ConfigSiteSettings.GetOne(77).CurrentAction));
            }
            finally
            {
                // Removes the site and its data files through the web services, then the temporary
                // log folder.
                _web.Call("SiteAdmin", "DeleteSite", "authUserName", "admin", "authPassword", "admin", "SiteID", "77", "DeleteFiles", "true");
                Directory.Delete(logs, true);
            }
        }

        [Fact]
        public async Task FreeEditionAddsOnlyTheServiceOnThisMachine()
        {
            // The free edition's new server is this machine's service, read-only: a posted name and address are not taken.
            // The form as it comes (import window 00:00-23:59) passes its checks up to the address, which server 1 has.
            string refused = await PostBack("Admin/frmServer.aspx", "txtServerId_SettingText=2", "ctl00$MPH$txtServerName_SettingText=Second", "ctl00$MPH$txtServerIp_SettingText=127.0.0.2",
                "txtSessionTimeout_SettingText=30", "txtMaxSessions_SettingText=5000", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave");
            // The posted name and address are ignored and server 1's address is used instead, so
            // the save stops at the address check.
            Assert.Contains("[Admin.frmServer_Error_ServerIPAlreadyAssigned]", refused);
            // The refused save must not have created server 2.
            _web.WithConfig(() => Assert.Null(ConfigServer.GetOne(2)));
        }

        [Fact]
        public async Task AllServicesSettingsAreSaved()
        {
            // Remembered so the finally block can put the service's value back.
            int before = SStatSvc.Config.ServerSettings.Settings.LogReaderTimeSlice;
            try
            {
                // The field name carries the server ID and the setting name:
                // "txt:1:LogReaderTimeSlice" sets server 1's value. If that value was 10, 17 is
                // posted and must be read back.
                await PostBack("Admin/frmAllServiceSettings.aspx", "txt:1:LogReaderTimeSlice=" + (before + 7), "__EVENTTARGET=ctl00$MPH$SaveButton");
                Assert.Equal(before + 7, SStatSvc.Config.ServerSettings.Settings.LogReaderTimeSlice);
            }
            finally
            {
                SStatSvc.Config.ServerSettings.Settings.LogReaderTimeSlice = before;
                SStatSvc.Config.ServerSettings.Settings.Save();
            }
        }

        [Fact]
        public async Task SelfDiagnosticAndActivityStatsRender()
        {
            string checks = await _client.GetStringAsync("Admin/SelfDiagnostic.aspx");
            // The first check row must report Passed for the product version.
            Assert.Contains("<td class=\"success\">Passed</td><td>RalveLia Product Version", checks);
            Assert.Contains("/app_data/logs/ Folder Permissions Test", checks);
            // A report asked for without dates must still render the form with its start-date
            // field.
            Assert.Contains("calStartDate", await PostBack("Admin/frmActivityStats.aspx", "__EVENTTARGET=ctl00$MPH$btnGetReport"));
        }

        [Fact]
        public async Task ActivityStatsListTwoSitesOrderedAsChosen()
        {
            // Two sites of the service: one.example has the more hits, two.example the more bandwidth.
            string root = Path.Combine(Path.GetTempPath(), "ssactivity-" + Guid.NewGuid().ToString("N"));
            // The service's current site list; it is put back in the finally block.
            SiteSettings[] before = ServiceWorker.AllSiteSettings;
            SiteSettings[] sites = new[] { "one", "two" }.Select((name, i) =>
            {
                string logs = Path.Combine(root, name);
                Directory.CreateDirectory(logs);
                // Site one has three hits of 100 bytes on 2020-03-14, two of them .htm pages; site
                // two has one hit of 900 bytes on 2020-03-15. So one.example leads on hits and
                // two.example on bandwidth.
                File.WriteAllText(Path.Combine(logs, "ex200314.log"), "#Fields: date time c-ip cs-method cs-uri-stem sc-status sc-bytes\n" + (i == 0
                    ? "2020-03-14 10:00:00 192.168.1.10 GET /index.htm 200 100\n2020-03-14 10:00:05 192.168.1.10 GET /about.htm 200 100\n2020-03-14 10:00:09 192.168.1.10 GET /logo.gif 200 100\n"
                    : "2020-03-15 10:00:00 192.168.1.11 GET /index.htm 200 900\n"));
                var site = new SiteSettings();
                // The second field differs per site (9601, 9602); the domain and log folder come
                // from the site's name.
                site.ParseExt(string.Join(",", "1", (9601 + i).ToString(), "0", "0", "W3Cex", "", name + ".example", root, logs, "*.log", "", "", "", "", "0", "", "", "", "7", "-1", "", "", ".htm;.aspx"));
                // Each site's log is gathered in this process and polled for up to 60 s, as in the
                // status test above.
                var gather = new TaskThread_Gather(site);
                gather.StartProcessing();
                for (int n = 0; n < 600 && !gather.IsDone; n++)
                    System.Threading.Thread.Sleep(100);
                return site;
            }).ToArray();
            // The list is replaced, and later restored, under ServiceWorker.AllSiteSettingsLocker.
            lock (ServiceWorker.AllSiteSettingsLocker)
                ServiceWorker.AllSiteSettings = before.Concat(sites).ToArray();
            try
            {
                // The range 2020-03-14 to 2020-03-15 covers both logs.
                string[] dates = { "calStartDate=2020-03-14", "calEndDate=2020-03-15", "__EVENTTARGET=ctl00$MPH$btnGetReport" };
                // Default order puts one.example first: 3 hits, 2 matching the two .htm requests,
                // 1, 1, then 300 bytes (3 × 100). two.example follows with 1, 1, 1 and 900 bytes.
                Assert.Matches("<td>one.example</td><td>3</td><td>2</td><td>1</td><td>300</td></tr><tr><td>two.example</td><td>1</td><td>1</td><td>1</td><td>900</td>", await PostBack("Admin/frmActivityStats.aspx", dates));
                // Ordering by BandwidthBytes puts two.example (900 bytes) before one.example (300
                // bytes).
                Assert.Matches("two.example.*one.example", await PostBack("Admin/frmActivityStats.aspx", dates.Concat(new[] { "lstOrderBy=BandwidthBytes" }).ToArray()));
            }
            finally
            {
                lock (ServiceWorker.AllSiteSettingsLocker)
                    ServiceWorker.AllSiteSettings = before;
                // Deletes both sites' temporary log folders.
                Directory.Delete(root, true);
            }
        }

        [Fact]
        public async Task IisImportFindsNoIisSitesHere()
        {
            // The service has no IIS to read on Linux: the import lists no sites and asks for one.
            string next = await PostBack("Admin/frmIISImport.aspx", "__EVENTTARGET=ctl00$MPH$SelectSitesNext");
            // Next with no site chosen must ask for a site.
            Assert.Contains("[Admin.frmIISImport_ErrorChooseASite]", next);
            // The site list popup must render an empty select element.
            Assert.Matches("<select name=\"ctl00\\$MPH\\$iisSiteListBox\"[^>]*>\\s*</select>", await _client.GetStringAsync("Admin/frmPopupIISSiteList.aspx"));
        }
    }
}
