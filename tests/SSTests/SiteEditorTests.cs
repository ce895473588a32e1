/*
 * Drives the admin site editor, the import rules pages and server admin pages over HTTP, signed in
 * as admin on a client of its own, with the statistics service running in this process. Most steps
 * load a page and post back from it with PostFrom, so the page's hidden state goes with the post;
 * the tests then read saved values through WithConfig or ServiceWorker. Popups change lists that
 * the parent page keeps under the UniqueID its Add postback hands on, and the parent's Save then
 * stores them. AddSite writes a site straight into the config. DeleteSite waits for the service's
 * running tasks before it deletes the site and its data folder.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using RalveLia.Config;
using RalveLia.Config.ImportFilters;
using SStatSvc.Control;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// The C# web UI's site editor and the admin pages it links to, over HTTP as the system
    /// administrator (admin/admin), with the statistics service of this process as server 1.
    /// </summary>
    [Collection("WebServer")]
    public class SiteEditorTests
    {
        private readonly WebRootFixture _web;
        private readonly HttpClient _client;

        public SiteEditorTests(WebRootFixture web)
        {
            _web = web;
            // A separate handler and CookieContainer keep this admin session apart from the
            // fixture client's; the long timeout covers slow saves.
            _client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { BaseAddress = web.Client.BaseAddress, Timeout = TimeSpan.FromMinutes(3) };
            // A constructor cannot await, so the sign-in blocks on Wait.
            PostBack("Login.aspx", "txtUsername=admin", "txtPassword=admin", "btnLogin=x").Wait();
        }

        /// <summary>
        /// Delegates to the shared admin helper, which returns the reply body.
        /// </summary>
        private Task<string> PostBack(string url, params string[] fields) => AdminPagesTests.PostBack(_client, url, fields);

        /// <summary>
        /// Posts the given page's form state plus the fields and returns the reply body, which the
        /// tests often use as the next page to post from.
        /// </summary>
        private async Task<string> PostFrom(string url, string page, params string[] fields) =>
            await (await WebUiStartTests.Site.PostFrom(_client, url, page, fields)).Content.ReadAsStringAsync();

        /// <summary>
        /// The page's text boxes and ticked boxes as a browser posts them, then the given fields.
        /// </summary>
        private static string[] AsShown(string page, params string[] fields) =>
            Regex.Matches(page, "<input ([^>]*)>").Cast<Match>().Select(m => m.Groups[1].Value)
                .Where(a => a.Contains("type=\"text\"") || a.Contains("type=\"checkbox\"") && a.Contains("checked=\"checked\""))
                .Select(a => Regex.Match(a, "name=\"([^\"]+)\"").Groups[1].Value + "=" + (a.Contains("type=\"text\"") ? WebUtility.HtmlDecode(Regex.Match(a, "value=\"([^\"]*)\"").Groups[1].Value) : "on"))
                .Concat(fields).ToArray();

        /// <summary>
        /// The key under which a page keeps the lists its popups change, as its Add hands it on.
        /// </summary>
        private static string UniqueID(string page) => Regex.Match(page, "UniqueID=([0-9a-f]+)").Groups[1].Value;

        /// <summary>
        /// A site with its owner, its data in a temporary folder
        /// </summary>
        private void AddSite(int id, string data)
        {
            // Saves the settings, the site and its owner directly into the config without going
            // through the editor. SmarterLogPath places the site's data in the given folder.
            _web.WithConfig(() =>
            {
                new ConfigSiteSettings { SiteID = id, ServerID = 1, SmarterLogPath = data }.Save();
                new ConfigSite { ID = id, Name = "site" + id + ".example", ServerID = 1 }.Save();
                new ConfigUser { SiteID = id, UserName = "owner", Password = "pw", IsSiteOwner = true }.Save();
            });
        }

        private void DeleteSite(int id, string data)
        {
            // After the tasks the service has begun are through (a delete in their midst stalls the service).
            for (int i = 0; i < 100 && ServiceWorker.tasks.Count > 0; i++)
                Thread.Sleep(100);
            // DeleteFiles is true, and the data folder is deleted here afterwards if it still
            // exists.
            _web.Call("SiteAdmin", "DeleteSite", "authUserName", "admin", "authPassword", "admin", "SiteID", id.ToString(), "DeleteFiles", "true");
            if (Directory.Exists(data))
                Directory.Delete(data, true);
        }

        [Fact]
        public async Task NewSiteIsMadeWithALogFolderThatTheServiceImportsAndIsEdited()
        {
            // Logs and site data outside the web root: no file change there for the web application to see.
            string logs = Path.Combine(Path.GetTempPath(), "sslogs78-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(logs);
            // A one-line W3C extended log whose name matches the *.log wildcard given to the
            // location popup.
            File.WriteAllText(Path.Combine(logs, "ex200316.log"), "#Fields: date time c-ip cs-method cs-uri-stem cs-uri-query sc-status sc-bytes cs(User-Agent)\n" +
                "2020-03-16 10:00:00 192.168.1.10 GET /index.htm - 200 1000 Mozilla/5.0\n");
            try
            {
                string editor = await _client.GetStringAsync("Admin/frmSite.aspx");
                // The Add Location postback returns the editor page whose UniqueID the popup
                // needs.
                editor = await PostFrom("Admin/frmSite.aspx", editor, "__EVENTTARGET=ctl00$MPH$menuLocations", "__EVENTARGUMENT=ctl00$MPH$menuLocations$btnAddLocation");
                // The log location popup adds the folder to the settings that the editor keeps in the session.
                await PostBack("Admin/Popups/frmLogLocation.aspx?lguid=&UniqueID=" + UniqueID(editor), "txtFolder=" + logs, "txtWildcard_SettingText=*.log", "__EVENTTARGET=ctl00$MPH$btnOk");
                // Posts from the page returned by Add, so the folder the popup added is saved with
                // site 78 together with its domain, data path and owner.
                await PostFrom("Admin/frmSite.aspx", editor, AsShown(editor, "txtSiteID_SettingText=78", "txtDomainName_SettingText=new.example", "txtSmarterLogPath_SettingText=" + Path.Combine(logs, "data"),
                    "txtUserName_SettingText=owner", "txtPassword_SettingText=pw", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave"));
                _web.WithConfig(() => Assert.True(ConfigUser.GetOne(78, "owner").IsSiteOwner));

                // The saved site went to the service, which imports its folder.
                var gather = new TaskThread_Gather(ServiceWorker.AllSiteSettings.First(x => x.SiteID == 78));
                // Runs the gather task directly, then polls IsDone every 100 ms up to 600 times,
                // about one minute.
                gather.StartProcessing();
                for (int i = 0; i < 600 && !gather.IsDone; i++)
                    Thread.Sleep(100);
                Assert.Contains("ex200316.log", await _client.GetStringAsync("Admin/frmLogsImported.aspx?SiteID=78"));

                editor = await _client.GetStringAsync("Admin/frmSite.aspx?SiteID=78");
                // A second save changes only the domain; the check below shows that the log
                // location survived it unchanged.
                await PostFrom("Admin/frmSite.aspx?SiteID=78", editor, AsShown(editor, "txtDomainName_SettingText=renamed.example", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave"));
                _web.WithConfig(() =>
                {
                    Assert.Equal("renamed.example", ConfigSite.GetOne(78).Name);
                    Assert.Equal(logs, ConfigSiteSettings.GetOne(78).LogLocations.Single().FilePath);
                });
            }
            finally
            {
                DeleteSite(78, logs);
            }
        }

        [Fact]
        public async Task ImportFilterAndDynamicPageAreSavedToTheSite()
        {
            // A data folder named by a new GUID, deleted by DeleteSite at the end.
            string data = Path.Combine(Path.GetTempPath(), "ssdata79-" + Guid.NewGuid().ToString("N"));
            AddSite(79, data);
            try
            {
                // The site's processing rules open in the shell, signed in to the site as its owner.
                Assert.Contains("src=\"/Client/frmImportSettings.aspx\"", await _client.GetStringAsync("Default.aspx?SiteID=79&page=frmImportSettings.aspx"));
                // Loads the rules page, then its Add Filter postback supplies the UniqueID that
                // both popups need.
                string rules = await _client.GetStringAsync("Client/frmImportSettings.aspx");
                rules = await PostFrom("Client/frmImportSettings.aspx", rules, "__EVENTTARGET=ctl00$MPH$menuFilters", "__EVENTARGUMENT=ctl00$MPH$menuFilters$btnAddFilter");
                // With no guid the popup adds a new filter, here an EX-IP filter for 10.0.0.9.
                await PostBack("Client/Popups/frmImportFilter.aspx?guid=&UniqueID=" + UniqueID(rules), "lstType_SettingDropDown=EX-IP", "txtIPAddress_SettingText=10.0.0.9", "__EVENTTARGET=ctl00$MPH$btnSave");
                await PostBack("Client/Popups/frmImportDynamicPage.aspx?guid=&UniqueID=" + UniqueID(rules), "txtPage_SettingText=/product.aspx", "txtQueryStringVariables_SettingText=id", "__EVENTTARGET=ctl00$MPH$btnSave");
                // The page's own Save stores the filter and the dynamic page; the checks that
                // follow also expect the site to be marked for reprocessing.
                await PostFrom("Client/frmImportSettings.aspx", rules, "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave");
                _web.WithConfig(() =>
                {
                    ConfigSiteSettings settings = ConfigSiteSettings.GetOne(79);
                    Assert.Equal("10.0.0.9", settings.importFilterList.Single().filterValue);
                    Assert.Equal("id", settings.dynamicPageList.Single().queryStringVariables.Single());
                    Assert.Equal("reprocessing", settings.CurrentAction);
                });

                // An include filter edited into an exclude filter then excludes.
                _web.WithConfig(() =>
                {
                    ConfigSiteSettings settings = ConfigSiteSettings.GetOne(79);
                    // Adds an inclusive directory filter with the known guid d79 directly in the
                    // config.
                    settings.importFilterList.Add(new DirectoryImportFilter { guid = "d79", filterValue = "/shop/", matchBehavior = ImportFilterMatchBehaviorType.InclusiveMatchingOnly });
                    settings.Save();
                });
                // The page is loaded again so it includes d79, then Add Filter supplies a fresh
                // UniqueID.
                rules = await PostFrom("Client/frmImportSettings.aspx", await _client.GetStringAsync("Client/frmImportSettings.aspx"), "__EVENTTARGET=ctl00$MPH$menuFilters", "__EVENTARGUMENT=ctl00$MPH$menuFilters$btnAddFilter");
                // guid=d79 opens the existing filter, and the EX-DIR type turns it into an exclude
                // filter on the same directory.
                await PostBack("Client/Popups/frmImportFilter.aspx?guid=d79&UniqueID=" + UniqueID(rules), "lstType_SettingDropDown=EX-DIR", "txtDirectory_SettingText=/shop/", "__EVENTTARGET=ctl00$MPH$btnSave");
                await PostFrom("Client/frmImportSettings.aspx", rules, "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave");
                _web.WithConfig(() => Assert.Equal(ImportFilterMatchBehaviorType.ExclusiveMatching, ConfigSiteSettings.GetOne(79).importFilterList.Single(f => f.guid == "d79").matchBehavior));
            }
            finally
            {
                // Ends the site-owner session that opening site 79 in the shell started, before
                // the site is deleted.
                await _client.GetAsync("Logout.aspx?logoutimpersonation=true");
                DeleteSite(79, data);
            }
        }

        [Fact]
        public async Task SiteIsReprocessedAndReimportedFromTheSiteListAndFromItsServer()
        {
            string data = Path.Combine(Path.GetTempPath(), "ssdata80-" + Guid.NewGuid().ToString("N"));
            AddSite(80, data);
            try
            {
                // The server's reprocess sends its sites to the service at once.
                await PostBack("Admin/frmReprocessServer.aspx?ServerID=1", "__EVENTTARGET=ctl00$MPH$OKButton");
                // Site 80 appears in AllSiteSettings as soon as the postback returns.
                Assert.Contains(ServiceWorker.AllSiteSettings, x => x.SiteID == 80);

                string list = await _client.GetStringAsync("Admin/frmSites.aspx");
                // Ticking site 80's checkbox and choosing the menu's ctl02 item must lead to the
                // re-import page; the ctl01 item below leads to reprocessing.
                Assert.Contains("Admin/frmReImport.aspx?SiteID=80", await PostFrom("Admin/frmSites.aspx", list, "ctl00_MPH_HyperGrid1_CB_80=on", "__EVENTTARGET=ctl00$BPH$menuAction", "__EVENTARGUMENT=ctl00$BPH$menuAction$ctl02"));
                await PostBack("Admin/frmReImport.aspx?SiteID=80", "__EVENTTARGET=ctl00$MPH$btnOk");
                _web.WithConfig(() => Assert.Equal("reimporting", ConfigSiteSettings.GetOne(80).CurrentAction));

                Assert.Contains("Admin/frmReprocessSite.aspx?SiteID=80", await PostFrom("Admin/frmSites.aspx", list, "ctl00_MPH_HyperGrid1_CB_80=on", "__EVENTTARGET=ctl00$BPH$menuAction", "__EVENTARGUMENT=ctl00$BPH$menuAction$ctl01"));
                // This page takes its sites as SiteIDs, so one call can name several.
                await PostBack("Admin/frmReprocessSite.aspx?SiteIDs=80", "__EVENTTARGET=ctl00$MPH$btnOk");
                _web.WithConfig(() => Assert.Equal("reprocessing", ConfigSiteSettings.GetOne(80).CurrentAction));
            }
            finally
            {
                DeleteSite(80, data);
            }
        }

        [Fact]
        public async Task ServerListLeavesOutADeletedServerWhosePageLeadsBackToIt()
        {
            // A second server with ID 10 is saved directly in the config.
            _web.WithConfig(() => new ConfigServer { ID = 10, Name = "Spare10", IP = "127.0.0.10" }.Save());
            Assert.Contains("Spare10", await _client.GetStringAsync("Admin/frmServers.aspx"));
            string list = await PostBack("Admin/frmDeleteServer.aspx?ServerID=10", "__EVENTTARGET=ctl00$MPH$OKButton");
            Assert.Contains("127.0.0.1", list);
            Assert.DoesNotContain("Spare10", list);
            // RequestMessage is the last request after redirects, so asking for the deleted
            // server's page ends on the server list.
            Assert.EndsWith("/Admin/frmServers.aspx", (await _client.GetAsync("Admin/frmDeleteServer.aspx?ServerID=10")).RequestMessage.RequestUri.AbsolutePath);
        }

        [Fact]
        public async Task DiagnosticsRefreshOnTheirTimerDefaultDocumentsSurviveSavesAndLicenceDetailsOpen()
        {
            string started = await PostBack("Admin/frmDiagnostics.aspx?ServerID=1", "__EVENTTARGET=ctl00$MPH$btnStartCheck");
            // Each tick writes the check's progress over the status box.
            string ticked = await PostFrom("Admin/frmDiagnostics.aspx?ServerID=1", started, "txtStatus_SettingText=as posted", "__EVENTTARGET=ctl00$MPH$Timer1");
            // The posted "as posted" text must be replaced by a value holding a Complete or
            // PercentCompleted marker in brackets.
            Assert.Matches("value=\"[^\"]*\\[@(Complete|PercentCompleted)\\][^\"]*\" name=\"ctl00\\$MPH\\$txtStatus_SettingText\"", ticked);

            string before = null;
            _web.WithConfig(() => before = AppConfigFile.Settings.DefaultDocument);
            // Two rounds, so a save that changed the text, such as by altering its indentation,
            // would show on the second load.
            for (int i = 0; i < 2; i++)
            {
                // The box comes back as shown, with the indent it was written with.
                string page = await _client.GetStringAsync("Admin/frmDefaultSiteSettings.aspx");
                // The pattern drops one leading line break, as a browser does when it parses a
                // textarea, and decodes entities as a browser would.
                string shown = WebUtility.HtmlDecode(Regex.Match(page, "<textarea[^>]*txtDefaultDocuments[^>]*>\\r?\\n?([^<]*)</textarea>").Groups[1].Value);
                await PostFrom("Admin/frmDefaultSiteSettings.aspx", page, AsShown(page, "txtDefaultDocuments_SettingText=" + shown, "__EVENTTARGET=ctl00$MPH$btnSave"));
            }
            // After two saves of the shown text, the stored default documents must equal the value
            // read before.
            _web.WithConfig(() => Assert.Equal(before, AppConfigFile.Settings.DefaultDocument));

            HttpResponseMessage details = await WebUiStartTests.Site.PostBack(_client, "Admin/frmLicenseManager.aspx", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnDetails");
            // RequestUri shows where the Details button's redirect ended: the license details page
            // for the product.
            Assert.EndsWith("/Admin/frmLicenseDetails.aspx?product=RalveLia", details.RequestMessage.RequestUri.PathAndQuery);
        }
    }
}
