/*
 * Exercises the admin popups over HTTP, on an HttpClient that keeps cookies and is signed in as
 * the system administrator through AdminPagesTests.PostBack. The FTP browser test starts a
 * pyftpdlib server on a free local port with EvbeDexEventsFtpTests' helpers, follows the tree's
 * callback URLs from the page to the XML feeds, and stops the server before its temporary folder
 * is deleted. The other tests seed a server or site through _web.WithConfig and remove it in a
 * finally block.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using RalveLia.Config;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// The admin popups (file browsers, server change, SEO retrieval) over HTTP, signed in as the system
    /// administrator (admin/admin), with the statistics service of this process as server 1.
    /// </summary>
    [Collection("WebServer")]
    public class AdminPopupsTests
    {
        private readonly WebRootFixture _web;
        /// <summary>
        /// Each test instance has its own client, so the login in the constructor is its own.
        /// </summary>
        private readonly HttpClient _client;

        public AdminPopupsTests(WebRootFixture web)
        {
            _web = web;
            _client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { BaseAddress = web.Client.BaseAddress, Timeout = TimeSpan.FromMinutes(3) };
            AdminPagesTests.PostBack(_client, "Login.aspx", "txtUsername=admin", "txtPassword=admin", "btnLogin=x").Wait();
        }

        [Fact]
        public async Task FtpBrowserListsTheServersFoldersAndFilesAndAWrongPasswordCannotConnect()
        {
            string dir = Path.Combine(Path.GetTempPath(), "ftpbrowse-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(dir, "logs"));
            File.WriteAllText(Path.Combine(dir, "readme.txt"), "x");
            File.WriteAllText(Path.Combine(dir, "logs", "ex240101.log"), "x");
            // A free port, then a local FTP server serving the temporary folder to the user stats
            // with the password secret.
            int port = EvbeDexEventsFtpTests.FreePort();
            Process ftp = EvbeDexEventsFtpTests.StartPeer("-m pyftpdlib -i 127.0.0.1 -p " + port + " -d " + dir + " -u stats -P secret", port);
            try
            {
                // s is the host, pt the port and u the user; the password is appended per request,
                // so the same query serves the right login and the wrong one.
                string query = "?s=127.0.0.1&pt=" + port + "&u=stats&p=";

                string page = await _client.GetStringAsync("Admin/Popups/frmFTPFileBrowser.aspx" + query + "secret&w=*.log");
                // The root feed's URL is read from the caTreeExpand call in the decoded page; the
                // leading "/" is left out of the match, so the URL resolves against the client's
                // base address.
                string rootFeed = Regex.Match(WebUtility.HtmlDecode(page), "caTreeExpand\\(this,'/(Admin/Popups/XmlForFTPFileBrowser.aspx[^']*)'").Groups[1].Value;
                string root = await _client.GetStringAsync(rootFeed);
                Assert.Contains("Text=\"readme.txt\"", root);
                // The logs folder's callback URL is HTML-decoded and is relative to Admin/Popups,
                // hence the prefix on the next request.
                string logsFeed = WebUtility.HtmlDecode(Regex.Match(root, "Text=\"logs\" [^>]*ContentCallbackUrl=\"([^\"]+)\"").Groups[1].Value);
                Assert.Contains("Text=\"ex240101.log\"", await _client.GetStringAsync("Admin/Popups/" + logsFeed));

                page = await _client.GetStringAsync("Admin/Popups/frmFTPFileBrowser.aspx" + query + "wrong&w=*.log");
                // A wrong password must make the browser report that it cannot connect.
                Assert.Contains("[Admin.Popups.frmFTPFileBrowser_ErrorUnableToConnect]", page);
            }
            finally
            {
                // The server is stopped and waited for before the folder it serves is deleted.
                ftp.Kill();
                ftp.WaitForExit();
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public async Task RemoteBrowserListsTheFoldersOfAFolderOfThisMachineThroughTheService()
        {
            // Server 1's service lists App_Data of the web root; its Config folder must appear and
            // the file PagePermissions.txt must not, since only folders are listed.
            string feed = await _client.GetStringAsync("Admin/Popups/XmlForRemoteFileBrowser.aspx?s=1&c=&d=" + WebUtility.UrlEncode(Path.Combine(_web.Root, "App_Data")));
            Assert.Contains("Text=\"Config\"", feed);
            Assert.DoesNotContain("PagePermissions.txt", feed);
        }

        [Fact]
        public async Task ServerChangeListsTheServersAndTakesTheChosenOne()
        {
            // A second server, so the list offers more than server 1.
            _web.WithConfig(() => new ConfigServer { ID = 17, Name = "Second", IP = "127.0.0.17" }.Save());
            try
            {
                string page = await _client.GetStringAsync("Admin/Popups/frmServerChange.aspx?server=1");
                // Opened with server=1, server 1 (Local) is preselected.
                Assert.Contains("<option selected=\"selected\" value=\"1\">Local</option>", page);
                Assert.Contains(">Second</option>", page);
                // Choosing server 17 and pressing OK returns the script that completes the change
                // in the opener.
                Assert.Contains("btnOK_Click();", await AdminPagesTests.PostBack(_client, "Admin/Popups/frmServerChange.aspx?server=1", "lstServer=17", "__EVENTTARGET=ctl00$BPH$btnOk"));
            }
            finally
            {
                _web.WithConfig(() => ConfigServer.Delete(17));
            }
        }

        [Fact]
        public async Task SeoRetrievalIsStartedAndShownFinished()
        {
            // SeoEnabled is set on site 81 so the retrieval popup can start a retrieval for it.
            _web.WithConfig(() => { new ConfigSite { ID = 81, Name = "seo.example", ServerID = 1 }.Save(); new ConfigSiteSettings { SiteID = 81, ServerID = 1, SeoEnabled = true }.Save(); });
            // The status file the retrieval leaves in the service's settings folder; it is deleted
            // in the finally block so later runs start without it.
            string status = Path.Combine(SStatSvc.Communication.SettingsController.SettingsDirectory, "81.seoretrieval.xml");
            try
            {
                Assert.Contains("[@RetrieveSeoMessage]", await _client.GetStringAsync("Admin/Popups/frmRetrieveSEO.aspx?SiteIDs=81"));
                Assert.Contains("ClosePopup();", await AdminPagesTests.PostBack(_client, "Admin/Popups/frmRetrieveSEO.aspx?SiteIDs=81", "__EVENTTARGET=ctl00$MPH$btnOk"));
                // Opened again after the start, the popup must report the previous retrieval as
                // completed.
                Assert.Contains("[@PreviousRetrievalCompleted]", await _client.GetStringAsync("Admin/Popups/frmRetrieveSEO.aspx?SiteIDs=81"));
            }
            finally
            {
                File.Delete(status);
                _web.WithConfig(() => ConfigSite.Delete(81));
            }
        }
    }
}
