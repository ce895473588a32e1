/*
 * Checks the shell's side panels, the local grid web service and the site tuning pages, each
 * against a site made for that test. AddSite creates the site and its owner through the SiteAdmin
 * web service as admin and asserts that the call's Result is true. Remove signs out and deletes
 * the site with its files; every test calls it in a finally block. Grid requests give a view key,
 * a session key and a row window, and the tests look for sites, reports and links in the JSON that
 * comes back. The tuning test also writes and deletes the site's tuning files in
 * SettingsController.SettingsDirectory.
 */
using System.IO;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using System.Xml.Serialization;
using RalveLia.Config.SiteTuning;
using SStatSvc.Communication;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// The shell's side panels, the grid service behind them and site tuning, in the web root with the statistics service.
    /// </summary>
    [Collection("WebServer")]
    public class SidePanelsTests
    {
        private readonly WebRootFixture _web;

        public SidePanelsTests(WebRootFixture web)
        {
            _web = web;
        }

        private void AddSite(int id, string name)
        {
            // Arguments go as name and value pairs. The owner is "owner" plus the site ID, with
            // password pw, which is how the tests sign in later. SmarterLogDirectory puts the
            // site's data under the web root's data folder.
            Assert.Equal("true", WebRootFixture.Value(_web.Call("SiteAdmin", "AddSite2", "authUserName", "admin", "authPassword", "admin", "soUserName", "owner" + id, "soPassword", "pw",
                "soFirstName", "Site", "soLastName", "Owner", "ServerID", "1", "SiteID", id.ToString(), "DomainName", name, "LogDirectory", "/tmp/none", "LogFormat", "W3Cex",
                "LogWildcard", "*.log", "LogDaysBeforeDelete", "-1", "SmarterLogDirectory", Path.Combine(_web.Root, "data"), "SmarterLogMonthsBeforeDelete", "-1",
                "ExportPath", "", "ExportPathURL", "", "TimeZoneIndex", "-1"), "Result"));
        }

        /// <summary>
        /// Signs out and deletes the site, leaving the shared web root as it was.
        /// </summary>
        private void Remove(int id)
        {
            // Signing out first leaves the fixture client with no session for the site that is
            // about to be deleted.
            _web.Client.GetAsync("Logout.aspx").Wait();
            _web.Call("SiteAdmin", "DeleteSite", "authUserName", "admin", "authPassword", "admin", "SiteID", id.ToString(), "DeleteFiles", "true");
        }

        [Fact]
        public void SitesView_ListsTheSitesInTheAdminShellAndThroughTheGridService()
        {
            AddSite(41, "panels.example");
            try
            {
                // An empty site ID signs the client in as admin without a site.
                _web.SignIn("", "admin", "admin");
                // The admin's first section, Sites, shows the sites view beside the content frame.
                Assert.Contains("panels.example", _web.Client.GetStringAsync("Default.aspx").Result);

                // Asks the SitesView grid for rows 0 to 50 under session key k1. The empty
                // selection bounds and activeRow 0 are passed as they are.
                var request = new StringContent("{\"key\":\"SitesView\",\"sessionKey\":\"k1\",\"startRow\":0,\"endRow\":50,\"selectStart\":\"\",\"selectEnd\":\"\",\"activeRow\":0}",
                    Encoding.UTF8, "application/json");
                string grid = _web.Client.PostAsync("Services/svcLocalGrid.asmx/GetData", request).Result.Content.ReadAsStringAsync().Result;
                Assert.Contains("panels.example", grid);
                // Each row links to the site's details page by its ID, here 41.
                Assert.Contains("frmSiteDetails.aspx?SiteID=41", grid);

                // The help popup of the shell's help menu links the help for the page it was opened from.
                Assert.Contains("&page=sites", _web.Client.GetStringAsync("Common/Modals/frmHelp.aspx?url=/Sites/").Result);
            }
            finally
            {
                Remove(41);
            }
        }

        [Fact]
        public async Task CustomReportsAndEventsPanelsLoadInTheShellOfASiteUser()
        {
            AddSite(42, "reports.example");
            try
            {
                // Signs in to site 42 as the owner that AddSite created.
                _web.SignIn("42", "owner42", "pw");
                // The menu's event argument names the Save button, so this postback saves a report
                // named Weekly pages.
                await ClientSite.PostBack(_web.Client, "Client/frmCustomReport.aspx", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave",
                    "txtName_SettingText=Weekly pages");

                // A section named in the address becomes the current one; the shell's update postback loads its panel.
                string reports = await (await ClientSite.PostBack(_web.Client, "Default.aspx?section=UserCustomReports", "__EVENTTARGET=ctl00$lnkUpdate")).Content.ReadAsStringAsync();
                Assert.Contains("Weekly pages", reports);
                // The panel sorts by name: a window of one row holds the first report by name, not the first saved.
                await ClientSite.PostBack(_web.Client, "Client/frmCustomReport.aspx", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave",
                    "txtName_SettingText=Daily pages");
                // endRow 1 asks for one row. "Daily pages" sorts before "Weekly pages", so that
                // row must be the report saved second.
                var request = new StringContent("{\"key\":\"CustomReportsView\",\"sessionKey\":\"k2\",\"startRow\":0,\"endRow\":1,\"selectStart\":\"\",\"selectEnd\":\"\",\"activeRow\":0}",
                    Encoding.UTF8, "application/json");
                string grid = await (await _web.Client.PostAsync("Services/svcLocalGrid.asmx/GetData", request)).Content.ReadAsStringAsync();
                Assert.Contains("Daily pages", grid);
                Assert.DoesNotContain("Weekly pages", grid);
                string events = await (await ClientSite.PostBack(_web.Client, "Default.aspx?section=UserEvents", "__EVENTTARGET=ctl00$lnkUpdate")).Content.ReadAsStringAsync();
                // The events panel links the alerts page at user level.
                Assert.Contains("Alerts/frmAlerts.aspx?level=user", events);
            }
            finally
            {
                Remove(42);
            }
        }

        [Fact]
        public async Task SiteTuningSettingsSavedAndItsErrorsListed()
        {
            AddSite(43, "tuning.example");
            // The errors file is named by the site ID. The finally block deletes it and
            // 43.tuning.xml itself before removing the site.
            string errorsFile = Path.Combine(SettingsController.SettingsDirectory, "43.tuningerrors.xml");
            try
            {
                // Turns tuning on with scan frequency 30 and page limits. MaxPages then reads back
                // as 250 through GetSiteTuningSettings2, so the save is checked through the
                // service.
                Assert.Equal("true", WebRootFixture.Value(_web.Call("SiteTuning", "SetSiteTuningSettings2", "authUserName", "admin", "authPassword", "admin", "SiteID", "43",
                    "Enabled", "true", "ScanFrequency", "30", "MaxPages", "250", "MaxPagesPerMinute", "10", "MaxQueryPages", "5"), "Result"));
                Assert.Equal("250", WebRootFixture.Value(_web.Call("SiteTuning", "GetSiteTuningSettings2", "authUserName", "admin", "authPassword", "admin", "SiteID", "43"), "MaxPages"));

                _web.SignIn("43", "owner43", "pw");
                // The tuning page links the popup that starts a scan.
                Assert.Contains("Popups/frmStartSiteTuning.aspx", await _web.Client.GetStringAsync("Client/frmSiteTuning.aspx"));

                // What a scan would have found, as the service keeps it; a dismissed error is not listed.
                var found = new SiteTuningErrors();
                // One undismissed High-priority missing title and one dismissed large file: only
                // the first may be listed and counted.
                found.collections.Add(new SiteTuningError { id = 1, url = "http://tuning.example/about.htm", errorType = ErrorType.PageTitleMissing, errorPriority = ErrorPriority.High });
                found.collections.Add(new SiteTuningError { id = 2, url = "http://tuning.example/old.htm", errorType = ErrorType.LargePageFileSize, isDismissed = true });
                // XmlSerializer writes the list straight into the site's errors file, which the
                // pages then read.
                using (FileStream fs = File.Create(errorsFile))
                    new XmlSerializer(typeof(SiteTuningErrors)).Serialize(fs, found);
                string errors = await _web.Client.GetStringAsync("Client/frmSiteTuningErrors.aspx");
                Assert.Contains("/about.htm", errors);
                Assert.DoesNotContain("/old.htm", errors);
                // The dismissed entry is left out, so the High count shows 1.
                Assert.Contains("<nobr id='HighErrors'>1</nobr>", await _web.Client.GetStringAsync("Client/frmSiteTuning.aspx"));

                // Posts 1 as the grid's checked value with the menu's Dismiss button.
                await ClientSite.PostBack(_web.Client, "Client/frmSiteTuningErrors.aspx", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnDismiss", "hgSiteErrors_Checked=1");
                // Reading through SettingsController shows that the dismissal reached the stored
                // errors file, not only the page.
                Assert.True(new SettingsController().GetSiteTuningErrors(43).collections[0].isDismissed);
            }
            finally
            {
                File.Delete(errorsFile);
                File.Delete(Path.Combine(SettingsController.SettingsDirectory, "43.tuning.xml"));
                Remove(43);
            }
        }
    }
}
