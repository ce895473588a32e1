Imports System.IO
Imports RalveLia.Config
Imports SStatSvc
Imports SStatSvc.Config
Imports SStatSvc.Control
Imports Xunit

<Collection("WebServer")>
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

    <Fact>
    Public Sub DailyReportOfAnImportedLogIsMailedWithItsCounts()
        AppConfigFile.ConfigPath = Path.Combine(Path.GetTempPath(), "AppTests-" & Guid.NewGuid().ToString("N"))
        Dim logs = Path.Combine(AppConfigFile.ConfigPath, "logs")
        Directory.CreateDirectory(logs)
        Dim day = Date.UtcNow.Date.AddDays(-1).ToString("yyyy-MM-dd ")
        File.WriteAllLines(Path.Combine(logs, "ex1.log"), {"#Fields: date time c-ip cs-method cs-uri-stem sc-status sc-bytes cs(User-Agent) cs(Referer)",
            day & "10:00:00 192.168.1.10 GET /index.htm 200 1024 Mozilla/5.0 http://www.google.com/search?q=stats",
            day & "10:01:00 192.168.1.10 GET /about.htm 200 2048 Mozilla/5.0 http://mail.example.test/index.htm",
            day & "11:00:00 192.168.1.11 GET /index.htm 200 1024 Opera/9.80 http://www.google.com/search?q=logs"})
        Call New ConfigServer With {.ID = 1, .Name = "local", .IP = "127.0.0.1"}.Save()
        Call New ConfigSite With {.ID = 4, .Name = "mail.example.test", .ServerID = 1}.Save()
        Call New ConfigSiteSettings With {.SiteID = 4, .ServerID = 1, .TimeZoneID = 165, .DomainName = "mail.example.test", .LogFileFormat = "W3Cex", .LogFilePath = logs,
            .SmarterLogPath = Path.Combine(AppConfigFile.ConfigPath, "data"), .SMTPServer = "127.0.0.1", .EmailReportFromAddress = "stats@example.test"}.Save()
        Dim user As New ConfigUser With {.SiteID = 4, .UserName = "owner", .Email1 = "owner@example.test"}
        user.ScheduledReports.Add(New ConfigScheduledReport With {.SubReportName = "Referrals", .Frequency = 1, .Day = Date.UtcNow.AddDays(-2)})
        user.Save()
        ' The mailing runs in this process, whose app path is the test's bin: give it the chart templates of the web root.
        Dim web As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(web.FullName, "011_SSWeb", "App"))
            web = web.Parent
        Loop
        Dim charts = Path.Combine("Styles", "Default", "Other", "Charts")
        Directory.CreateDirectory(Path.Combine(SSWeb.Utility.WebSiteConstants.PhysicalAppPath, charts))
        For Each f In Directory.GetFiles(Path.Combine(web.FullName, "011_SSWeb", "App", charts))
            File.Copy(f, Path.Combine(SSWeb.Utility.WebSiteConstants.PhysicalAppPath, charts, Path.GetFileName(f)), True)
        Next
        Dim smtp = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-u -m aiosmtpd -n -l 127.0.0.1:25") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim mail As New Concurrent.ConcurrentQueue(Of String)
        AddHandler smtp.OutputDataReceived, Sub(s, e) mail.Enqueue(e.Data)
        smtp.BeginOutputReadLine()
        ServerSettings.AssertLoaded()
        ServerSettings.Settings.ServiceKey = ""
        ServerSettings.Settings.Save()
        ServiceWorker.StartService()
        Try
            For i = 0 To 199
                If SSCollect.Started Then Exit For
                Threading.Thread.Sleep(50)
            Next
            ' The site goes to the service as the UI sends it, and the service imports its log.
            Assert.Equal("", SSWeb.ServiceCommunication.updateOneSite(4))
            For i = 0 To 599
                If ServiceWorker.tasks.Count = 0 Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.True(New SSWeb.ProcessEmailReports().Start(1))
            For i = 0 To 99
                If mail.Contains("------------ END MESSAGE ------------") Then Exit For
                Threading.Thread.Sleep(100)
            Next
            ' The body comes quoted-printable. Both visits came from Google; the service counts
            ' no views for referrers and only the hits after a visit's first.
            Dim text = String.Join(vbLf, mail).Replace("=" & vbLf, "").Replace("=3D", "=")
            Assert.Contains("Subject: mail.example.test - [Daily] Referrals", text)
            Assert.Contains("&nbsp;www.google.com&nbsp;</td>" & vbLf & "<td  class='datatablealt' align='right'>&nbsp;2&nbsp;</td>" & vbLf &
                "<td  class='datatablealt' align='right'>&nbsp;0&nbsp;</td>", text)
            ' The chart goes with the mail as an image part that the page names by its Content-ID.
            Dim chart = System.Text.RegularExpressions.Regex.Match(text, "<img src='cid:(chartwsu_[-0-9a-f]+\.jpg)'>").Groups(1).Value
            Assert.Matches("(?i)content-id: <" & chart & ">", text)
            ' The image part holds the chart file byte for byte.
            Dim image = System.Text.RegularExpressions.Regex.Match(String.Join(vbLf, mail), "(?is)content-id: <" & chart & ">.*?\n\n([A-Za-z0-9+/=\n]+)").Groups(1).Value
            Assert.Equal(File.ReadAllBytes(SSWeb.Utility.WebSiteConstants.PhysicalChartImagesPath & chart), Convert.FromBase64String(image))
            ' No SMTP server answers at the site's address: the report is not sent, and the result says so.
            Dim settings = ConfigSiteSettings.GetOne(4)
            settings.SMTPServer = "127.0.0.2"
            settings.Save()
            Dim yesterday = CStr(Date.UtcNow.Date.AddDays(-1))
            Assert.StartsWith("ERROR: Email report for site: 4", SSWeb.ReportRenderer.generateEmailReport(1, ConfigReport.GetReport("Referrals", False, user), user, yesterday, yesterday, 4, user.DefaultRowCount, 1))
        Finally
            ServiceWorker.StopService()
            smtp.Kill()
            Directory.Delete(AppConfigFile.ConfigPath, True)
        End Try
    End Sub
End Class
