Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports RalveLia.Config
Imports SStatSvc.Communication
Imports SStatSvc.Control
Imports Xunit

Partial Public Class WebRootTests
    ''' <summary>
    ''' A site user prints the shipped Traffic, Referrals, Browsers and Geographics reports of a log the service imported:
    ''' each item with its numbers and its chart or map drawn from the web root's template files.
    ''' </summary>
    <Fact>
    Public Sub ReportsOfAnImportedLogPrintWithTheirNumbersChartsAndMap()
        Dim day As Date = Date.UtcNow.Date.AddDays(-1)
        ' The log is in UTC and the site in time zone 0 (UTC-12): its hits are at 1 and 2 o'clock of the day.
        Dim logs As String = Path.Combine(web.Root, "sites", "report.example", "logs")
        Directory.CreateDirectory(logs)
        File.WriteAllLines(Path.Combine(logs, "ex1.log"), {"#Fields: date time c-ip cs-method cs-uri-stem sc-status sc-bytes",
            day.ToString("yyyy-MM-dd ") & "13:00:00 192.168.1.10 GET /index.htm 200 1024",
            day.ToString("yyyy-MM-dd ") & "13:01:00 192.168.1.10 GET /about.htm 200 2560",
            day.ToString("yyyy-MM-dd ") & "14:00:00 192.168.1.11 GET /about.htm 200 1024"})
        ' Countries come from the GeoIP data file beside the service.
        Dim geo As String = Path.Combine(Path.GetDirectoryName(GetType(SSQuery).Assembly.Location), "GeoIPCity.dat")
        File.WriteAllText(geo, "192.168.1.0,192.168.1.10,US,CA,Los Angeles" & vbLf)
        StartService()
        Dim id As String = AddSite("report.example")
        Try
            ' The site goes to the service as the web UI sends it, and the service imports its log.
            AppConfigFile.ConfigPath = Path.Combine(web.Root, "Config")
            Assert.Equal("", SSWeb.ServiceCommunication.updateOneSite(CInt(id)))
            Dim daily As String = String.Format("select * from fDailyTotals({0}, '{1}', '{1}')", id, EvbeDex.Common.DateTimeHelper.ToString(day))
            For i As Integer = 0 To 599
                If New SSQuery().ExecuteReturnDataTable(daily, {}).Rows(0)("Hits") = 3 Then Exit For
                Threading.Thread.Sleep(100)
            Next

            Dim user As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer()}) With {.BaseAddress = web.Client.BaseAddress}
            Dim fields As New Dictionary(Of String, String) From {{"txtSite", "report.example"}, {"txtUserName", "owner"}, {"txtPassword", "pw"}, {"btnLogin", "Sign in"}}
            For Each m As Match In Regex.Matches(user.GetStringAsync("login.aspx").Result, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
                fields(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
            Next
            user.PostAsync("login.aspx", New FormUrlEncodedContent(fields)).Wait()
            Dim print As String = "Client/Reports/frmPrintReport.aspx?ReportType=False&numToShow=10&StartDate=" & day.ToString("yyyy-MM-dd") & "&EndDate=" & day.ToString("yyyy-MM-dd") & "&ReportName="

            ' Daily Activity and Activity by Day of Week: hits, page views and visits of the day.
            Dim traffic As String = user.GetStringAsync(print & "Traffic").Result
            Dim counts As String = "&nbsp;</td>\s*<td[^>]*>&nbsp;3&nbsp;</td>\s*<td[^>]*>&nbsp;3&nbsp;</td>\s*<td[^>]*>&nbsp;2&nbsp;</td>"
            Assert.Matches("&nbsp;" & Regex.Escape(day.ToShortDateString()) & counts, traffic)
            Assert.Matches("&nbsp;" & CInt(day.DayOfWeek) & counts, traffic)
            ' The totals keep the fraction of the day's 4.5 KB.
            Assert.Matches("Total\(s\)</td>\s*<td[^>]*>3</td>\s*<td[^>]*>3</td>\s*<td[^>]*>2</td>\s*<td[^>]*>" & Regex.Escape(4.5.ToString()) & "</td>", traffic)
            ' Each of the four items has its chart: daily, day of week, top pages, protocol status.
            Dim charts As MatchCollection = Regex.Matches(traffic, "<img src='/ChartImages/(chartwsu_[-0-9a-f]+\.jpg)'>")
            Assert.Equal(4, charts.Count)
            Assert.True(File.Exists(Path.Combine(web.Root, "ChartImages", charts(3).Groups(1).Value)))
            ' Top Pages ranks by views: with one row to show, /about.htm (2 views) before / (1).
            Assert.Contains("&nbsp;/about.htm&nbsp;", user.GetStringAsync(print.Replace("numToShow=10", "numToShow=1") & "Traffic").Result)

            ' The log has no referrers or user agents: its visits show under the names of the service's placeholders.
            Assert.Matches("&nbsp;No Referrer&nbsp;</td>\s*<td[^>]*>&nbsp;2&nbsp;</td>", user.GetStringAsync(print & "Referrals").Result)
            Assert.Matches("&nbsp;Unknown&nbsp;</td>\s*<td[^>]*>&nbsp;2&nbsp;</td>", user.GetStringAsync(print & "Browsers and Platforms").Result)

            ' Countries: the visits, views and hits of each country and the world map of the visits.
            Dim geographics As String = user.GetStringAsync(print & "Geographics").Result
            Dim map As String = Regex.Match(geographics, "<img src='/ChartImages/([-0-9a-f]+\.jpg)'>").Groups(1).Value
            Assert.True(File.Exists(Path.Combine(web.Root, "ChartImages", map)), geographics)
            Assert.Matches("&nbsp;United States&nbsp;</td>\s*<td[^>]*>&nbsp;1&nbsp;</td>\s*<td[^>]*>&nbsp;2&nbsp;</td>\s*<td[^>]*>&nbsp;2&nbsp;</td>", geographics)
            ' The map's legend scales the countries' visits (United States: 1): drawn as the renderer draws it, its first
            ' range is "1 - 1", not the "0 - 0" of a map without countries.
            Using image As New Drawing.Bitmap(Path.Combine(web.Root, "ChartImages", map))
                Dim distance = Function(label As String) As Long
                                   Dim drawn As New Drawing.Bitmap(580, 20), sum As Long
                                   Using g As Drawing.Graphics = Drawing.Graphics.FromImage(drawn)
                                       g.Clear(Drawing.Color.White)
                                       g.DrawString(label, New Drawing.Font("arial", 10, Drawing.GraphicsUnit.Pixel), Drawing.Brushes.Black, 142, 5)
                                   End Using
                                   For x As Integer = 0 To 579
                                       For y As Integer = 0 To 19
                                           sum += Math.Abs(CInt(image.GetPixel(x, image.Height - 20 + y).G) - drawn.GetPixel(x, y).G)
                                       Next
                                   Next
                                   Return sum
                               End Function
                Assert.True(distance("1 - 1") < distance("0 - 0"))
            End Using
        Finally
            Invoke("SiteAdmin", "DeleteSite", "SiteID", id, "DeleteFiles", "false")
            ServiceWorker.StopService()
            File.Delete(geo)
        End Try
    End Sub
End Class
