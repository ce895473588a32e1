/*
 * Drives the system-level alert pages with a ClientSite that the class's tests share. Each test
 * first signs in again as admin, because one test leaves the client signed in as a site user.
 * Saves and deletes are postbacks named by the constants below. Rows are found with regular
 * expressions over the returned HTML, and generated IDs (a profile's value, a row's CB_ checkbox)
 * are read from one page and posted to the next.
 */
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// The alert pages, used by the system administrator at system level, where the program's events
    /// (server events all) are offered.
    /// </summary>
    [Collection("WebServer")]
    public class AlertPagesTests : IClassFixture<ClientSite>
    {
        /// <summary>
        /// Event targets of the Save and Delete buttons, and the event that every alert here uses.
        /// </summary>
        private const string Save = "__EVENTTARGET=ctl00$MPH$btnSave", Delete = "__EVENTTARGET=ctl00$MPH$DeleteIcon", Event = "ddlEventType_SettingDropDown=FolderPermissionsInvalid";
        private readonly ClientSite site;

        public AlertPagesTests(ClientSite site)
        {
            this.site = site;
            // The login is repeated before each test, because
            // EditOpensTheCheckedRowAsADoubleClickDoes leaves the shared client signed in as a
            // site user.
            site.PostBack("Login.aspx", "txtUsername=admin", "txtPassword=admin", "btnLogin=x").Wait();
        }

        [Fact]
        public async Task AlertSavedAndListed()
        {
            HttpResponseMessage saved = await site.PostBack("Alerts/frmAlert.aspx?level=system", Save, "txtHookName_SettingText=Folder watch", Event);
            Assert.EndsWith("/Alerts/frmAlerts.aspx?level=system", saved.RequestMessage.RequestUri.PathAndQuery);
            // The list row must show the alert's name and, in a later cell, the event's key.
            Assert.Matches("<td>Folder watch</td>\\s*<td[^>]*>.*</td>\\s*<td[^>]*>.*@FolderPermissionsInvalid", await saved.Content.ReadAsStringAsync());
        }

        [Fact]
        public async Task AlertActionSavedAndListedAndItsProfileKeptFromDelete()
        {
            // Creates the profile Pager that the alert action below will name.
            await site.PostBack("Alerts/frmAlertProfile.aspx?level=system", Save, "txtProfileName_SettingText=Pager", "chkPopup_SettingCheck=on");
            // Add saves the alert and redirects to its action page, whose URL carries the new
            // event's guid.
            HttpResponseMessage added = await site.PostBack("Alerts/frmAlert.aspx?level=system", "__EVENTTARGET=ctl00$MPH$btnAdd", "txtHookName_SettingText=Paged", Event);
            string actionPage = added.RequestMessage.RequestUri.PathAndQuery;
            Assert.Contains("/Alerts/frmAlertAction.aspx?level=system&eventGuid=", actionPage);
            // The profile's generated value is taken from its option in the action page's profile
            // list.
            string profile = Regex.Match(await added.Content.ReadAsStringAsync(), "<option value=\"(\\w+)\">Pager</option>").Groups[1].Value;

            string alert = await site.PostBackText(actionPage, Save, "ddAction=AlertAction", "input_alertprofileguid=" + profile, "input_alertsubject=Paged");
            // The alert list must show an alert action naming the Pager profile.
            Assert.Matches("EventAction_Alert.*</td>\\s*<td[^>]*>.*=Pager", alert);

            // An alert action still names the profile, so the profile stays.
            Assert.Contains("<td>Pager</td>", await site.PostBackText("Alerts/frmAlertProfiles.aspx?level=system", Delete, "CB_" + profile + "=on"));
        }

        [Fact]
        public async Task AlertProfileSavedListedAndDeleted()
        {
            string list = await site.PostBackText("Alerts/frmAlertProfile.aspx?level=system", Save, "txtProfileName_SettingText=Mobile", "chkPopup_SettingCheck=on");
            // Finds the Mobile row and captures the ID behind its CB_ checkbox, which the delete
            // below posts back.
            Match row = Regex.Match(list, "CB_(\\w+)\"[^\\n]*\\n\\s*<td>Mobile</td>\\s*<td[^>]*>Popup</td>");
            Assert.True(row.Success, list);
            // The sign-in made the system level's default profile.
            Assert.Contains("DefaultNotificationProfile", list);

            // Checking that row and posting Delete must remove it from the list.
            Assert.DoesNotContain("<td>Mobile</td>", await site.PostBackText("Alerts/frmAlertProfiles.aspx?level=system", Delete, "CB_" + row.Groups[1].Value + "=on"));
        }

        [Fact]
        public async Task EditOpensTheCheckedRowAsADoubleClickDoes()
        {
            // The Edit button's script, which must be the same on every grid page checked.
            const string edit = "onclick=\"ctl00_MPH_HyperGrid1.DoubleClick(ctl00_MPH_HyperGrid1.selected);\"";
            Assert.Contains(edit, await site.Client.GetStringAsync("Alerts/frmAlerts.aspx?level=system"));
            Assert.Contains(edit, await site.Client.GetStringAsync("Alerts/frmAlertProfiles.aspx?level=system"));
            // Signs in as a site user, so that the client pages can be checked too.
            await site.PostBack("Login.aspx", "txtSiteID=example.com", "txtUsername=ann", "txtPassword=pw", "btnLogin=x");
            Assert.Contains(edit, await site.Client.GetStringAsync("Client/frmFavoriteReports.aspx"));
            Assert.Contains(edit, await site.Client.GetStringAsync("Client/frmCustomReports.aspx"));
        }

        [Fact]
        public async Task AlertAndProfileNotSavedWithoutName()
        {
            Assert.Contains("[Alerts.frmAlert_ErrorNoName]", await site.PostBackText("Alerts/frmAlert.aspx?level=system", Save, "txtHookName_SettingText=", Event));
            // A name of a single space is refused like an empty one.
            Assert.Contains("[Alerts.frmAlertProfile_NoProfileName]", await site.PostBackText("Alerts/frmAlertProfile.aspx?level=system", Save, "txtProfileName_SettingText= "));
        }
    }
}
