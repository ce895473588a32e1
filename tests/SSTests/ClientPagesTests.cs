using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using EvbeDex.Events;
using RalveLia.Config;
using RalveLia.Config.Events;
using RalveLia.Data.Events;
using SeldeLin;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// A copy of 011_SSWeb/src served by SeldeLin, with a site administrator signed in.
    /// </summary>
    public sealed class ClientSite : IDisposable
    {
        private readonly string _root = Path.Combine(Path.GetTempPath(), "ssclient-" + Guid.NewGuid().ToString("N"));
        private readonly WebServer _server;
        public readonly HttpClient Client;

        /// <summary>
        /// Site 1 (example.com) with its owner "own", the administrator "ann" (signed in) and the user "bob";
        /// one web root for the whole class.
        /// </summary>
        public ClientSite()
        {
            string src = AppDomain.CurrentDomain.BaseDirectory;
            while (!Directory.Exists(Path.Combine(src, "011_SSWeb", "src")))
                src = Path.GetDirectoryName(src);
            src = Path.Combine(src, "011_SSWeb", "src");
            foreach (string file in Directory.GetFiles(src, "*", SearchOption.AllDirectories))
            {
                string rel = file.Substring(src.Length + 1);
                if (rel.StartsWith("obj" + Path.DirectorySeparatorChar) || rel.EndsWith(".cs") || rel.EndsWith(".vb"))
                    continue;
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(_root, rel)));
                File.Copy(file, Path.Combine(_root, rel));
            }
            AppConfigFile.ConfigPath = Path.Combine(_root, "App_Data", "Config");
            ConfigSettings settings = AppConfigFile.Settings;
            settings.WelcomeWizardProgress = 3;
            AppConfigFile.Settings = settings;
            new ConfigSite { ID = 1, Name = "example.com" }.Save();
            new ConfigSiteSettings { SiteID = 1 }.Save();
            new ConfigUser { SiteID = 1, UserName = "own", Password = "pw", IsSiteOwner = true }.Save();
            new ConfigUser { SiteID = 1, UserName = "ann", Password = "pw", SecurityLevel = "Admin" }.Save();
            new ConfigUser { SiteID = 1, UserName = "bob", Password = "pw" }.Save();
            // A fired event's alert action leaves a reminder for the owner of the notification profile
            // (before the site starts, which keeps reminders in memory from then on).
            ConfigUser ann = ConfigUser.GetOne(1, "ann");
            EventProfileHandler.CheckForDefault(ann, EventEntityBase.AccessLevelType.UserLevel);
            var action = new EventAction("AlertAction", "@EventAction_Alert");
            action.Inputs.Add(new ActionInput("", "alertprofileguid", EventProfileHandler.GetAll(ann, EventEntityBase.AccessLevelType.UserLevel).Single().GUID));
            action.Inputs.Add(new ActionInput("", "alertsubject", "Folder permissions invalid"));
            EventActions.AlertAction(null, action, new List<EventArgument>());
            string reminders = Path.Combine(AppConfigFile.ConfigPath, "Events", "EventReminders.xml");
            for (int i = 0; i < 50 && !(File.Exists(reminders) && File.ReadAllText(reminders).Contains("Folder permissions invalid")); i++)
                System.Threading.Thread.Sleep(100);

            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            _server = new WebServer(new AppSettingsData { ApplicationPath = _root, BoundIpAddress = "127.0.0.1", BoundPort = port });
            _server.Start();
            Client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { BaseAddress = new Uri("http://127.0.0.1:" + port + "/"), Timeout = TimeSpan.FromMinutes(3) };
            HttpResponseMessage shell = PostBack("Login.aspx", "txtSiteID=example.com", "txtUsername=ann", "txtPassword=pw", "btnLogin=x").Result;
            Assert.EndsWith("/Default.aspx", shell.RequestMessage.RequestUri.AbsolutePath);
        }

        /// <summary>
        /// Posts the page's form back with the given fields (matched by the end of their names).
        /// </summary>
        public async Task<string> PostBackText(string url, params string[] fields)
        {
            return await (await PostBack(url, fields)).Content.ReadAsStringAsync();
        }

        public Task<HttpResponseMessage> PostBack(string url, params string[] fields)
        {
            return PostBack(Client, url, fields);
        }

        public static async Task<HttpResponseMessage> PostBack(HttpClient client, string url, params string[] fields)
        {
            string page = await client.GetStringAsync(url);
            Dictionary<string, string> form = new Dictionary<string, string>();
            foreach (Match m in Regex.Matches(page, "<input type=\"hidden\" name=\"([^\"]+)\" id=\"[^\"]*\" value=\"([^\"]*)\""))
                form[m.Groups[1].Value] = WebUtility.HtmlDecode(m.Groups[2].Value);
            List<string> names = Regex.Matches(page, "name=\"([^\"]+)\"").Cast<Match>().Select(m => m.Groups[1].Value).ToList();
            foreach (string field in fields)
            {
                string[] kv = field.Split(new[] { '=' }, 2);
                form[names.FirstOrDefault(n => n.EndsWith(kv[0])) ?? kv[0]] = kv[1];
            }
            return await client.PostAsync(url, new FormUrlEncodedContent(form));
        }

        public void Dispose()
        {
            _server.Stop();
            AppConfigFile.ConfigPath = null;
            Directory.Delete(_root, true);
        }
    }

    /// <summary>
    /// The C# web UI's client pages, used by a site administrator.
    /// </summary>
    [Collection("WebServer")]
    public class ClientPagesTests : IClassFixture<ClientSite>
    {
        private readonly ClientSite site;

        public ClientPagesTests(ClientSite site)
        {
            this.site = site;
        }

        [Fact]
        public async Task UsersListedAndDeletedButNotTheOwnerOrTheSignedInAccount()
        {
            string list = await site.Client.GetStringAsync("Client/frmUsers.aspx");
            Assert.Contains("bob", list);

            const string delete = "__EVENTTARGET=ctl00$MPH$menuItems", click = "__EVENTARGUMENT=ctl00$MPH$menuItems$btnDelete";
            Assert.Contains("[Client.frmUsers_ErrorCannotDeletePrimaryAdmin]", await site.PostBackText("Client/frmUsers.aspx", delete, click, "ctl00_MPH_HyperGrid1_CB_own=on"));
            Assert.Contains("[Client.frmUsers_ErrorCannotDeleteCurrent]", await site.PostBackText("Client/frmUsers.aspx", delete, click, "ctl00_MPH_HyperGrid1_CB_ann=on"));
            await site.PostBack("Client/frmUsers.aspx", delete, click, "ctl00_MPH_HyperGrid1_CB_bob=on");
            Assert.Null(ConfigUser.GetOne(1, "bob"));
            Assert.NotNull(ConfigUser.GetOne(1, "own"));
        }

        [Fact]
        public async Task FilterSetSavedAndListed()
        {
            await site.PostBack("Client/Modals/frmFilterSet.aspx", "txtName_SettingText=Pages only", "txtFiltersExclude_SettingText=/images/", "__EVENTTARGET=ctl00$MPH$btnSave");
            FilterSet saved = ConfigUser.GetOne(1, "ann").filterSets.Single();
            Assert.Equal("Pages only", saved.name);
            Assert.Equal(new[] { "/images/" }, saved.filters);
            Assert.Contains("Pages only", await site.Client.GetStringAsync("Client/frmFilterSets.aspx"));
        }

        [Fact]
        public async Task UserAddedPasswordChangedSkinChosenAndWelcomeDone()
        {
            const string menu = "__EVENTTARGET=ctl00$MPH$menuItems";
            await site.PostBack("Client/frmUser.aspx", menu, "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave", "txtUserName_SettingText=cid",
                "txtEmailAddress_SettingText=cid@example.com", "txtNewPassword_SettingText=p1", "txtNewPasswordConfirmed_SettingText=p1");
            Assert.Equal("p1", ConfigUser.GetOne(1, "cid").Password);

            const string change = "__EVENTTARGET=ctl00$MPH$SaveTextImageButton";
            Assert.Contains("[Client.frmChangePW_ErrorOldPWIncorrect]", await site.PostBackText("Client/frmChangePW.aspx", change, "OldPassword=wrong", "txtPass1=n1", "txtPass2=n1"));
            await site.PostBack("Client/frmChangePW.aspx", change, "OldPassword=pw", "txtPass1=n1", "txtPass2=n1");
            Assert.Equal("n1", ConfigUser.GetOne(1, "ann").Password);

            await site.PostBack("Client/frmSkins.aspx", menu, "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave", "lstSkins_SettingDropDown=Default", "chkEnable_SettingCheck=on");
            Assert.Equal("Default", ConfigSiteSettings.GetOne(1).Skin);
            Assert.True(ConfigSiteSettings.GetOne(1).AllowSkinOverrideByUser);

            HttpResponseMessage done = await site.PostBack("Client/frmWelcome.aspx", "__EVENTTARGET=ctl00$MPH$btnSave", "txtEmailAddress_SettingText=ann@example.com");
            Assert.EndsWith("/Default.aspx", done.RequestMessage.RequestUri.AbsolutePath, StringComparison.OrdinalIgnoreCase);
            Assert.Equal("ann@example.com", ConfigUser.GetOne(1, "ann").EmailForPasswordRecovery);
        }

        [Fact]
        public async Task ProcessingRulePopupsSaveAndClose()
        {
            const string save = "__EVENTTARGET=ctl00$MPH$btnSave";
            Assert.Contains("ClosePopup();", await site.PostBackText("Client/Popups/frmImportFilter.aspx?UniqueID=u1", save, "lstType_SettingDropDown=EX-IP", "txtIPAddress_SettingText=10.0.0.1"));
            Assert.Contains("ClosePopup();", await site.PostBackText("Client/Popups/frmImportDynamicPage.aspx?UniqueID=u1", save, "lstMatchOption_SettingDropDown=ExactMatch", "txtPage_SettingText=/search.aspx", "txtQueryStringVariables_SettingText=q"));
            Assert.Contains("ClosePopup();", await site.PostBackText("Client/Popups/frmPageAlias.aspx?UniqueID=u1", save, "txtPage_SettingText=/index.htm", "txtAlias_SettingText=Home"));
        }

        [Fact]
        public async Task SeoKeywordAndCompetitorAddedFromTheirPopups()
        {
            const string save = "__EVENTTARGET=ctl00$MPH$btnSave";
            Assert.Contains("ClosePopup();", await site.PostBackText("Client/Popups/frmSeoKeyword.aspx?UniqueID=u1", save, "txtSearchPhraseAdd_SettingText=web logs", "chkEnabled_SettingCheck=on"));
            Assert.Contains("ClosePopup();", await site.PostBackText("Client/Popups/frmSeoCompetitor.aspx?UniqueID=u1", save, "txtName_SettingText=Rival", "txtUrl_SettingText=http://127.0.0.1/"));
        }

        [Fact]
        public async Task CustomReportMadeListedAndDeletedAndScheduledEmailReportSaved()
        {
            const string menu = "__EVENTTARGET=ctl00$MPH$menuItems", save = "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave";
            await site.PostBack("Client/frmCustomReport.aspx", menu, save, "txtName_SettingText=Weekly");
            CustomReport report = ConfigUser.GetOne(1, "ann").CustomReports.Single();
            Assert.Equal("Weekly", report.name);
            Assert.Contains("Weekly", await site.Client.GetStringAsync("Client/frmCustomReports.aspx"));

            await site.PostBack("Client/frmEmailReport.aspx", menu, save, "lstReports_SettingDropDown=custom," + report.guid, "lstFrequency_SettingDropDown=7",
                "txtTo_SettingText=ann@example.com", "txtSubject_SettingText=Weekly");
            ConfigScheduledReport scheduled = ConfigUser.GetOne(1, "ann").ScheduledReports.Single();
            Assert.Equal(report.guid, scheduled.ReportID);
            Assert.Equal(7, scheduled.Frequency);
            Assert.Contains("ann@example.com", await site.Client.GetStringAsync("Client/frmEmailReports.aspx"));

            await site.PostBack("Client/Modals/frmDeleteConfirmation.aspx?customreport=true&CRItems=" + report.guid, "__EVENTTARGET=ctl00$MPH$btnOk");
            Assert.Empty(ConfigUser.GetOne(1, "ann").CustomReports);
        }

        [Fact]
        public async Task EventGroupSavedAndOfferedAndAlertPopupShowsFiredAlert()
        {
            Assert.Contains("Folder permissions invalid", await site.Client.GetStringAsync("Alerts/frmAlertPopup.aspx"));

            await site.PostBack("UserControls/Popups/frmEventGroup.aspx", "__EVENTTARGET=ctl00$MPH$SaveButton", "txtFolderName=Servers");
            Assert.Contains("<option value=\"Servers\">Servers", await site.Client.GetStringAsync("Alerts/frmAlert.aspx"));
        }

        [Fact]
        public async Task SiteSmtpSettingsSavedButNotWithoutServer()
        {
            const string save = "__EVENTTARGET=ctl00$MPH$menuItems", click = "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave";
            string refused = await site.PostBackText("Client/frmEmailReportSettings.aspx", save, click, "txtFromAddress_SettingText=reports@example.com", "txtServerName_SettingText=");
            Assert.Contains("Validation_NotBlank", refused);
            Assert.Equal("", ConfigSiteSettings.GetOne(1).SMTPServer ?? "");

            await site.PostBack("Client/frmEmailReportSettings.aspx", save, click, "txtFromAddress_SettingText=reports@example.com", "txtServerName_SettingText=127.0.0.1");
            Assert.Equal("127.0.0.1", ConfigSiteSettings.GetOne(1).SMTPServer);
            Assert.Equal("reports@example.com", ConfigSiteSettings.GetOne(1).EmailReportFromAddress);
        }
    }
}
