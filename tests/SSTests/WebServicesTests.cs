using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Xml.Linq;
using RalveLia.Config;
using SeldeLin;
using SStatSvc;
using SStatSvc.Config;
using SStatSvc.Control;
using SStatSvc.Utility;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// A copy of the C# web root served by SeldeLin on a free port, beside the statistics service on tcp 50003.
    /// </summary>
    public sealed class WebRootFixture : IDisposable
    {
        public readonly string Root = Path.Combine(Path.GetTempPath(), "ssweb-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// The cookie container keeps the session cookie that SignIn gets; redirects are not
        /// followed, so a login's redirect can be seen.
        /// </summary>
        public readonly HttpClient Client;
        /// <summary>The authorization code the Query service's ExecuteQuery asks for (AppConfig.xml)</summary>
        public const string QueryCode = "query-code-0123456789";
        private readonly WebServer _server;

        /// <summary>
        /// Dispose stops the service only when this instance started it.
        /// </summary>
        private readonly bool _ownsService;

        /// <summary>
        /// xUnit builds collection fixtures through this public constructor, so the shared fixture
        /// always starts the service.
        /// </summary>
        public WebRootFixture() : this(true)
        {
        }

        /// <param name="startService">false when the collection's fixture already runs the statistics service</param>
        internal WebRootFixture(bool startService)
        {
            _ownsService = startService;
            // The source folder is looked for relative to the test output folder; if it is not
            // there, one level further up is tried.
            string source = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../011_SSWeb/src"));
            if (!Directory.Exists(source))
                source = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../011_SSWeb/src"));
            Copy(source, Root);
            // One processing server: the statistics service of this process.
            File.WriteAllText(Path.Combine(Root, "App_Data", "Config", "AppConfig.xml"),
                "<?xml version=\"1.0\" encoding=\"utf-8\"?><AppConfig><Settings><WebServiceAuthorizationCode>" + QueryCode + "</WebServiceAuthorizationCode><WelcomeWizardProgress>4</WelcomeWizardProgress></Settings>" +
                "<Servers><ConfigServer><ID>1</ID><Name>Local</Name><IP>127.0.0.1</IP><ServiceKey></ServiceKey></ConfigServer></Servers></AppConfig>");

            // The server settings get an empty service key to match the empty ServiceKey in the
            // config written above, and the saved site list is deleted, so the service starts with
            // no sites left over from earlier runs.
            ServerSettings.AssertLoaded();
            ServerSettings.Settings.ServiceKey = "";
            ServerSettings.Settings.Save();
            File.Delete(Path.Combine(Constants.AssemblyDirectory, "SiteList.dat"));
            if (startService)
            {
                ServiceWorker.StartService();
                // Waits up to 10 seconds for the collector to report that it has started.
                for (int i = 0; i < 200 && !SSCollect.Started; i++)
                    Thread.Sleep(50);
                Assert.True(ServiceWorker.RemotingStarted, "tcp port 50003 is taken by another process");
            }

            int port = EvbeDexEventsFtpTests.FreePort();
            _server = new WebServer(new AppSettingsData { ApplicationPath = Root, BoundIpAddress = "127.0.0.1", BoundPort = port });
            _server.Start();
            // Calls wait up to 60 seconds each.
            Client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer(), AllowAutoRedirect = false }) { BaseAddress = new Uri("http://127.0.0.1:" + port + "/"), Timeout = TimeSpan.FromSeconds(60) };
            // The web application's server check finds the service within its first rounds.
            for (int i = 0; i < 60 && Value(Call("ServerAdmin", "PingServer", "authUserName", "admin", "authPassword", "admin", "ServerID", "1"), "Result") != "true"; i++)
                Thread.Sleep(500);
        }

        /// <summary>
        /// Copies folders recursively, skipping any folder named obj at any depth. File.Copy does
        /// not overwrite, which the fresh Guid root allows.
        /// </summary>
        private static void Copy(string from, string to)
        {
            Directory.CreateDirectory(to);
            foreach (string file in Directory.GetFiles(from))
                File.Copy(file, Path.Combine(to, Path.GetFileName(file)));
            foreach (string dir in Directory.GetDirectories(from))
                if (Path.GetFileName(dir) != "obj")
                    Copy(dir, Path.Combine(to, Path.GetFileName(dir)));
        }

        /// <summary>
        /// Calls a web method by HTTP POST and returns its XML answer
        /// </summary>
        public XElement Call(string service, string method, params string[] nameValues)
        {
            // nameValues alternates names and values, so it needs an even count. Pairs keep their
            // order and a name may repeat, as ExecuteQuery's keyValuePairs do.
            var form = new List<KeyValuePair<string, string>>();
            for (int i = 0; i < nameValues.Length; i += 2)
                form.Add(new KeyValuePair<string, string>(nameValues[i], nameValues[i + 1]));
            HttpResponseMessage response = Client.PostAsync("Services/" + service + ".asmx/" + method, new FormUrlEncodedContent(form)).Result;
            string body = response.Content.ReadAsStringAsync().Result;
            // A failing status fails the test with the method name and the answer body in the
            // message.
            Assert.True(response.IsSuccessStatusCode, method + ": " + body);
            return XElement.Parse(body);
        }

        /// <summary>
        /// Signs in through Login.aspx, keeping the session cookie in the client
        /// </summary>
        public void SignIn(string site, string user, string password)
        {
            // Collects every named input of the login page with its HTML-decoded value, hidden
            // state fields included, and puts the site, user and password into the fields whose
            // names end as expected.
            string page = Client.GetStringAsync("Login.aspx").Result;
            var form = new Dictionary<string, string>();
            foreach (System.Text.RegularExpressions.Match m in System.Text.RegularExpressions.Regex.Matches(page, "<input[^>]*name=\"([^\"]+)\"[^>]*?(?:value=\"([^\"]*)\")?[^>]*>"))
            {
                string name = m.Groups[1].Value;
                form[name] = name.EndsWith("txtSiteID") ? site : name.EndsWith("txtUsername") ? user : name.EndsWith("txtPassword") ? password : WebUtility.HtmlDecode(m.Groups[2].Value);
            }
            HttpResponseMessage posted = Client.PostAsync("Login.aspx", new FormUrlEncodedContent(form)).Result;
            // A successful login answers with a redirect, which the client does not follow.
            Assert.Equal(HttpStatusCode.Redirect, posted.StatusCode);
        }

        /// <summary>
        /// Runs the action on the web root's configuration (App_Data/Config) instead of the tests' own.
        /// </summary>
        public void WithConfig(Action action)
        {
            // ConfigPath is static, so it is reset to null in the finally block even when the
            // action throws.
            AppConfigFile.ConfigPath = Path.Combine(Root, "App_Data", "Config");
            try { action(); }
            finally { AppConfigFile.ConfigPath = null; }
        }

        /// <summary>
        /// Matches by local name only, so any XML namespace is ignored; it returns the first match
        /// in document order, or null when nothing matches.
        /// </summary>
        public static string Value(XElement result, string name)
        {
            foreach (XElement e in result.Descendants())
                if (e.Name.LocalName == name)
                    return e.Value;
            return null;
        }

        public void Dispose()
        {
            _server.Stop();
            if (_ownsService)
                StatsServiceCoreTests.StopService();
            // A failure to delete the copied web root is ignored.
            try { Directory.Delete(Root, true); } catch { }
        }
    }

    /// <summary>
    /// xUnit builds one WebRootFixture for all classes in the "WebServer" collection before their
    /// first test and disposes it after their last.
    /// </summary>
    [CollectionDefinition("WebServer")]
    public class WebServerCollection : ICollectionFixture<WebRootFixture>
    {
    }

    [Collection("WebServer")]
    public class WebServicesTests
    {
        /// <summary>
        /// The admin credentials that With puts before every call's own fields.
        /// </summary>
        private static readonly string[] Auth = { "authUserName", "admin", "authPassword", "admin" };
        private readonly WebRootFixture _web;

        public WebServicesTests(WebRootFixture web)
        {
            _web = web;
        }

        private static string[] With(params string[] more)
        {
            var l = new List<string>(Auth);
            l.AddRange(more);
            return l.ToArray();
        }

        /// <summary>
        /// The site owner is "owner" plus the id, with the password "pw" plus the id; the export
        /// test signs in with these, and the user test expects the owner in the user list. The data
        /// folder lies under the copied root, so it is deleted with it.
        /// </summary>
        internal XElement AddSite(int id, string name, string logDir)
        {
            return _web.Call("SiteAdmin", "AddSite2", With("soUserName", "owner" + id, "soPassword", "pw" + id, "soFirstName", "Site", "soLastName", "Owner",
                "ServerID", "1", "SiteID", id.ToString(), "DomainName", name, "LogDirectory", logDir, "LogFormat", "W3Cex", "LogWildcard", "*.log",
                "LogDaysBeforeDelete", "-1", "SmarterLogDirectory", Path.Combine(_web.Root, "data"), "SmarterLogMonthsBeforeDelete", "-1",
                "ExportPath", "", "ExportPathURL", "", "TimeZoneIndex", "-1"));
        }

        internal XElement DeleteSite(int id)
        {
            return _web.Call("SiteAdmin", "DeleteSite", With("SiteID", id.ToString(), "DeleteFiles", "true"));
        }

        [Fact]
        public void SiteAdmin_AddsGetsListsUpdatesAndDeletesASite()
        {
            Assert.Equal("true", WebRootFixture.Value(AddSite(21, "one.example", "/tmp/none"), "Result"));
            XElement dup = AddSite(21, "again.example", "/tmp/none");
            // A second AddSite with the same id must fail.
            Assert.Equal("false", WebRootFixture.Value(dup, "Result"));
            // The free edition runs one site, so the licence limit answers before the duplicate check.
            Assert.Equal("-409", WebRootFixture.Value(dup, "ResultCode"));

            Assert.Equal("one.example", WebRootFixture.Value(_web.Call("SiteAdmin", "GetSite2", With("SiteID", "21")), "DomainName"));
            Assert.Contains("one.example", _web.Call("SiteAdmin", "GetAllSites2", With("IncludeDetails", "false")).ToString());
            XElement updated = _web.Call("SiteAdmin", "UpdateSite2", With("SiteID", "21", "DomainName", "two.example", "LogDirectory", "/tmp/none", "LogFormat", "W3Cex",
                "LogWildcard", "*.log", "LogDaysBeforeDelete", "-1", "SmarterLogDirectory", Path.Combine(_web.Root, "data"), "SmarterLogMonthsBeforeDelete", "-1",
                "ExportPath", "", "ExportPathURL", "", "TimeZoneIndex", "-1"));
            Assert.Equal("true", WebRootFixture.Value(updated, "Result"));
            Assert.Equal("two.example", WebRootFixture.Value(_web.Call("SiteAdmin", "GetSite2", With("SiteID", "21")), "DomainName"));
            // The old UpdateSite takes an ID of the old zone list: 7 is Chihuahua, La Paz, Mazatlan.
            Assert.Equal("true", WebRootFixture.Value(_web.Call("SiteAdmin", "UpdateSite", With("SiteID", "21", "DomainName", "two.example", "LogDirectory", "/tmp/none", "LogFormat", "W3Cex",
                "LogWildcard", "*.log", "LogDaysBeforeDelete", "-1", "SmarterLogDirectory", Path.Combine(_web.Root, "data"), "SmarterLogMonthsBeforeDelete", "-1",
                "ExportPath", "", "ExportPathURL", "", "TimeZoneID", "7")), "Result"));
            // GetSite2 answers with TimeZoneIndex, which numbers zones differently from
            // UpdateSite's TimeZoneID; for ID 7 the test expects 13.
            Assert.Equal("13", WebRootFixture.Value(_web.Call("SiteAdmin", "GetSite2", With("SiteID", "21")), "TimeZoneIndex"));

            Assert.Equal("true", WebRootFixture.Value(DeleteSite(21), "Result"));
            XElement unknown = _web.Call("SiteAdmin", "GetSite2", With("SiteID", "21"));
            // After the delete, the site is unknown.
            Assert.Equal("false", WebRootFixture.Value(unknown, "Result"));
        }

        [Fact]
        public void UserAdmin_AddsGetsListsDeletesAndValidatesUsers()
        {
            AddSite(22, "users.example", "/tmp/none");
            try
            {
                Assert.Equal("true", WebRootFixture.Value(_web.Call("UserAdmin", "AddUser", With("SiteID", "22", "UserName", "ann", "Password", "secret", "FirstName", "Ann", "LastName", "Lee", "IsAdmin", "false")), "Result"));
                Assert.Equal("Ann", WebRootFixture.Value(_web.Call("UserAdmin", "GetUser", With("SiteID", "22", "UserName", "ann")), "FirstName"));
                string list = _web.Call("UserAdmin", "GetUsers", With("SiteID", "22")).ToString();
                Assert.Contains("ann", list);
                Assert.Contains("owner22", list);

                Assert.Equal("true", WebRootFixture.Value(_web.Call("UserAdmin", "ValidateLogin", With("SiteID", "22", "UserName", "ann", "Password", "secret")), "Result"));
                Assert.Equal("false", WebRootFixture.Value(_web.Call("UserAdmin", "ValidateLogin", With("SiteID", "22", "UserName", "ann", "Password", "wrong")), "Result"));

                Assert.Equal("true", WebRootFixture.Value(_web.Call("UserAdmin", "DeleteUser", With("SiteID", "22", "UserName", "ann")), "Result"));
                // Looks for "ann" as a whole element value, so other text that contains "ann" does
                // not count.
                Assert.DoesNotContain(">ann<", _web.Call("UserAdmin", "GetUsers", With("SiteID", "22")).ToString());
            }
            finally
            {
                DeleteSite(22);
            }
        }

        [Fact]
        public void ServerAdmin_ListsAddsPingsAndDeletesServers()
        {
            // Server 1 comes from the config written by the fixture.
            Assert.Contains("127.0.0.1", _web.Call("ServerAdmin", "GetServers", Auth).ToString());
            Assert.Equal("true", WebRootFixture.Value(_web.Call("ServerAdmin", "PingServer", With("ServerID", "1")), "Result"));

            Assert.Equal("true", WebRootFixture.Value(_web.Call("ServerAdmin", "AddServer", With("ServerID", "2", "ServerIP", "127.0.0.2", "ServerName", "Second")), "Result"));
            Assert.Contains("Second", _web.Call("ServerAdmin", "GetServers", Auth).ToString());
            // The test expects ResultCode -2 for a server IP that is not an address.
            Assert.Equal("-2", WebRootFixture.Value(_web.Call("ServerAdmin", "UpdateServer", With("ServerID", "2", "ServerIP", "second", "ServerName", "Second")), "ResultCode"));
            Assert.Equal("true", WebRootFixture.Value(_web.Call("ServerAdmin", "DeleteServer", With("ServerID", "2")), "Result"));
            Assert.DoesNotContain("Second", _web.Call("ServerAdmin", "GetServers", Auth).ToString());
            // A wrong admin password makes the ping answer false.
            Assert.Equal("false", WebRootFixture.Value(_web.Call("ServerAdmin", "PingServer", With("authPassword", "wrong", "ServerID", "1")), "Result"));
        }

        [Fact]
        public void ImportedLog_AnswersStatisticsAndExportsAsJsonCsvAndPdf()
        {
            string logs = Path.Combine(_web.Root, "logs23");
            Directory.CreateDirectory(logs);
            // Four requests, all with status 200: 1000 + 500 + 2000 + 1000 = 4500 bytes, three
            // .htm views, and two visitors.
            File.WriteAllText(Path.Combine(logs, "ex200314.log"), "#Fields: date time c-ip cs-method cs-uri-stem cs-uri-query sc-status sc-bytes cs(User-Agent)\n" +
                "2020-03-14 10:00:00 192.168.1.10 GET /index.htm - 200 1000 Mozilla/5.0\n2020-03-14 10:00:05 192.168.1.10 GET /logo.gif - 200 500 Mozilla/5.0\n" +
                "2020-03-14 10:01:00 192.168.1.10 GET /about.htm - 200 2000 Mozilla/5.0\n2020-03-14 11:00:00 192.168.1.11 GET /index.htm - 200 1000 Mozilla/5.0\n");
            Assert.Equal("true", WebRootFixture.Value(AddSite(23, "stats.example", logs), "Result"));
            try
            {
                // Adding the site sent it to the service; the service imports its logs.
                SiteSettings site = ServiceWorker.AllSiteSettings.First(x => x.SiteID == 23);
                // The gather is run here directly rather than waiting for the service's own
                // schedule.
                var gather = new TaskThread_Gather(site);
                gather.StartProcessing();
                for (int i = 0; i < 600 && !gather.IsDone; i++)
                    Thread.Sleep(100);

                XElement activity = _web.Call("Statistics", "GetActivityForSite", With("SiteID", "23", "StartDate", "2020-03-14", "EndDate", "2020-03-14"));
                Assert.Equal(new[] { "4", "3", "2" }, new[] { "Hits", "Views", "Visits" }.Select(n => WebRootFixture.Value(activity, n)));
                // Diagnostics asks the service for the state of its sites: the imported site is idle again.
                XElement status = _web.Call("Diagnostics", "GetSiteStatusForServer", With("ServerID", "1"));
                // Only site 23's status row is checked; it has to be Idle.
                Assert.Contains(status.Descendants().Where(e => e.Name.LocalName == "SiteStatusResult"), e => WebRootFixture.Value(e, "SiteID") == "23" && WebRootFixture.Value(e, "StatusCode") == "Idle");
                // The Query service runs the service's query functions over the same log; ExecuteQuery needs AppConfig.xml's authorization code.
                Assert.Contains("/Activity/Totals", _web.Call("Query", "AvailableQueries", Auth).ToString());
                Assert.Contains("DateStart", _web.Call("Query", "AvailableQueriesWithInputs", Auth).ToString());
                // keyValuePairs repeats, one pair of field and value each time.
                string[] query = With("queryName", "/Activity/Totals", "keyValuePairs", "SiteID=23", "keyValuePairs", "DateStart=2020-03-14", "keyValuePairs", "DateStop=2020-03-14", "keyValuePairs", "ServerID=1", "keyValuePairs", "GroupBy=ByDay");
                XElement totals = _web.Call("Query", "ExecuteQuery", query.Concat(new[] { "authorizationCode", WebRootFixture.QueryCode }).ToArray());
                Assert.Equal(new[] { "4", "3", "2", "4500" }, new[] { "Hits", "Views", "Visits", "BandwidthBytes" }.Select(n => WebRootFixture.Value(totals, n)));
                // The body is posted raw so that a wrong authorization code is sent; only the text
                // of the answer is checked, not its status.
                HttpResponseMessage refused = _web.Client.PostAsync("Services/Query.asmx/ExecuteQuery", new StringContent("authUserName=admin&authPassword=admin&authorizationCode=wrong-code-0123456789&queryName=/Activity/Totals&keyValuePairs=SiteID%3D23",
                    System.Text.Encoding.UTF8, "application/x-www-form-urlencoded")).Result;
                Assert.Contains("Authentication failure", refused.Content.ReadAsStringAsync().Result);

                XElement bandwidth = _web.Call("Bandwidth", "GetForSite", With("SiteID", "23", "StartDate", "2020-03-14", "EndDate", "2020-03-14", "ServerID", "1"));
                Assert.Equal("4500", WebRootFixture.Value(bandwidth, "Bandwidth"));
                XElement server = _web.Call("Bandwidth", "GetForServer", With("ServerID", "1", "StartDate", "2020-03-14", "EndDate", "2020-03-14"));
                Assert.Contains(server.Descendants().Where(e => e.Name.LocalName == "BandwidthResult"), e => WebRootFixture.Value(e, "SiteID") == "23" && WebRootFixture.Value(e, "Bandwidth") == "4500");

                // The report data handler exports the report as JSON, CSV and PDF to a signed-in user of the site.
                string report = "Common/HttpHandlers/ReportData.ashx/Top_Pages?siteID=23&dateBegin=2020-03-14&dateEnd=2020-03-14&outputFormat=";
                // Without a signed-in user the handler answers 403.
                Assert.Equal(HttpStatusCode.Forbidden, _web.Client.GetAsync(report + "json").Result.StatusCode);
                // Signs in with the owner account that AddSite created for site 23.
                _web.SignIn("23", "owner23", "pw23");
                string json = _web.Client.GetStringAsync(report + "json").Result;
                Assert.Contains("\"v\":\"/about.htm\"", json);
                string csv = _web.Client.GetStringAsync(report + "csv").Result;
                Assert.Contains("\"/about.htm\",\"1\"", csv);
                byte[] pdf = _web.Client.GetByteArrayAsync(report + "pdf").Result;
                // A PDF file starts with the four ASCII bytes "%PDF".
                Assert.Equal("%PDF", System.Text.Encoding.ASCII.GetString(pdf, 0, 4));
            }
            finally
            {
                DeleteSite(23);
            }
        }

        [Fact]
        public void ProductInfo_RealTimeUpdatesAndServicesDocumentationAnswer()
        {
            XElement product = _web.Call("ProductInfo", "GetProductInfo", Auth);
            Assert.Equal("Free", WebRootFixture.Value(product, "FeatureSet"));
            Assert.NotEmpty(WebRootFixture.Value(product, "ProductName"));
            // The version must be three dot-separated numbers.
            Assert.Matches("^\\d+\\.\\d+\\.\\d+$", WebRootFixture.Value(product, "ProductVersion"));
            XElement licence = _web.Call("ProductInfo", "GetLicenseInfo", Auth);
            // A missing LicenseKey element counts the same as an empty one.
            Assert.Equal("", WebRootFixture.Value(licence, "LicenseKey") ?? "");
            // A foreign key is not stored, and with no key stored activation is refused.
            Assert.Equal("-1", WebRootFixture.Value(_web.Call("ProductInfo", "SetLicenseKey", With("key", "ABCD-1234")), "ResultCode"));
            XElement activation = _web.Call("ProductInfo", "ActivateLicenseKey", With("UserName", "someone@example.org", "Password", "password"));
            Assert.Equal(new[] { "false", "1" }, new[] { "Result", "ResultCode" }.Select(n => WebRootFixture.Value(activation, n))); // NoLicenseKey

            // The shell's script calls the real-time service through its script proxy (JSON).
            HttpResponseMessage updates = _web.Client.PostAsync("Services/svcRealTimeService.asmx/GetUpdates", new StringContent("{\"realTimeUpdateKey\":\"\"}", System.Text.Encoding.UTF8, "application/json")).Result;
            Assert.Contains("\"notLoggedIn\":false", updates.Content.ReadAsStringAsync().Result);

            string docs = _web.Client.GetStringAsync("Services/Default.aspx").Result;
            Assert.Contains("GetSiteStatusForServer", docs);
            Assert.Contains("ExecuteQuery", docs);
        }

        [Fact]
        public void GlobalUpdate_AppliesASettingToEverySite()
        {
            AddSite(24, "global.example", "/tmp/none");
            try
            {
                // A SOAP 1.1 envelope setting three fields for every site; the SOAPAction header
                // names the method to call.
                string soap = "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" +
                    "<UpdateAllDomainSettings xmlns=\"http://tempuri.org/SSWeb/svcGlobalUpdate\"><AuthUserName>admin</AuthUserName><AuthPassword>admin</AuthPassword>" +
                    "<fields><DomainSettingFieldStruct><name>SmarterLogMaxMonths</name><val>7</val></DomainSettingFieldStruct>" +
                    "<DomainSettingFieldStruct><name>DefaultReportRangeDays</name><val>14</val></DomainSettingFieldStruct>" +
                    "<DomainSettingFieldStruct><name>AccuracyThreshold</name><val>3</val></DomainSettingFieldStruct></fields></UpdateAllDomainSettings></soap:Body></soap:Envelope>";
                var request = new HttpRequestMessage(HttpMethod.Post, "Services/svcGlobalUpdate.asmx") { Content = new StringContent(soap, System.Text.Encoding.UTF8, "text/xml") };
                request.Headers.Add("SOAPAction", "\"http://tempuri.org/SSWeb/svcGlobalUpdate/UpdateAllDomainSettings\"");
                string answer = _web.Client.SendAsync(request).Result.Content.ReadAsStringAsync().Result;
                Assert.Equal("true", WebRootFixture.Value(XElement.Parse(answer), "Result"));
                // The update runs in the background, so the status is polled for up to 10 seconds
                // while isRunning is "true"; this service takes AuthUserName and AuthPassword with
                // capitals.
                for (int i = 0; i < 100 && WebRootFixture.Value(_web.Call("svcGlobalUpdate", "GetGlobalUpdateStatus", "AuthUserName", "admin", "AuthPassword", "admin"), "isRunning") == "true"; i++)
                    Thread.Sleep(100);
                // The SmarterLogMaxMonths field shows up in GetSite2 as
                // SmarterLogMonthsBeforeDelete.
                Assert.Equal("7", WebRootFixture.Value(_web.Call("SiteAdmin", "GetSite2", With("SiteID", "24")), "SmarterLogMonthsBeforeDelete"));
                // The user and site settings are read from the copied web root's config rather
                // than the tests' own.
                _web.WithConfig(() => Assert.Equal(14, ConfigUser.GetOne(24, "owner24").DefaultReportRangeDays));
                _web.WithConfig(() => Assert.Equal(3, ConfigSiteSettings.GetOne(24).AccuracyThreshold));
            }
            finally
            {
                DeleteSite(24);
            }
        }

        [Fact]
        public void WebApi_PingAndSitesListCreateGetDelete()
        {
            Assert.Contains("ok", _web.Client.GetStringAsync("api/ping").Result);

            // The JSON site carries one owner user and one log location.
            string site = "{\"Id\":25,\"ServerId\":1,\"Name\":\"api.example\",\"WebsiteUrl\":\"api.example\",\"Users\":[{\"Username\":\"apiowner\",\"Password\":\"pw\",\"FirstName\":\"A\",\"LastName\":\"B\",\"IsAdmin\":true}],\"LogLocations\":[{\"PhysicalPath\":\"/srv/api-logs\",\"FileWildcard\":\"*.log\",\"MaxDays\":-1}]}";
            HttpResponseMessage created = _web.Client.PostAsync("api/sites", new StringContent(site, System.Text.Encoding.UTF8, "application/json")).Result;
            Assert.Equal(HttpStatusCode.Created, created.StatusCode);
            Assert.Contains("api.example", _web.Client.GetStringAsync("api/sites").Result);
            Assert.Contains("/srv/api-logs", _web.Client.GetStringAsync("api/sites/25").Result);
            // The service was given the site with its log folder.
            Assert.Equal("/srv/api-logs", ServiceWorker.AllSiteSettings.First(x => x.SiteID == 25).LogFilePath);
            // Posting the same id again answers 409 Conflict.
            Assert.Equal(HttpStatusCode.Conflict, _web.Client.PostAsync("api/sites", new StringContent(site, System.Text.Encoding.UTF8, "application/json")).Result.StatusCode);

            Assert.True(_web.Client.DeleteAsync("api/sites/25").Result.IsSuccessStatusCode);
            // After the delete, the site answers 404.
            Assert.Equal(HttpStatusCode.NotFound, _web.Client.GetAsync("api/sites/25").Result.StatusCode);
        }
    }

    [Collection("WebServer")]
    public class ServiceCommunicationThreadTests
    {
        [Fact]
        public void BackgroundThread_SendsTheSiteListToTheService()
        {
            // This fixture gets its own web root copy and web server but reuses the service that
            // the collection's fixture started, so disposing it stops only its web server.
            using (var web = new WebRootFixture(false))
            {
                // Adding a site sends it at once; the service then forgets it.
                Assert.Equal("true", WebRootFixture.Value(web.Call("SiteAdmin", "AddSite2", "authUserName", "admin", "authPassword", "admin", "soUserName", "bg", "soPassword", "pw",
                    "soFirstName", "B", "soLastName", "G", "ServerID", "1", "SiteID", "30", "DomainName", "bg.example", "LogDirectory", "/tmp/none", "LogFormat", "W3Cex",
                    "LogWildcard", "*.log", "LogDaysBeforeDelete", "-1", "SmarterLogDirectory", Path.Combine(web.Root, "data"), "SmarterLogMonthsBeforeDelete", "-1",
                    "ExportPath", "", "ExportPathURL", "", "TimeZoneIndex", "-1"), "Result"));
                // The site is removed from the service's list under the lock, so that only the
                // background thread's resend can bring it back.
                lock (ServiceWorker.AllSiteSettingsLocker)
                    ServiceWorker.AllSiteSettings = ServiceWorker.AllSiteSettings.Where(x => x.SiteID != 30).ToArray();

                // The thread's first round, 15 seconds after the start, sends every site of the server again.
                for (int i = 0; i < 90 && !ServiceWorker.AllSiteSettings.Any(x => x.SiteID == 30); i++)
                    Thread.Sleep(500);
                Assert.Contains(ServiceWorker.AllSiteSettings, x => x.SiteID == 30 && x.DomainName == "bg.example");
                // Deletes the site again without checking the answer.
                web.Call("SiteAdmin", "DeleteSite", "authUserName", "admin", "authPassword", "admin", "SiteID", "30", "DeleteFiles", "true");
            }
        }
    }
}
