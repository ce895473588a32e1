/*
 * Checks a site administrator's alert page and the forgotten-password limit, through the
 * ClientSite fixture that the class's tests share.
 */
using System.Net.Http;
using System.Threading.Tasks;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// A site administrator's alerts, and the forgotten password page's texts from Skins/_languages.
    /// </summary>
    [Collection("WebServer")]
    public class AlertLevelsAndPasswordTests : IClassFixture<ClientSite>
    {
        /// <summary>
        /// One ClientSite per class, so each test here uses the same client and session.
        /// </summary>
        private readonly ClientSite site;

        public AlertLevelsAndPasswordTests(ClientSite site)
        {
            this.site = site;
        }

        [Fact]
        public async Task SiteLevelAlertSavedAndListed()
        {
            // The site-level event list must offer FolderPermissionsInvalid.
            Assert.Contains("value=\"FolderPermissionsInvalid\"", await site.Client.GetStringAsync("Alerts/frmAlert.aspx?level=site"));
            HttpResponseMessage saved = await site.PostBack("Alerts/frmAlert.aspx?level=site", "__EVENTTARGET=ctl00$MPH$btnSave", "txtHookName_SettingText=Site folders",
                "ddlEventType_SettingDropDown=FolderPermissionsInvalid");
            // A successful save ends on the alert list at site level.
            Assert.EndsWith("/Alerts/frmAlerts.aspx?level=site", saved.RequestMessage.RequestUri.PathAndQuery);
            Assert.Contains("<td>Site folders</td>", await saved.Content.ReadAsStringAsync());
        }

        [Fact]
        public async Task ForgottenPasswordRequestsOverTheLimitAreToldTheWait()
        {
            // Web.config: 10 requests, then 5 minutes' wait.
            string page = "";
            // Eleven requests, with i running from 0 to 10, go one past the limit of ten; only the
            // last page is checked.
            for (int i = 0; i <= 10; i++)
                page = await site.PostBackText("frmForgotPassword.aspx", "txtSiteID_SettingText=example.com", "txtEmailAddress_SettingText=ann@example.com", "txtCaptcha=wrong", "__EVENTTARGET=ctl00$BPH$btnNext");
            Assert.Contains("try again in 5 minutes", page);
        }
    }
}
