Imports System.IO
Imports RalveLia.Config
Imports Xunit

Public Class EmailReportsTests
    <Fact>
    Public Sub ReportsOfASiteWhoseServerDoesNotAnswerStayUnsent()
        AppConfigFile.ConfigPath = Path.Combine(Path.GetTempPath(), "AppTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(SSWeb.Utility.WebSiteConstants.PhysicalConfigPath)
        Dim log = Path.Combine(SSWeb.Utility.WebSiteConstants.PhysicalConfigPath, "EmailReportExceptions.log")
        ' Server 7 is in no server list, so nothing answers its pings. Zone 165 (UTC+4) puts
        ' the site past the 02:00 start of the reports at any hour.
        Call New ConfigSite With {.ID = 3, .Name = "example.test", .ServerID = 7}.Save()
        Call New ConfigSiteSettings With {.SiteID = 3, .ServerID = 7, .TimeZoneID = 165}.Save()
        Dim siteToday = Date.UtcNow.AddMinutes(TimeZoneList.GetOne(165).MinuteOffset)
        Dim user As New ConfigUser With {.SiteID = 3, .UserName = "owner" & Guid.NewGuid().ToString("N"), .Email1 = "owner@example.test"}
        user.ScheduledReports.Add(New ConfigScheduledReport With {.SubReportName = "Referrals", .Frequency = 1, .Day = siteToday})
        user.ScheduledReports.Add(New ConfigScheduledReport With {.SubReportName = "Browsers and Platforms", .Frequency = 1, .Day = siteToday.AddDays(-2)})
        user.Save()

        Assert.False(New SSWeb.ProcessEmailReports().Start(7))

        ' The report sent today is left alone; the other one fails and stays unsent.
        Dim errors = File.ReadAllLines(log).Where(Function(l) l.Contains(user.UserName)).ToArray()
        Assert.Single(errors)
        Assert.Contains("Server is unresponsive", errors(0))
        Dim saved = ConfigUser.GetOne(3, user.UserName)
        Assert.Equal(siteToday.Date, saved.ScheduledReports(0).Day.Date)
        Assert.Equal(siteToday.AddDays(-2).Date, saved.ScheduledReports(1).Day.Date)
        Directory.Delete(AppConfigFile.ConfigPath, True)
    End Sub
End Class
