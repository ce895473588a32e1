using System.Threading.Tasks;
using SStatSvc.Communication;
using SStatSvc.Config;
using SStatSvc.Control;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// Faults the system administrator met in a browser: pages that a click opens.
    /// </summary>
    [Collection("WebServer")]
    public class E2EAdminTests
    {
        private readonly WebRootFixture _web;

        public E2EAdminTests(WebRootFixture web)
        {
            _web = web;
        }

        [Fact]
        public async Task AdminPagesAnswerWhatTheirClicksAsk()
        {
            // The sign-in master sends the window of any other page to Login.aspx: the forgotten password page has its own.
            Assert.DoesNotContain("top.location.href = \"Login.aspx\"", await _web.Client.GetStringAsync("frmForgotPassword.aspx"));
            _web.SignIn("", "admin", "admin");
            try
            {
                // Choosing the server lists its service's logs: Mono's lists raise SelectedIndexChanged, not TextChanged.
                string logs = await (await WebUiStartTests.Site.PostBack(_web.Client, "Admin/frmViewLogs.aspx", "ddlServer_SettingDropDown=1",
                    "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnSearch")).Content.ReadAsStringAsync();
                Assert.Contains("value=\"SSSvc\"", logs);
                // The details of a site deleted meanwhile give way to the sites' empty preview.
                Assert.EndsWith("frmEmptyPreviewOuter.aspx?type=sites", (await _web.Client.GetAsync("Admin/frmSiteDetails.aspx?SiteID=99")).Headers.Location.ToString());
            }
            finally
            {
                _web.Client.GetAsync("Logout.aspx").Wait();
            }
        }
    }

    [Collection("StatsService")]
    public class E2EAdminServiceTests
    {
        [Fact]
        public void SiteListTakesItsFirstKeyBetweenARestartsStopAndStart()
        {
            // The restart has dropped the watcher of ServerSettings.xml and not yet made the next one.
            System.IO.FileSystemWatcher watcher = ServiceWorker.ServerSettingsFSW;
            ServiceWorker.ServerSettingsFSW = null;
            try
            {
                ServerSettings.AssertLoaded();
                ServerSettings.Settings.ServiceKey = "";
                new SiteList().Reset("first-key");
                Assert.Equal("", ServerSettings.Settings.ServiceKey);
            }
            finally
            {
                ServiceWorker.ServerSettingsFSW = watcher;
            }
        }
    }
}
