using System;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Xunit;

namespace SSTests
{
    /// <summary>
    /// Faults a site user met in the merged web UI, on the owner's site of ReportSite (a log without referrers).
    /// </summary>
    [Collection("WebServer")]
    public class E2EUserTests : IClassFixture<ReportSite>
    {
        private readonly ReportSite site;

        public E2EUserTests(ReportSite site)
        {
            this.site = site;
        }

        private Task<string> Get(string url) => site.Web.Client.GetStringAsync(url);

        [Fact]
        public async Task ReportTablesNameTheNoReferrerBucketAndShowHours()
        {
            // The service's placeholder id of visits without a referrer is named, in the table and in its CSV export.
            string referrers = await Get("Client/frmViewReports.aspx?ReportType=ReportItem&subReportName=ReferringURLs");
            Assert.Contains("<i>@NoReferrer</i>", referrers);
            Assert.DoesNotContain("21C077A7A4A14016825A775187E5D0D0", referrers);
            string today = DateTime.Now.ToString("yyyy-MM-dd");
            Assert.Contains("\"@NoReferrer\",", await Get("Common/HttpHandlers/ReportData.ashx/ReferringURLs?siteID=41&dateBegin=" + today + "&dateEnd=" + today + "&rows=10&outputFormat=csv"));
            // The hour of the day, which the service sends as a file time of 1 January 2000.
            Assert.Contains(">" + new DateTime(2000, 1, 1).ToString("t") + "</td>", await Get("Client/frmViewReports.aspx?ReportType=ReportItem&subReportName=ACT_Hourly_Totals"));
        }

        [Fact]
        public async Task FailedLogExportIsShownWithoutDownload()
        {
            // The site has no export location, so the service's export fails at once.
            string today = DateTime.Now.ToString("yyyy-MM-dd"), page = "";
            await site.PostBack("Client/frmExportLogs.aspx", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$btnExport",
                "startDateRange$start=" + today, "endDateRange$start=" + today, "lstLogType_SettingDropDown=W3Cex");
            for (int i = 0; i < 100 && !page.Contains("export location must be set"); i++)
                page = await Get("Client/frmExportLogs.aspx");
            Assert.Contains("export location must be set", page);
            Assert.DoesNotContain("BtnDownloadExport", page);
        }

        [Fact]
        public async Task UsersEditOpensTheCheckedAccountAndSiteTuningUpdatesItsRows()
        {
            Assert.Contains("Popup('/Client/frmUser.aspx?username=owner41'", await site.PostBackText("Client/frmUsers.aspx", "__EVENTTARGET=ctl00$MPH$menuItems",
                "__EVENTARGUMENT=ctl00$MPH$menuItems$btnEdit", "ctl00_MPH_HyperGrid1_CB_owner41=on"));
            string updated = await site.PostBackText("Client/frmSiteTuning.aspx", "__EVENTTARGET=ctl00$MPH$menuItems", "__EVENTARGUMENT=ctl00$MPH$menuItems$UpdateStatus");
            Assert.Single(Regex.Matches(updated, "id='Status'"));
        }
    }
}
