/*
 * Signs a site administrator into the web UI with a cookie-keeping HttpClient, then drives the
 * site tuning and SEO campaign pages from end to end. The constructor saves the site, its settings
 * and its admin user into the fixture's config, then posts the login form so later requests carry
 * the session cookie. Dispose removes the SEO settings and the site again after each test. The
 * scan test serves two pages from a temporary folder with Python's HTTP server, starts a scan from
 * the popup, polls the stored setting until it reads Complete, then checks the counts and the
 * error pages. The campaign test posts the keyword, competitor and campaign forms and checks what
 * the settings controller stored.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using RalveLia.Config;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.SEO;
using SStatSvc.Communication;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// A site user's site tuning scan, run by the statistics service of this process, and SEO campaigns;
    /// "tuner" (site administrator of site 82) signed in.
    /// </summary>
    [Collection("WebServer")]
    public class SiteTuningSeoTests : IDisposable
    {
        /// <summary>
        /// Site ID used in every saved config row, form post and cleanup; the UpdateData check
        /// below uses 81 as an ID that is not this site's.
        /// </summary>
        private const int SiteId = 82;
        private readonly WebRootFixture _web;
        private readonly HttpClient _client;

        public SiteTuningSeoTests(WebRootFixture web)
        {
            _web = web;
            // Config rows are written inside WithConfig, and Dispose deletes the site through the
            // same wrapper.
            _web.WithConfig(() =>
            {
                new ConfigSite { ID = SiteId, Name = "tuner.example", ServerID = 1 }.Save();
                new ConfigSiteSettings { SiteID = SiteId, ServerID = 1 }.Save();
                new ConfigUser { SiteID = SiteId, UserName = "tuner", Password = "pw", SecurityLevel = "Admin" }.Save();
            });
            // The shared CookieContainer keeps the session from the login below, so every later
            // request of this instance is signed in.
            _client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { BaseAddress = web.Client.BaseAddress, Timeout = TimeSpan.FromMinutes(3) };
            // A constructor can't await, so the login is waited on synchronously; the site is
            // picked by its name, not its ID.
            PostBack("Login.aspx", "txtSiteID=tuner.example", "txtUsername=tuner", "txtPassword=pw", "btnLogin=x").Wait();
        }

        private async Task<string> PostBack(string url, params string[] fields)
        {
            // Posts through WebUiStartTests.Site.PostBack on this client and returns the response
            // body as text.
            return await (await WebUiStartTests.Site.PostBack(_client, url, fields)).Content.ReadAsStringAsync();
        }

        [Fact]
        public async Task ScanOfASmallSiteListsItsPageWithoutTitleAndItsBrokenLink()
        {
            // A new GUID folder per run; index.html links to about.htm and to old.htm, which is
            // never written, and about.htm has no title.
            string root = Path.Combine(Path.GetTempPath(), "tuning-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(root);
            File.WriteAllText(Path.Combine(root, "index.html"), "<html><head><title>Home</title></head><body><a href=\"about.htm\">About</a> <a href=\"old.htm#top\">Old</a></body></html>");
            File.WriteAllText(Path.Combine(root, "about.htm"), "<html><body><a href=\"index.html\">Home</a></body></html>");
            int port = EvbeDexEventsFtpTests.FreePort();
            // Python's http.server serves the folder on a free local port; finally kills it.
            Process server = EvbeDexEventsFtpTests.StartPeer("-m http.server --bind 127.0.0.1 --directory " + root + " " + port, port);
            try
            {
                // Tuning is enabled for the site before the start popup is posted.
                new SettingsController().SaveSiteTuning(SiteId, new ConfigSiteTuning { enabled = true, maxPagesPerMinute = 600 });
                await PostBack("Client/Popups/frmStartSiteTuning.aspx", "txtSiteUrl_SettingText=http://127.0.0.1:" + port + "/index.html", "__EVENTTARGET=ctl00$MPH$btnSave");
                // Polls every 100 ms for up to 600 tries, about a minute; if the status never
                // turns Complete, the asserts below fail.
                for (int i = 0; i < 600 && new SettingsController().GetSiteTuningSetting(SiteId).status != "Complete"; i++)
                    Thread.Sleep(100);

                // Two high errors are expected: the missing title of about.htm and the broken link
                // to old.htm.
                Assert.Contains("<nobr id='HighErrors'>2</nobr>", await _client.GetStringAsync("Client/frmSiteTuning.aspx"));
                // The page's status refresh answers for the signed-in user's site only.
                Assert.Contains("\"HighErrors\":\"2\"", await (await _client.PostAsync("Client/frmSiteTuning.aspx/UpdateData", new StringContent("{\"siteId\":" + SiteId + "}", System.Text.Encoding.UTF8, "application/json"))).Content.ReadAsStringAsync());
                // 81 is not the signed-in user's site, so the same call must not succeed.
                Assert.False((await _client.PostAsync("Client/frmSiteTuning.aspx/UpdateData", new StringContent("{\"siteId\":81}", System.Text.Encoding.UTF8, "application/json"))).IsSuccessStatusCode);
                string errors = await _client.GetStringAsync("Client/frmSiteTuningErrors.aspx");
                Assert.Contains("/about.htm", errors);
                // Error rows link to frmPageDetails by the page's path within the site.
                Assert.Contains("frmPageDetails.aspx?url=/index.html", errors);
                string about = await _client.GetStringAsync("Client/frmPageDetails.aspx?url=/about.htm&t=sitetuning");
                Assert.Contains("[~SiteTuning_PageTitleMissing]", about);
                Assert.Contains(port + "/about.htm has no title.", about);
                string index = await _client.GetStringAsync("Client/frmPageDetails.aspx?url=/index.html&t=sitetuning");
                Assert.Contains("[~SiteTuning_HighBrokenLinkFrequency]", index);
                // The broken-link row carries the link's absolute URL; the checked text stops at
                // old.htm, before the #top fragment.
                Assert.Contains("1, 2, http://127.0.0.1:" + port + "/old.htm", index);
                // old.htm was never fetched as a page, so no details exist for it.
                Assert.Contains("[Client.frmPageDetails_InfoNotAvailable]", await _client.GetStringAsync("Client/frmPageDetails.aspx?url=/old.htm"));
            }
            finally
            {
                // Runs even when an assert fails: stops the server, removes the folder and deletes
                // the stored tuning setting.
                server.Kill();
                Directory.Delete(root, true);
                new SettingsController().DeleteSiteTuningSetting(SiteId);
            }
        }

        [Fact]
        public async Task CampaignMadeWithAKeywordAndACompetitorListedAndDeleted()
        {
            await _client.GetStringAsync("Client/frmSeoCampaignOverview.aspx");
            const string save = "__EVENTTARGET=ctl00$MPH$btnSave";
            await PostBack("Client/Popups/frmSeoKeyword.aspx", save, "txtSearchPhraseAdd_SettingText=web logs", "chkEnabled_SettingCheck=on");
            await PostBack("Client/Popups/frmSeoCompetitor.aspx", save, "txtName_SettingText=Rival", "txtUrl_SettingText=http://rival.example/");
            // The campaign is saved through the menu's postback: the event target is the menu, and
            // the argument names its save button.
            await PostBack("Client/frmSeoCampaignOverview.aspx", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave", "txtName_SettingText=Main");

            ConfigSeoSettings seo = new SettingsController().GetSeoSettings(SiteId);
            // Single fails if the save made no campaign or more than one.
            SeoCollection campaign = seo.collections.Single();
            Assert.Equal("Main", campaign.name);
            Assert.Equal("web logs", seo.keywords.Single(k => k.id == campaign.keywordIds.Single()).searchPhrase);
            Assert.Equal("Rival", seo.competitors.Single(c => c.id == campaign.competitorIds.Single()).name);
            // The campaign's siteId points at a competitor entry that holds the site's own URL,
            // built from the site name saved in the constructor.
            Assert.Equal("http://tuner.example", seo.competitors.Single(c => c.id == campaign.siteId).url);

            // The campaign list links each campaign by that same siteId.
            Assert.Contains("frmSeoCampaignOverview.aspx?SeoId=" + campaign.siteId, await _client.GetStringAsync("Client/frmSeoCampaignsOverview.aspx"));
            string overview = await _client.GetStringAsync("Client/frmSeoCampaignOverview.aspx?SeoId=" + campaign.siteId);
            Assert.Contains("web logs", overview);
            Assert.Contains("Rival", overview);
            Assert.Contains("Main", await _client.GetStringAsync("Client/Popups/frmSeoAddItems.aspx"));

            // The row to delete is chosen by its grid checkbox, named after the campaign's guid.
            await PostBack("Client/frmSeoCampaignsOverview.aspx", "__EVENTTARGET=ctl00$MPH$DeleteButton", "HyperGrid1_CB_" + campaign.guid + "=on");
            Assert.Empty(new SettingsController().GetSeoSettings(SiteId).collections);
        }

        public void Dispose()
        {
            // xUnit builds a new instance for each test, so this cleanup runs after every test.
            new SettingsController().DeleteSeoSettings(SiteId);
            _web.WithConfig(() => ConfigSite.Delete(SiteId));
        }
    }
}
