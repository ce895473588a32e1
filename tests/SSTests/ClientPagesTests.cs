/*
 * Drives the C# web UI's client pages over HTTP and checks what each postback stores in the site's
 * configuration. ClientSite, the class fixture, fills the configuration folder with site 1, three
 * users and one fired alert, then signs ann in through the welcome wizard. Every test of the class
 * shares that signed-in client and configuration, so a change such as ann's new password carries
 * over to the tests that follow. Tests that need imported statistics go through OnImportedSite
 * instead. It adds site 26 to the statistics service, waits for its log to be gathered, signs the
 * site's owner in on a client of its own and deletes the site afterwards.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using EvbeDex.Events;
using RalveLia.Config;
using RalveLia.Config.Events;
using RalveLia.Data.Events;
using SStatSvc.Control;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// A copy of 011_SSWeb/src served by SeldeLin, with a site administrator signed in.
    /// </summary>
    public sealed class ClientSite : WebUiStartTests.Site
    {
        /// <summary>
        /// Site 1 (example.com) with its owner "own", the administrator "ann" (signed in) and the user "bob";
        /// one web root for the whole class.
        /// </summary>
        public ClientSite() : base(Prepare)
        {
            // ann, who has no recovery e-mail, signs in through the welcome wizard
            HttpResponseMessage wizard = PostBack("Login.aspx", "txtSiteID=example.com", "txtUsername=ann", "txtPassword=pw", "btnLogin=x").Result;
            // The login postback is followed to its final page; ending on the welcome page shows
            // ann is signed in, and the cookie left on the fixture's client is what every test of
            // the class relies on.
            Assert.EndsWith("/Client/frmWelcome.aspx", wizard.RequestMessage.RequestUri.AbsolutePath);
        }

        private static void Prepare(string config)
        {
            AppConfigFile.ConfigPath = config;
            // The settings are taken from AppConfigFile.Settings, changed and assigned back as a
            // whole, the pattern these tests use for every settings change.
            ConfigSettings settings = AppConfigFile.Settings;
            settings.WelcomeWizardProgress = 3;
            AppConfigFile.Settings = settings;
            // Site 1 needs both records; the tests read the second back through
            // ConfigSiteSettings.GetOne(1).
            new ConfigSite { ID = 1, Name = "example.com" }.Save();
            new ConfigSiteSettings { SiteID = 1 }.Save();
            // own is the owner the users page must refuse to delete, ann the administrator who
            // signs in, and bob the plain user a delete may remove.
            new ConfigUser { SiteID = 1, UserName = "own", Password = "pw", IsSiteOwner = true }.Save();
            new ConfigUser { SiteID = 1, UserName = "ann", Password = "pw", SecurityLevel = "Admin" }.Save();
            new ConfigUser { SiteID = 1, UserName = "bob", Password = "pw" }.Save();
            // A fired event's alert action leaves a reminder for the owner of the notification profile
            // (before the site starts, which keeps reminders in memory from then on).
            ConfigUser ann = ConfigUser.GetOne(1, "ann");
            // Single() below requires ann to have exactly one notification profile at user level
            // once this check has run.
            EventProfileHandler.CheckForDefault(ann, EventEntityBase.AccessLevelType.UserLevel);
            var action = new EventAction("AlertAction", "@EventAction_Alert");
            action.Inputs.Add(new ActionInput("", "alertprofileguid", EventProfileHandler.GetAll(ann, EventEntityBase.AccessLevelType.UserLevel).Single().GUID));
            action.Inputs.Add(new ActionInput("", "alertsubject", "Folder permissions invalid"));
            // The action is called with null as its first argument and an empty argument list, so
            // only its two inputs matter: the profile whose owner gets the reminder and the
            // subject the alert popup test looks for.
            EventActions.AlertAction(null, action, new List<EventArgument>());
            string reminders = Path.Combine(AppConfigFile.ConfigPath, "Events", "EventReminders.xml");
            // Waits up to 50 × 100 ms = 5 s for the reminder to reach the XML file and goes on
            // without failing if it has not; the alert popup test checks it through the page.
            for (int i = 0; i < 50 && !(File.Exists(reminders) && File.ReadAllText(reminders).Contains("Folder permissions invalid")); i++)
                System.Threading.Thread.Sleep(100);
        }

        public override void Dispose()
        {
            // ConfigPath is static, so it is cleared after the base disposal rather than left
            // pointing at this fixture's folder.
            base.Dispose();
            AppConfigFile.ConfigPath = null;
        }
    }

    /// <summary>
    /// The C# web UI's client pages, used by a site administrator (and by the owner of a site on the statistics service).
    /// </summary>
    [Collection("WebServer")]
    public class ClientPagesTests : IClassFixture<ClientSite>
    {
        private readonly ClientSite site;
        private readonly WebRootFixture web;

        public ClientPagesTests(ClientSite site, WebRootFixture web)
        {
            this.site = site;
            this.web = web;
        }

        /// <summary>
        /// Runs the body as the owner of site 26 (signed in) on the collection's web root, whose statistics service
        /// has imported the site's log; the site is deleted after.
        /// </summary>
        private async Task OnImportedSite(Func<HttpClient, Task> body)
        {
            // The log sits in the web root, with one W3C extended header and two hits on
            // 2020-03-14, one in the root and one in /docs/, which are the folder and files the
            // browser test looks for.
            string logs = Path.Combine(web.Root, "logs26");
            Directory.CreateDirectory(logs);
            File.WriteAllText(Path.Combine(logs, "ex200314.log"), "#Fields: date time c-ip cs-method cs-uri-stem cs-uri-query sc-status sc-bytes cs(User-Agent)\n" +
                "2020-03-14 10:00:00 192.168.1.10 GET /about.htm - 200 1000 Mozilla/5.0\n2020-03-14 10:00:05 192.168.1.10 GET /docs/guide.htm - 200 500 Mozilla/5.0\n");
            var services = new WebServicesTests(web);
            // The service's XML answer must carry Result "true"; a failure here stops the test
            // before the try, so no delete is attempted.
            Assert.Equal("true", WebRootFixture.Value(services.AddSite(26, "files.example", logs), "Result"));
            try
            {
                // Gathering is started by hand and polled for up to 600 × 100 ms = 60 s; the loop
                // does not fail on timeout, so a slow import shows up only in the body's
                // assertions.
                var gather = new TaskThread_Gather(ServiceWorker.AllSiteSettings.First(x => x.SiteID == 26));
                gather.StartProcessing();
                for (int i = 0; i < 600 && !gather.IsDone; i++)
                    await Task.Delay(100);
                // A separate cookie container keeps owner26's session apart from ann's on the
                // fixture's client; three minutes is above HttpClient's default timeout of 100 s.
                var client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { BaseAddress = web.Client.BaseAddress, Timeout = TimeSpan.FromMinutes(3) };
                client.DefaultRequestHeaders.Add("User-Agent", "Mozilla/5.0"); // as a browser sends it: the log download reads it
                await WebUiStartTests.Site.PostBack(client, "Login.aspx", "txtSiteID=26", "txtUsername=owner26", "txtPassword=pw26", "btnLogin=x");
                await body(client);
            }
            finally
            {
                // Runs even when the body fails, so site 26 does not outlive one test and the next
                // OnImportedSite can add it again.
                services.DeleteSite(26);
            }
        }

        [Fact]
        public async Task UsersSearchedAndOwnerEditedButNotWithUnmatchedPasswords()
        {
            // "ow" matches own but not ann; the search is cleared before any assertion, so a
            // failing one cannot leave the filter on the shared client.
            string found = await site.PostBackText("Client/frmUsers.aspx", "FilterBox=ow", "__EVENTTARGET=ctl00$MPH$searchBar$btnGo");
            await site.PostBack("Client/frmUsers.aspx", "__EVENTTARGET=ctl00$MPH$searchBar$btnClear");
            Assert.Contains("frmUser.aspx?username=own", found);
            Assert.DoesNotContain("frmUser.aspx?username=ann", found);

            // These pages save through a menu control: __EVENTTARGET names the menu and
            // __EVENTARGUMENT the button inside it.
            const string menu = "__EVENTTARGET=ctl00$MPH$menuItems", save = "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave";
            // New password p2 against confirmation p3 must be refused with the mismatch marker;
            // the matching pair posted next saves the password and the recovery address together.
            Assert.Contains("[@ErrorPasswordNoMatch]", await site.PostBackText("Client/frmUser.aspx?username=own", menu, save, "txtNewPassword_SettingText=p2", "txtNewPasswordConfirmed_SettingText=p3"));
            await site.PostBack("Client/frmUser.aspx?username=own", menu, save, "txtEmailAddress_SettingText=own@example.com", "txtNewPassword_SettingText=p2", "txtNewPasswordConfirmed_SettingText=p2");
            ConfigUser owner = ConfigUser.GetOne(1, "own");
            Assert.Equal(new[] { "p2", "own@example.com" }, new[] { owner.Password, owner.EmailForPasswordRecovery });
        }

        [Fact]
        public Task SiteFileBrowserShowsTheImportedFoldersAndFiles()
        {
            return OnImportedSite(async client =>
            {
                // Both pages take the imported day as their range: the browser page lists the top
                // level (the docs folder and about.htm), and XmlFromSitePaths lists the files of
                // one folder as XML attributes.
                string tree = await client.GetStringAsync("Client/Popups/frmSiteFileBrowser.aspx?dtStart=2020-03-14&dtEnd=2020-03-14");
                Assert.Contains("docs", tree);
                Assert.Contains("about.htm", tree);
                string folder = await client.GetStringAsync("Client/Popups/XmlFromSitePaths.aspx?dir=/docs/&dtStart=2020-03-14&dtEnd=2020-03-14");
                Assert.Contains("Text=\"guide.htm\"", folder);
            });
        }

        [Fact]
        public Task ReprocessStartedOnTheService()
        {
            return OnImportedSite(async client =>
            {
                Assert.Contains("ClosePopup();", await (await WebUiStartTests.Site.PostBack(client, "Client/Popups/Reprocess.aspx", "__EVENTTARGET=ctl00$MPH$btnOk")).Content.ReadAsStringAsync());
                // The page marks the site and sends it to its server, which reprocesses it in its next round of tasks.
                Assert.StartsWith("reprocessing", ServiceWorker.AllSiteSettings.First(x => x.SiteID == 26).CurrentAction);
                // The site is deleted after a reprocess the service has begun is through (a delete in its midst stalls the service).
                for (int i = 0; i < 100 && ServiceWorker.tasks.Count > 0; i++)
                    await Task.Delay(100);
            });
        }

        [Fact]
        public Task LogsExportedAndDownloaded()
        {
            return OnImportedSite(async client =>
            {
                // The export location is a setting of the site on its server (SiteAdmin's ExportPath).
                ServiceWorker.AllSiteSettings.First(x => x.SiteID == 26).LogFileExportPath = Path.Combine(web.Root, "export26");
                const string menu = "__EVENTTARGET=ctl00$MPH$menuItems";
                // Both are filled inside the lock below, where await is not allowed, hence the
                // blocking .Result calls.
                string started, reopened;
                // The export waits for the site list, so the page opens afresh while it runs.
                lock (ServiceWorker.AllSiteSettingsLocker)
                {
                    // While this thread holds AllSiteSettingsLocker the export cannot finish, so
                    // both the postback's answer and a fresh GET must still show the exporting
                    // marker.
                    started = WebUiStartTests.Site.PostBack(client, "Client/frmExportLogs.aspx", menu, "__EVENTARGUMENT=ctl00$MPH$menuItems$btnExport",
                        "startDateRange$start=2020-03-14", "endDateRange$start=2020-03-14", "lstLogType_SettingDropDown=W3Cex").Result.Content.ReadAsStringAsync().Result;
                    reopened = client.GetStringAsync("Client/frmExportLogs.aspx").Result;
                }
                Assert.Contains("[Client.frmExportLogs_ProgressExporting]", started);
                Assert.Contains("[Client.frmExportLogs_ProgressExporting]", reopened);
                // After the lock is released, polls the page up to 100 × 100 ms = 10 s for the
                // completed marker; the loop does not fail itself, and the download below checks
                // the outcome.
                for (int i = 0; i < 100 && !(await client.GetStringAsync("Client/frmExportLogs.aspx")).Contains("[Client.frmExportLogs_ProgressCompleted]"); i++)
                    await Task.Delay(100);
                HttpResponseMessage zip = await WebUiStartTests.Site.PostBack(client, "Client/frmExportLogs.aspx", "BtnDownloadExport=x");
                // A zip, whose end record ends the download: no page follows it.
                byte[] bytes = await zip.Content.ReadAsByteArrayAsync();
                // TestArchive(true) reads the data of every entry, not only the directory.
                Assert.True(new ICSharpCode.SharpZipLib.Zip.ZipFile(new MemoryStream(bytes)).TestArchive(true));
                // The last 22 bytes of a zip with no archive comment are its
                // end-of-central-directory record, whose signature reads as 0x06054b50 in
                // little-endian order; finding it there shows nothing was appended after the
                // archive.
                Assert.Equal(0x06054b50, BitConverter.ToInt32(bytes, bytes.Length - 22));
            });
        }

        [Fact]
        public async Task UsersListedAndDeletedButNotTheOwnerOrTheSignedInAccount()
        {
            string list = await site.Client.GetStringAsync("Client/frmUsers.aspx");
            Assert.Contains("bob", list);

            const string delete = "__EVENTTARGET=ctl00$MPH$menuItems", click = "__EVENTARGUMENT=ctl00$MPH$menuItems$btnDelete";
            // A grid row is chosen by posting its checkbox, named after the user; own is refused
            // as the primary admin and ann as the signed-in account, and only bob's delete reaches
            // the configuration.
            Assert.Contains("[Client.frmUsers_ErrorCannotDeletePrimaryAdmin]", await site.PostBackText("Client/frmUsers.aspx", delete, click, "ctl00_MPH_HyperGrid1_CB_own=on"));
            Assert.Contains("[Client.frmUsers_ErrorCannotDeleteCurrent]", await site.PostBackText("Client/frmUsers.aspx", delete, click, "ctl00_MPH_HyperGrid1_CB_ann=on"));
            await site.PostBack("Client/frmUsers.aspx", delete, click, "ctl00_MPH_HyperGrid1_CB_bob=on");
            Assert.Null(ConfigUser.GetOne(1, "bob"));
            Assert.NotNull(ConfigUser.GetOne(1, "own"));
        }

        [Fact]
        public async Task FilterSetSavedAndListed()
        {
            // The filter set is stored on ann, the signed-in user, and Single() requires that no
            // other test has saved one.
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
            // Posted without a username on the query string, the page adds a new user, here cid.
            await site.PostBack("Client/frmUser.aspx", menu, "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave", "txtUserName_SettingText=cid",
                "txtEmailAddress_SettingText=cid@example.com", "txtNewPassword_SettingText=p1", "txtNewPasswordConfirmed_SettingText=p1");
            Assert.Equal("p1", ConfigUser.GetOne(1, "cid").Password);

            const string change = "__EVENTTARGET=ctl00$MPH$SaveTextImageButton";
            // Changing ann's password needs her old one: a wrong one is refused, and pw lets n1 be
            // stored, which stays her password for the rest of the shared fixture.
            Assert.Contains("[Client.frmChangePW_ErrorOldPWIncorrect]", await site.PostBackText("Client/frmChangePW.aspx", change, "OldPassword=wrong", "txtPass1=n1", "txtPass2=n1"));
            await site.PostBack("Client/frmChangePW.aspx", change, "OldPassword=pw", "txtPass1=n1", "txtPass2=n1");
            Assert.Equal("n1", ConfigUser.GetOne(1, "ann").Password);

            await site.PostBack("Client/frmSkins.aspx", menu, "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave", "lstSkins_SettingDropDown=Default", "chkEnable_SettingCheck=on");
            Assert.Equal("Default", ConfigSiteSettings.GetOne(1).Skin);
            Assert.True(ConfigSiteSettings.GetOne(1).AllowSkinOverrideByUser);

            // Finishing the wizard with a recovery address sends ann to Default.aspx; only the end
            // of the path is compared, without regard to case.
            HttpResponseMessage done = await site.PostBack("Client/frmWelcome.aspx", "__EVENTTARGET=ctl00$MPH$btnSave", "txtEmailAddress_SettingText=ann@example.com");
            Assert.EndsWith("/Default.aspx", done.RequestMessage.RequestUri.AbsolutePath, StringComparison.OrdinalIgnoreCase);
            Assert.Equal("ann@example.com", ConfigUser.GetOne(1, "ann").EmailForPasswordRecovery);
        }

        [Fact]
        public async Task ProcessingRulePopupsSaveAndClose()
        {
            const string save = "__EVENTTARGET=ctl00$MPH$btnSave";
            // Each popup gets a UniqueID and the save postback, and must answer with the close
            // script; nothing else about the saved rule is checked.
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
            // Saved with a name only; its generated guid then links the scheduled report and the
            // delete below to it.
            await site.PostBack("Client/frmCustomReport.aspx", menu, save, "txtName_SettingText=Weekly");
            CustomReport report = ConfigUser.GetOne(1, "ann").CustomReports.Single();
            Assert.Equal("Weekly", report.name);
            Assert.Contains("Weekly", await site.Client.GetStringAsync("Client/frmCustomReports.aspx"));

            // The report list's values join a kind and an id with a comma, here custom and the
            // report's guid; frequency 7 comes back as the scheduled report's Frequency.
            await site.PostBack("Client/frmEmailReport.aspx", menu, save, "lstReports_SettingDropDown=custom," + report.guid, "lstFrequency_SettingDropDown=7",
                "txtTo_SettingText=ann@example.com", "txtSubject_SettingText=Weekly");
            ConfigScheduledReport scheduled = ConfigUser.GetOne(1, "ann").ScheduledReports.Single();
            Assert.Equal(report.guid, scheduled.ReportID);
            Assert.Equal(7, scheduled.Frequency);
            Assert.Contains("ann@example.com", await site.Client.GetStringAsync("Client/frmEmailReports.aspx"));

            // The confirmation modal takes the report ids from its query string and deletes them
            // on OK.
            await site.PostBack("Client/Modals/frmDeleteConfirmation.aspx?customreport=true&CRItems=" + report.guid, "__EVENTTARGET=ctl00$MPH$btnOk");
            Assert.Empty(ConfigUser.GetOne(1, "ann").CustomReports);
        }

        [Fact]
        public async Task EventGroupSavedAndOfferedAndAlertPopupShowsFiredAlert()
        {
            // The reminder from the alert fired in Prepare must show here.
            Assert.Contains("Folder permissions invalid", await site.Client.GetStringAsync("Alerts/frmAlertPopup.aspx"));

            await site.PostBack("UserControls/Popups/frmEventGroup.aspx", "__EVENTTARGET=ctl00$MPH$SaveButton", "txtFolderName=Servers");
            Assert.Contains("<option value=\"Servers\">Servers", await site.Client.GetStringAsync("Alerts/frmAlert.aspx"));
        }

        [Fact]
        public async Task SiteSmtpSettingsSavedButNotWithoutServer()
        {
            const string save = "__EVENTTARGET=ctl00$MPH$menuItems", click = "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSave";
            // A blank server is refused and nothing is stored; the ?? "" lets both an unset and an
            // empty value pass.
            string refused = await site.PostBackText("Client/frmEmailReportSettings.aspx", save, click, "txtFromAddress_SettingText=reports@example.com", "txtServerName_SettingText=");
            Assert.Contains("cannot be blank", refused);
            Assert.Equal("", ConfigSiteSettings.GetOne(1).SMTPServer ?? "");

            await site.PostBack("Client/frmEmailReportSettings.aspx", save, click, "txtFromAddress_SettingText=reports@example.com", "txtServerName_SettingText=127.0.0.1");
            Assert.Equal("127.0.0.1", ConfigSiteSettings.GetOne(1).SMTPServer);
            Assert.Equal("reports@example.com", ConfigSiteSettings.GetOne(1).EmailReportFromAddress);
        }
    }
}
