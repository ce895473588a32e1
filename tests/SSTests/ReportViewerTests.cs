/*
 * Drives the report pages of the served site over HTTP through the shared ReportSite fixture's
 * client and postback helpers, and checks the served rows against the imported log. Pages are
 * reached the way a user would reach them: Link pulls an address out of a rendered menu item, tree
 * node or frame, and the test then fetches that address or posts back to it. Custom reports and
 * favourites are created by postbacks and then looked up in the site owner's saved configuration.
 * The last test checks the exports, a printable preview, a data-mining view and a mailed report,
 * the mail going through a local SMTP server that writes to a Maildir.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using RalveLia.Config;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// The report viewer and its tasks, over the shipped report definitions, used by the owner of a site whose log of
    /// today the service imported (two visits: four hits, three page views).
    /// </summary>
    [Collection("WebServer")]
    public class ReportViewerTests : IClassFixture<ReportSite>
    {
        private readonly ReportSite site;

        public ReportViewerTests(ReportSite site)
        {
            this.site = site;
        }

        /// <summary>
        /// Relative addresses resolve against the fixture client's base address.
        /// </summary>
        private Task<string> Get(string url) => site.Web.Client.GetStringAsync(url);

        /// <summary>
        /// The address a menu item or tree node of the page links (its href, or the address its script opens)
        /// </summary>
        private static string Link(string page, string pattern) => WebUtility.HtmlDecode(Regex.Match(page, pattern).Groups[1].Value);

        [Fact]
        public async Task ShellOpensTrafficTrendWithTheImportedCountsAndItsTreeAnotherReport()
        {
            string shell = await Get("Default.aspx");
            // The shell's content frame opens the traffic trend. If a pattern finds nothing, Link
            // returns an empty string.
            string trend = await Get(Link(shell, "<iframe id=\"ctl00_ContentFrame\"[^>]* src=\"([^\"]+)\""));
            // Today's row: the day, then visits, views and hits.
            Assert.Matches(">" + Regex.Escape(DateTime.Now.ToString("d")) + "</td>\\s*<td[^>]*>2</td>.*\\s*<td[^>]*>3</td>.*\\s*<td[^>]*>4</td>", trend);
            Assert.Contains("TempResourceHandler.ashx?file=", trend);
            // A PNG file starts with one byte followed by the ASCII letters PNG, so bytes 1 to 3
            // show that the chart handler served an image.
            Assert.Equal("PNG", System.Text.Encoding.ASCII.GetString(await site.Web.Client.GetByteArrayAsync(Link(trend, "src=\"/(TempResourceHandler.ashx[^\"]+)\"")), 1, 3));

            // The tree node's UpdateFrame argument is HTML-encoded: &#39; quotes it and the single
            // ampersand of its query appears as &amp;, which Link decodes.
            string pages = await Get(Link(shell, "data-value=\"Top_Pages\" ClientSideCommand=\"UpdateFrame\\(&#39;/([^&]+&amp;[^&]+)&#39;"));
            Assert.Matches("relhref='/about.htm'.*\\s*<td[^>]*>1</td>", pages);
        }

        [Fact]
        public async Task CustomReportGetsAnItemAndShowsIt()
        {
            // Clicking the Add menu item with a name filled in creates the custom report, and the
            // answer is a page that opens the item editor through SpawnHyperWindow.
            string added = await site.PostBackText("Client/frmCustomReport.aspx", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnAdd", "txtName_SettingText=Pages");
            string item = Link(added, "SpawnHyperWindow\\('/([^']+)'");
            // The item's save answers with ClosePopup, after which the owner's configuration holds
            // the report with exactly one item.
            Assert.Contains("ClosePopup();", await site.PostBackText(item, "__EVENTTARGET=ctl00$MPH$btnSave", "ddReport_SettingDropDown=Top_Pages", "lstDateRange_SettingDropDown=Today"));
            CustomReport report = site.Owner.CustomReports.Single(r => r.name == "Pages");
            Assert.Equal("Top_Pages", report.reportItems.Single().reportId);

            Assert.Contains("frmCustomReportItem.aspx?edit=true", await Get("Client/frmCustomReportItems.aspx?guid=" + report.guid));
            Assert.Matches("relhref='/about.htm'.*\\s*<td[^>]*>1</td>", await Get("Client/frmViewReports.aspx?ReportType=Custom&ReportID=" + report.guid));
        }

        [Fact]
        public async Task BandwidthTrendListsTheLogsDays()
        {
            string shell = await Get("Default.aspx");
            // Both bandwidth reports must show today's row with 2 in the cell that follows the
            // date.
            foreach (string id in new[] { "Bandwidth_Trend", "ACT_Daily_Bandwidth" })
                Assert.Matches(">" + Regex.Escape(DateTime.Now.ToString("d")) + "</td>\\s*<td[^>]*>2</td>", await Get(Link(shell, "data-value=\"" + id + "\" ClientSideCommand=\"UpdateFrame\\(&#39;/([^&]+&amp;[^&]+)&#39;")));
        }

        [Fact]
        public async Task CustomReportItemsOwnRangeInItsCsvExport()
        {
            string added = await site.PostBackText("Client/frmCustomReport.aspx", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnAdd", "txtName_SettingText=Past");
            // The item carries its own name and a Yesterday range.
            await site.PostBack(Link(added, "SpawnHyperWindow\\('/([^']+)'"), "__EVENTTARGET=ctl00$MPH$btnSave", "ddReport_SettingDropDown=Top_Pages", "txtName_SettingText=Pages of yesterday", "lstDateRange_SettingDropDown=Yesterday");
            string viewer = await Get("Client/frmViewReports.aspx?ReportType=Custom&ReportID=" + site.Owner.CustomReports.Single(r => r.name == "Past").guid);
            string csv = await Get(Link(viewer, "mnuExportCsv\"[^>]*><a href=\"/([^\"]+)\""));
            // The CSV opens with the item's name and leaves out /about.htm, because the imported
            // log holds only today's hits.
            Assert.StartsWith("\"Pages of yesterday\"", csv);
            Assert.DoesNotContain("/about.htm", csv);
        }

        [Fact]
        public async Task AdministratorActingForADeletedUserGetsTheDefaultRows()
        {
            // A separate client with its own cookie container keeps the administrator's login
            // apart from the fixture client.
            var admin = new System.Net.Http.HttpClient(new System.Net.Http.HttpClientHandler { CookieContainer = new CookieContainer() }) { BaseAddress = site.Web.Client.BaseAddress };
            await AdminPagesTests.PostBack(admin, "Login.aspx", "txtUsername=admin", "txtPassword=admin", "btnLogin=x");
            new ConfigUser { SiteID = 41, UserName = "viewer41", Password = "pw" }.Save();
            await AdminPagesTests.PostBack(admin, "Admin/Popups/frmImpersonateUser.aspx?SiteID=41", "txtUserName_SettingText=viewer41", "__EVENTTARGET=ctl00$MPH$btnOk");
            // The user is deleted while the administrator acts for it: the pages act for the site's owner.
            ConfigUser.Delete(41, "viewer41");
            Assert.Matches("relhref='/about.htm'.*\\s*<td[^>]*>1</td>", await admin.GetStringAsync("Client/frmViewReports.aspx?ReportType=ReportItem&subReportName=Top_Pages&rows=-1"));
        }

        [Fact]
        public async Task FavoriteSavedFromTheViewerOpens()
        {
            const string viewer = "Client/frmViewReports.aspx?ReportType=ReportItem&subReportName=Top_Pages";
            // The Add to Favorites task is a postback through the viewer's menuTasks bar.
            await site.PostBack(viewer, "__EVENTTARGET=ctl00$BPH$menuTasks", "__EVENTARGUMENT=ctl00$BPH$menuTasks$btnAddToFavorites");
            FavoriteReportRequest favorite = site.Owner.FavoriteReports.Single(f => f.reportId == "Top_Pages");
            // The shell lists the favourite by its guid, with the ampersand HTML-encoded.
            Assert.Contains("ReportType=Favorite&amp;ReportID=" + favorite.guid, await Get("Default.aspx"));
            Assert.Matches("relhref='/about.htm'.*\\s*<td[^>]*>1</td>", await Get("Client/frmViewReports.aspx?ReportType=Favorite&ReportID=" + favorite.guid));
        }

        [Fact]
        public async Task ViewerExportsPrintsMailsAndMinesItsReport()
        {
            string viewer = await Get("Client/frmViewReports.aspx?ReportType=ReportItem&subReportName=Top_Pages");
            // Each export is reached through the address in its menu item. The CSV holds the page
            // and its count as quoted fields.
            Assert.Contains("\"/about.htm\",\"1\"", await Get(Link(viewer, "mnuExportCsv\"[^>]*><a href=\"/([^\"]+)\"")));
            Assert.Contains("\"v\":\"/about.htm\"", await Get(Link(viewer, "mnuExportJson\"[^>]*><a href=\"/([^\"]+)\"")));
            byte[] pdf = await site.Web.Client.GetByteArrayAsync(Link(viewer, "mnuExportPdf\"[^>]*><a href=\"/([^\"]+)\""));
            // A PDF file begins with the bytes %PDF.
            Assert.Equal("%PDF", System.Text.Encoding.ASCII.GetString(pdf, 0, 4));
            string preview = await Get(Link(viewer, "window.open\\(&#39;/([^&]+)&#39;"));
            // The preview passes the report request as a JavaScript string. Regex.Unescape turns
            // its backslash escapes back into characters before the request is put on the data
            // handler's path.
            Assert.Contains("\"/about.htm\"", await Get("Common/HttpHandlers/ReportData.ashx/" + Regex.Unescape(Link(preview, "GenerateReportItem\\(\"([^\"]+)\"\\)")) + "&outputFormat=json"));

            // Data mining of a page: the entry pages of the visits that saw /index.htm.
            Assert.Matches("relhref='/index.htm'.*\\s*<td[^>]*>2</td>", await Get("Client/frmViewReports.aspx?ReportType=Interactive&subReportName=INT_EntryPages&file=/index.htm"));

            // The report last viewed is mailed through the site's SMTP server.
            string mailbox = Path.Combine(Path.GetTempPath(), "ssmail-" + Guid.NewGuid().ToString("N"));
            int port = EvbeDexEventsFtpTests.FreePort();
            // aiosmtpd's Mailbox handler stores each message as a Maildir file in the folder's
            // "new" subfolder.
            var smtp = EvbeDexEventsFtpTests.StartPeer("-m aiosmtpd -n -l 127.0.0.1:" + port + " -c aiosmtpd.handlers.Mailbox " + mailbox, port);
            try
            {
                await site.PostBack("Client/frmEmailReportSettings.aspx", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave",
                    "txtFromAddress_SettingText=stats@example.test", "txtServerName_SettingText=127.0.0.1", "txtServerPort_SettingText=" + port);
                // Viewing the report at this point makes it the last one viewed, which is the
                // report the mail popup sends.
                await Get("Client/frmViewReports.aspx?ReportType=ReportItem&subReportName=Top_Pages");
                Assert.Contains("ClosePopup();", await site.PostBackText("Client/Popups/frmEmailReport.aspx", "__EVENTTARGET=ctl00$MPH$btnSend", "txtTo_SettingText=boss@example.test", "txtSubject_SettingText=Pages"));
                string[] mails = new string[0];
                // The mail may arrive after the postback has returned, so this polls every 100 ms
                // for up to 100 rounds, about ten seconds.
                for (int i = 0; i < 100 && mails.Length == 0; i++)
                {
                    Thread.Sleep(100);
                    mails = Directory.Exists(Path.Combine(mailbox, "new")) ? Directory.GetFiles(Path.Combine(mailbox, "new")) : mails;
                }
                string mail = File.ReadAllText(Assert.Single(mails));
                Assert.Contains("To: boss@example.test", mail);
                // The header search is case-sensitive and matches the lowercase form written here.
                // 33 is the header's length, so the slice starts just after it.
                string html = mail.Substring(mail.IndexOf("content-transfer-encoding: base64") + 33);
                // The base64 body ends at the first "--" of the MIME boundary, and whitespace is
                // removed before it is decoded as UTF-8.
                html = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Regex.Replace(html.Substring(0, html.IndexOf("--")), "\\s", "")));
                Assert.Contains("/about.htm", html);
            }
            finally
            {
                smtp.Kill();
                // Errors during deletion are ignored, so cleanup never hides the test's own
                // outcome.
                try { Directory.Delete(mailbox, true); } catch { }
            }
        }
    }
}
