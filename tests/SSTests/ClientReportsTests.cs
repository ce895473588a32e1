/*
 * Drives the report pages of the C# web UI as the owner of site 41, whose statistics come from a
 * log the fixture writes. ReportSite, the class fixture, writes six hits dated today and adds the
 * site through the SiteAdmin web service. It then gathers the log until done, points the
 * configuration at the web root and signs the owner in on the web root's shared client. Dispose
 * deletes the site with its files and restores the configuration path it found. The tests read
 * reports, popups and exports through that client, and several read or change the owner's
 * configuration through Owner.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using RalveLia.Config;
using SStatSvc.Control;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// Site 41 of the shared web root, whose log of today the service has imported, with its owner signed in.
    /// </summary>
    public sealed class ReportSite : IDisposable
    {
        public readonly WebRootFixture Web;
        /// <summary>
        /// Taken when the fixture is built, before the constructor changes ConfigPath, so Dispose
        /// can put back what was there.
        /// </summary>
        private readonly string _configPath = AppConfigFile.ConfigPath;

        public ReportSite(WebRootFixture web)
        {
            Web = web;
            // Of the six hits, two are by spiders (Googlebot on /news.htm, bingbot on /about.htm)
            // and one is an image.
            string logs = Path.Combine(web.Root, "logs41"), today = DateTime.Now.ToString("yyyy-MM-dd");
            Directory.CreateDirectory(logs);
            File.WriteAllText(Path.Combine(logs, "today.log"), "#Fields: date time c-ip cs-method cs-uri-stem cs-uri-query sc-status sc-bytes cs(User-Agent)\n" +
                today + " 00:00:01 192.168.1.10 GET /index.htm - 200 1000 Mozilla/5.0\n" + today + " 00:00:05 192.168.1.10 GET /logo.gif - 200 500 Mozilla/5.0\n" +
                today + " 00:01:00 192.168.1.10 GET /about.htm - 200 2000 Mozilla/5.0\n" + today + " 00:02:00 192.168.1.11 GET /index.htm - 200 1000 Mozilla/5.0\n" +
                today + " 00:03:00 66.249.66.1 GET /news.htm - 200 1000 Googlebot/2.1\n" + today + " 00:04:00 157.55.39.1 GET /about.htm - 200 2000 bingbot/2.0\n");
            // The log folder, *.log wildcard and W3Cex format point the service at the file
            // written above; the owner created here, owner41 with pw41, is the account signed in
            // below.
            web.Call("SiteAdmin", "AddSite2", "authUserName", "admin", "authPassword", "admin", "soUserName", "owner41", "soPassword", "pw41", "soFirstName", "R", "soLastName", "S",
                "ServerID", "1", "SiteID", "41", "DomainName", "reports.example", "LogDirectory", logs, "LogFormat", "W3Cex", "LogWildcard", "*.log", "LogDaysBeforeDelete", "-1",
                "SmarterLogDirectory", Path.Combine(web.Root, "data"), "SmarterLogMonthsBeforeDelete", "-1", "ExportPath", "", "ExportPathURL", "", "TimeZoneIndex", "-1");
            // Polls up to 600 × 100 ms = 60 s without failing on timeout; an unfinished import
            // shows only in the tests' assertions.
            var gather = new TaskThread_Gather(ServiceWorker.AllSiteSettings.First(x => x.SiteID == 41));
            gather.StartProcessing();
            for (int i = 0; i < 600 && !gather.IsDone; i++)
                Thread.Sleep(100);
            // From here ConfigUser reads the web root's configuration, where site 41's owner is
            // kept.
            AppConfigFile.ConfigPath = Path.Combine(web.Root, "App_Data", "Config");
            web.SignIn("41", "owner41", "pw41");
        }

        /// <summary>
        /// Calls GetOne on every access, so tests take it afresh after a page has saved.
        /// </summary>
        public ConfigUser Owner => ConfigUser.GetOne(41, "owner41");

        /// <summary>
        /// Posts the page's form back with the given fields (matched by the end of their names).
        /// </summary>
        public Task<HttpResponseMessage> PostBack(string url, params string[] fields)
        {
            return WebUiStartTests.Site.PostBack(Web.Client, url, fields);
        }

        public async Task<string> PostBackText(string url, params string[] fields)
        {
            return await (await PostBack(url, fields)).Content.ReadAsStringAsync();
        }

        public void Dispose()
        {
            // Deletes site 41 with its files, so a later build of this fixture can add it again.
            Web.Call("SiteAdmin", "DeleteSite", "authUserName", "admin", "authPassword", "admin", "SiteID", "41", "DeleteFiles", "true");
            AppConfigFile.ConfigPath = _configPath;
        }
    }

    /// <summary>
    /// The report pages of the C# web UI, used by the owner of a site whose log the service imported.
    /// </summary>
    [Collection("WebServer")]
    public class ClientReportsTests : IClassFixture<ReportSite>
    {
        private readonly ReportSite site;

        public ClientReportsTests(ReportSite site)
        {
            this.site = site;
        }

        /// <summary>
        /// Computed on each read, unlike the date written into the log when the fixture was built.
        /// </summary>
        private static string Today => DateTime.Now.ToString("yyyy-MM-dd");

        [Fact]
        public async Task OverviewReportShowsTheImportedCounts()
        {
            string overview = await site.Web.Client.GetStringAsync("Client/frmViewOverviewReport.aspx?reportid=SiteActivity");
            // The top pages of today: "/" (index.htm) twice, /about.htm once.
            Assert.Matches("relhref='/'.*?>2</td>.*?relhref='/about.htm'.*?>1</td>", overview.Replace("\n", ""));
        }

        [Fact]
        public async Task DataMiningPopupOffersThePageReportsAndOpensTheChosenOne()
        {
            // Asked about /index.htm in the Url mining set, the popup must offer the entry-pages
            // report but not top files by IP, and the chosen one comes back as a script call.
            const string popup = "Client/Popups/frmDataMine.aspx?miningset=Url&file=/index.htm";
            string offered = await site.Web.Client.GetStringAsync(popup);
            Assert.Contains("INT_EntryPages", offered);
            Assert.DoesNotContain("INT_TopFilesByIP", offered);
            string chosen = await site.PostBackText(popup, "__EVENTTARGET=ctl00$MPH$btnGetReport", "lstInteractiveReports_SettingDropDown=INT_EntryPages");
            Assert.Contains("GetReportDataMine(\"/index.htm\", \"INT_EntryPages\");", chosen);
        }

        [Fact]
        public async Task PrintPreviewHandsItsReportToTheScriptWhichGetsTheImportedCounts()
        {
            // The preview page takes the query escaped and hands it unescaped to
            // GenerateReportItem; ReportData.ashx serves the same query as CSV.
            string query = "Top_Pages?siteID=41&dateBegin=" + Today + "&dateEnd=" + Today;
            string preview = await site.Web.Client.GetStringAsync("Client/Popups/frmPrintPreview.aspx?query=" + Uri.EscapeDataString(query));
            Assert.Contains("reports.example", preview);
            Assert.Contains("GenerateReportItem(\"" + query + "\")", preview);
            string csv = await site.Web.Client.GetStringAsync("Common/HttpHandlers/ReportData.ashx/" + query + "&outputFormat=csv");
            Assert.Contains("\"/\",\"2\"", csv);
            Assert.Contains("\"/about.htm\",\"1\"", csv);
        }

        [Fact]
        public async Task SpiderChosenButNotTwo()
        {
            const string spiders = "Client/Modals/frmSpiders.aspx", ok = "__EVENTTARGET=ctl00$MPH$btnOK";
            string list = await site.Web.Client.GetStringAsync(spiders);
            Assert.Contains("Googlebot", list);
            // Googlebot and Bingbot together are refused with the too-many-rows message; Googlebot
            // alone closes the popup.
            string two = await site.PostBackText(spiders, ok, "spiderHyperGrid_CB_Googlebot=on", "spiderHyperGrid_CB_Bingbot=on");
            Assert.Contains("SpiderGridTooManyRows", two);
            string one = await site.PostBackText(spiders, ok, "spiderHyperGrid_CB_Googlebot=on");
            Assert.Contains("ClosePopup();", one);
        }

        [Fact]
        public async Task SpiderChosenInTheViewerShowsItsPages()
        {
            const string viewer = "Client/frmViewReports.aspx?ReportType=ReportItem&subReportName=Top_Pages_Spider";
            string page = await site.Web.Client.GetStringAsync(viewer);
            // The posted value is the item's data-uid between bars, not the spider's name, so the
            // uid is taken from the markup.
            string bingbot = System.Text.RegularExpressions.Regex.Match(page, "data-uid=\"([^\"]+)\"[^>]*><a [^>]*>Bingbot<").Groups[1].Value;
            string shown = await (await WebUiStartTests.Site.PostFrom(site.Web.Client, viewer, page, "reportMenuLine2$checked=|" + bingbot + "|")).Content.ReadAsStringAsync();
            Assert.Contains("relhref='/about.htm'", shown);
            Assert.DoesNotContain("/news.htm", shown);
            // The href is HTML-encoded and starts with a slash, which the capture leaves out so
            // the path resolves against the client's base address.
            string csv = System.Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Match(shown, "mnuExportCsv\"[^>]*><a href=\"/([^\"]+)\"").Groups[1].Value);
            string exported = await site.Web.Client.GetStringAsync(csv);
            Assert.Contains("\"/about.htm\"", exported);
            Assert.DoesNotContain("/news.htm", exported);
            // A favourite saved with Bingbot opens on Bingbot's pages, though All Spiders is chosen since.
            await WebUiStartTests.Site.PostFrom(site.Web.Client, viewer, shown, "reportMenuLine2$checked=|" + bingbot + "|", "__EVENTTARGET=ctl00$BPH$menuTasks", "__EVENTARGUMENT=ctl00$BPH$menuTasks$btnAddToFavorites");
            // "All spiders", whose value is empty, shows every spider's pages.
            string all = System.Text.RegularExpressions.Regex.Match(page, "data-uid=\"([^\"]+)\"[^>]*><a [^>]*>[^<]*AllSpiders[^<]*<").Groups[1].Value;
            // Posted from the first page, so only the spider choice differs from the Bingbot
            // postback.
            shown = await (await WebUiStartTests.Site.PostFrom(site.Web.Client, viewer, page, "reportMenuLine2$checked=|" + all + "|")).Content.ReadAsStringAsync();
            Assert.Contains("relhref='/about.htm'", shown);
            Assert.Contains("relhref='/news.htm'", shown);
            ConfigUser owner = site.Owner;
            try
            {
                shown = await site.Web.Client.GetStringAsync("Client/frmViewReports.aspx?ReportType=Favorite&ReportID=" + owner.FavoriteReports.Single().guid);
                Assert.Contains("relhref='/about.htm'", shown);
                Assert.DoesNotContain("/news.htm", shown);
            }
            finally
            {
                // Cleared even when an assertion fails, because
                // FavoriteReportSavedListedAndDeleted expects the owner's only favourite to be its
                // own.
                owner.FavoriteReports.Clear();
                owner.Save();
            }
        }

        [Fact]
        public async Task FavoriteReportSavedListedAndDeleted()
        {
            const string page = "Client/frmFavoriteReport.aspx", save = "__EVENTTARGET=ctl00$MPH$btnSave";
            Assert.Contains("frmFavoriteReport.aspx", await site.Web.Client.GetStringAsync("Client/frmFavoriteReports.aspx"));
            string refused = await site.PostBackText(page, save, "txtName_SettingText=");
            Assert.Contains("Error_Favorite_EmptyName", refused);
            HttpResponseMessage saved = await site.PostBack(page, save, "ddReport_SettingDropDown=Top_Pages", "txtName_SettingText=My pages", "lstDateRange_SettingDropDown=Last30Days");
            // A successful save answers with a redirect rather than the page.
            Assert.Equal(HttpStatusCode.Redirect, saved.StatusCode);
            FavoriteReportRequest favorite = site.Owner.FavoriteReports.Single();
            Assert.Equal(new object[] { "Top_Pages", ReportRequestDateRangeOption.Last30Days }, new object[] { favorite.reportId, favorite.dateRangeType });

            string list = await site.Web.Client.GetStringAsync("Client/frmFavoriteReports.aspx");
            Assert.Contains("My pages", list);
            Assert.Contains("My pages", await site.Web.Client.GetStringAsync(page + "?FavoriteReportId=" + favorite.guid));
            // Saving it again from its edit page keeps the SEO collection it was made with.
            ConfigUser owner = site.Owner;
            // Set straight in the owner's configuration before the resave from the edit page.
            owner.FavoriteReports.Single().seoCollectionGuid = "c41";
            owner.Save();
            await site.PostBack(page + "?FavoriteReportId=" + favorite.guid, save, "txtName_SettingText=My pages");
            Assert.Equal("c41", site.Owner.FavoriteReports.Single().seoCollectionGuid);
            // The favourite is chosen by its checkbox, named after its guid.
            await site.PostBack("Client/frmFavoriteReports.aspx", "__EVENTTARGET=ctl00$MPH$DeleteButton", "ctl00_MPH_HyperGrid1_CB_" + favorite.guid + "=on");
            Assert.Empty(site.Owner.FavoriteReports);
        }

        [Fact]
        public async Task ScheduledReportSentNowIsMailed()
        {
            string mailbox = Path.Combine(Path.GetTempPath(), "ssmail-" + Guid.NewGuid().ToString("N"));
            int port = EvbeDexEventsFtpTests.FreePort();
            // An aiosmtpd server on a free local port stores each message it receives in the
            // mailbox folder as a Maildir.
            var smtp = EvbeDexEventsFtpTests.StartPeer("-m aiosmtpd -n -l 127.0.0.1:" + port + " -c aiosmtpd.handlers.Mailbox " + mailbox, port);
            ConfigSettings settings = AppConfigFile.Settings;
            // The four settings the test changes, restored in finally.
            var before = new object[] { settings.DefaultSMTPServer, settings.SmtpPort, settings.FromEmailAddress, settings.CustomReportSendTime };
            try
            {
                // Set up as the e-mail report test does: the SMTP server, and reports sent at any hour.
                settings.DefaultSMTPServer = "127.0.0.1";
                settings.SmtpPort = port;
                settings.FromEmailAddress = "stats@example.test";
                settings.CustomReportSendTime = DateTime.MinValue;
                AppConfigFile.Settings = settings;
                ConfigUser owner = site.Owner;
                var report = new CustomReport { name = "Pages", reportItems = new[] { new CustomReportRequest { reportId = "Top_Pages", rowCount = 10, order = 1 } } };
                owner.CustomReports.Add(report);
                owner.Save();

                const string menu = "__EVENTTARGET=ctl00$MPH$menuItems";
                await site.PostBack("Client/frmEmailReport.aspx", menu, "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave", "lstReports_SettingDropDown=custom," + report.guid,
                    "lstFrequency_SettingDropDown=1", "txtTo_SettingText=boss@example.test", "txtSubject_SettingText=Pages today");
                ConfigScheduledReport scheduled = site.Owner.ScheduledReports.Single();
                // The schedule's row is ticked and the menu's send-now button posted; the mail is
                // then awaited by polling.
                await site.PostBack("Client/frmEmailReports.aspx", menu, "__EVENTARGUMENT=ctl00$MPH$menuItems$menuSendNow", "HyperGrid1_CB_" + scheduled.GUID + "=on");

                string[] mails = new string[0];
                // Polls the Maildir's new folder every 500 ms, at most 180 times (90 s);
                // Assert.Single then needs exactly one message.
                for (int i = 0; i < 180 && mails.Length == 0; i++)
                {
                    Thread.Sleep(500);
                    mails = Directory.Exists(Path.Combine(mailbox, "new")) ? Directory.GetFiles(Path.Combine(mailbox, "new")) : new string[0];
                }
                string mail = File.ReadAllText(Assert.Single(mails));
                Assert.Contains("To: boss@example.test", mail);
                Assert.Contains("Pages today", mail);
                // The HTML part (base64) holds the report table.
                string html = mail.Substring(mail.IndexOf("content-transfer-encoding: base64") + 33);
                // The base64 body runs up to the next MIME boundary, which starts with --;
                // whitespace and line breaks are stripped before decoding.
                html = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(System.Text.RegularExpressions.Regex.Replace(html.Substring(0, html.IndexOf("--")), "\\s", "")));
                Assert.Contains("/about.htm", html);
            }
            finally
            {
                // Settings are read afresh so only the four saved values are put back, cast back
                // from the object array.
                settings = AppConfigFile.Settings;
                settings.DefaultSMTPServer = (string)before[0];
                settings.SmtpPort = (int)before[1];
                settings.FromEmailAddress = (string)before[2];
                settings.CustomReportSendTime = (DateTime?)before[3];
                AppConfigFile.Settings = settings;
                smtp.Kill();
                // A failed cleanup is ignored so it cannot hide the test's own result.
                try { Directory.Delete(mailbox, true); } catch { }
            }
        }
    }
}
