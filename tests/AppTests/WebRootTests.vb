Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports SeldeLin
Imports SStatSvc
Imports SStatSvc.Config
Imports SStatSvc.Control
Imports Xunit

''' <summary>
''' Serves a copy of the 2.x web root (011_SSWeb/App, with App.dll in its bin) with SeldeLin in the
''' test process, so that the settings it writes stay out of the tree.
''' </summary>
Public Class WebRootFixture
    Implements IDisposable

    ''' <summary>
    ''' Root is a fresh temp folder named with a GUID. Tests also write sites/, ftproot/ and
    ''' ChartImages/ under it, so Dispose removes them with the copy.
    ''' </summary>
    Public ReadOnly Root As String
    ''' <summary>
    ''' Client does not follow redirects, so tests can assert 302 and its Location. Its cookie
    ''' container keeps the session across every test that uses web.Client.
    ''' </summary>
    Public ReadOnly Client As HttpClient
    Private ReadOnly server As WebServer

    Public Sub New()
        ' The loop climbs from the test binaries to the first ancestor holding 011_SSWeb/App. If
        ' none exists, Parent eventually returns Nothing and FullName throws.
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(dir.FullName, "011_SSWeb", "App"))
            dir = dir.Parent
        Loop
        Dim source As String = Path.Combine(dir.FullName, "011_SSWeb", "App")
        Root = Path.Combine(Path.GetTempPath(), "app2x-" & Guid.NewGuid().ToString("N"))
        For Each f As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            ' The source prefix and its separator are cut off, giving the relative path. For
            ' example, ".../011_SSWeb/App/bin/App.dll" becomes "bin/App.dll" under Root.
            Dim target As String = Path.Combine(Root, f.Substring(source.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        ' Port 0 lets the OS choose a free loopback port. The listener is stopped again so the
        ' WebServer can bind that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        server = New WebServer(New AppSettingsData With {.ApplicationPath = Root, .BoundIpAddress = "127.0.0.1", .BoundPort = port})
        server.Start()
        Client = New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri("http://127.0.0.1:" & port & "/")}
    End Sub

    ''' <summary>Gets the page, then posts its hidden fields back with the given ones.</summary>
    Public Function PostBack(ByVal page As String, ByVal fields As Dictionary(Of String, String)) As HttpResponseMessage
        ' The GET collects the page's hidden ASP.NET fields (names starting "__", such as
        ' __VIEWSTATE), which a postback needs. The pattern only matches when attributes come in
        ' the order name, id, value.
        Dim html As String = Client.GetStringAsync(page).Result
        For Each m As Match In Regex.Matches(html, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            ' The hidden values are HTML-decoded and written into the caller's dictionary. They
            ' overwrite any same-named entry the caller passed.
            fields(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        ' The response is returned as is, so a redirect after a postback stays visible to the
        ' test.
        Return Client.PostAsync(page, New FormUrlEncodedContent(fields)).Result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped first so that Root is no longer served while it is deleted. Only
        ' IOException is swallowed.
        server.Stop()
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
            ' The 2.x e-mail report thread, aborted by the stop, may still write Config/SSExceptions.Log here.
        End Try
    End Sub
End Class

''' <summary>
''' Sharing the "WebServer" collection keeps these tests from running in parallel with the e-mail
''' report tests. Both use the in-process ServiceWorker and AppConfigFile.ConfigPath.
''' </summary>
<Collection("WebServer")>
Public Class WebRootTests
    Implements IClassFixture(Of WebRootFixture)

    ''' <summary>
    ''' xUnit gives every test of the class the same fixture. The web root copy, server and cookies
    ''' therefore carry over from test to test.
    ''' </summary>
    Private ReadOnly web As WebRootFixture

    Public Sub New(ByVal fixture As WebRootFixture)
        web = fixture
    End Sub

    ''' <summary>Calls a web method by HTTP POST as the administrator; names and values alternate.</summary>
    Private Function Invoke(ByVal service As String, ByVal method As String, ByVal ParamArray args() As String) As XElement
        ' The admin credentials come first, so a later pair with the same name replaces them. For
        ' example, "authPassword", "wrong" yields the -403 result. An odd args count throws
        ' IndexOutOfRange.
        Dim fields As New Dictionary(Of String, String) From {{"authUserName", "admin"}, {"authPassword", "admin"}}
        For i As Integer = 0 To args.Length - 1 Step 2
            fields(args(i)) = args(i + 1)
        Next
        ' The body must be XML, otherwise XElement.Parse throws.
        Return XElement.Parse(web.Client.PostAsync(service & ".asmx/" & method, New FormUrlEncodedContent(fields)).Result.Content.ReadAsStringAsync().Result)
    End Function

    Private Shared Function Value(ByVal x As XElement, ByVal name As String) As String
        ' Value takes the first element in document order whose local name matches, ignoring
        ' namespaces. It throws InvalidOperationException if there is none.
        Return x.DescendantsAndSelf().First(Function(e) e.Name.LocalName = name).Value
    End Function

    ''' <summary>Starts the statistics service in this process, on its ServerSettings.xml without a connection key.</summary>
    Private Shared Sub StartService()
        ' The empty ServiceKey is saved to ServerSettings.xml before the start so the service
        ' reads it.
        ServerSettings.AssertLoaded()
        ServerSettings.Settings.ServiceKey = ""
        ServerSettings.Settings.Save()
        ServiceWorker.StartService()
        ' Polling waits up to 200 × 50 ms = 10 s for the collector, then asserts that it started.
        For i As Integer = 0 To 199
            If SSCollect.Started Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Assert.True(SSCollect.Started)
    End Sub

    ''' <summary>Adds this machine's service as server 1 (once) and a site on it; returns the site ID.</summary>
    Private Function AddSite(ByVal name As String) As String
        ' The AddServer result is ignored, because server 1 may already exist from an earlier test
        ' of the class.
        Invoke("ServerAdmin", "AddServer", "ServerID", "1", "ServerIP", "127.0.0.1", "ServerName", "local")
        Dim owner() As String = {"soUserName", "owner", "soPassword", "pw", "soFirstName", "Site", "soLastName", "Owner", "ServerID", "1"}
        ' SiteID "0" asks for a new site. A Message of "Saved Site 5" gives the ID "5".
        Dim added As XElement = Invoke("SiteAdmin", "AddSite", owner.Concat(SiteArgs("0", name)).ToArray())
        Assert.Equal("true", Value(added, "Result"))
        Return Value(added, "Message").Replace("Saved Site ", "")
    End Function

    ''' <summary>The log settings of AddSite and UpdateSite, under the web root copy.</summary>
    Private Function SiteArgs(ByVal id As String, ByVal name As String) As String()
        ' Log and data folders sit under the web root copy, so deleting Root also clears them.
        Dim dir As String = Path.Combine(web.Root, "sites", name)
        Return {"SiteID", id, "DomainName", name, "LogDirectory", Path.Combine(dir, "logs"), "LogFormat", "W3Cex", "LogWildcard", "*.log", "LogDaysBeforeDelete", "30",
            "SmarterLogDirectory", Path.Combine(dir, "data"), "SmarterLogMonthsBeforeDelete", "12", "ExportPath", "", "ExportPathURL", "", "TimeZoneID", "0"}
    End Function

    <Fact>
    Public Sub SiteAdminAddsGetsListsUpdatesAndDeletesASite()
        StartService()
        Try
            Dim id As String = AddSite("site1.example")
            Assert.Equal("site1.example", Value(Invoke("SiteAdmin", "GetSite", "SiteID", id), "DomainName"))
            Assert.Contains("site1.example", Invoke("SiteAdmin", "GetAllSites", "IncludeDetails", "false").ToString())
            Dim status As XElement = Invoke("SiteAdmin", "GetSiteStatus", "SiteID", id)
            Assert.True(Value(status, "Result") = "true", Value(status, "Message"))

            ' The same ID is updated under a new domain, and the next line checks the rename.
            Assert.Equal("true", Value(Invoke("SiteAdmin", "UpdateSite", SiteArgs(id, "site2.example")), "Result"))
            Assert.Equal("site2.example", Value(Invoke("SiteAdmin", "GetSite", "SiteID", id), "DomainName"))

            ' DeleteFiles "false" leaves the site's folders, which the fixture removes.
            Dim deleted As XElement = Invoke("SiteAdmin", "DeleteSite", "SiteID", id, "DeleteFiles", "false")
            Assert.True(Value(deleted, "Result") = "true", Value(deleted, "Message"))
            Assert.DoesNotContain("site2.example", Invoke("SiteAdmin", "GetAllSites", "IncludeDetails", "false").ToString())
            Assert.Equal("-403", Value(Invoke("SiteAdmin", "GetSite", "SiteID", id, "authPassword", "wrong"), "ResultCode"))
        Finally
            ServiceWorker.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub ServerAdminListsAddsPingsAndDeletesAServer()
        StartService()
        Try
            Assert.Equal("true", Value(Invoke("ServerAdmin", "AddServer", "ServerID", "7", "ServerIP", "127.0.0.7", "ServerName", "seven"), "Result"))
            ' A second server on an IP already in use is refused with -5.
            Assert.Equal("-5", Value(Invoke("ServerAdmin", "AddServer", "ServerID", "8", "ServerIP", "127.0.0.7", "ServerName", "eight"), "ResultCode"))
            ' "seven" is not an IP address, so the update is refused with -2.
            Assert.Equal("-2", Value(Invoke("ServerAdmin", "UpdateServer", "ServerID", "7", "ServerIP", "seven", "ServerName", "seven"), "ResultCode"))
            Assert.Contains("127.0.0.7", Invoke("ServerAdmin", "GetServers").ToString())
            ' Server 1 is the local service, which the ping can reach.
            Invoke("ServerAdmin", "AddServer", "ServerID", "1", "ServerIP", "127.0.0.1", "ServerName", "local")
            Dim ping As XElement = Invoke("ServerAdmin", "PingServer", "ServerID", "1")
            Assert.True(Value(ping, "Result") = "true", Value(ping, "Message"))
            Assert.Equal("true", Value(Invoke("ServerAdmin", "DeleteServer", "ServerID", "7"), "Result"))
            Assert.DoesNotContain("127.0.0.7", Invoke("ServerAdmin", "GetServers").ToString())

            Assert.Equal("true", Value(Invoke("ProductInfo", "GetProductInfo"), "Result"))
            ' The fixture's web root has no licence, so the key is empty.
            Assert.Equal("", Value(Invoke("ProductInfo", "GetLicenseInfo"), "LicenseKey"))
        Finally
            ServiceWorker.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub GlobalUpdateChangesEverySiteAndReportsItsStatus()
        StartService()
        Try
            Dim id As String = AddSite("global.example")
            Const ns As String = "http://tempuri.org/SSWeb/svcGlobalUpdate"
            ' UpdateAllDomainSettings is called as SOAP 1.1. This needs the text/xml body and the
            ' quoted SOAPAction header added below.
            Dim envelope As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                "<UpdateAllDomainSettings xmlns=""" & ns & """><AuthUserName>admin</AuthUserName><AuthPassword>admin</AuthPassword><fields>" &
                "<DomainSettingFieldStruct><name>LogMaxDays</name><val>40</val></DomainSettingFieldStruct></fields></UpdateAllDomainSettings></soap:Body></soap:Envelope>"
            Dim content As New StringContent(envelope, Text.Encoding.UTF8, "text/xml")
            content.Headers.Add("SOAPAction", """" & ns & "/UpdateAllDomainSettings""")
            Dim started As XElement = XElement.Parse(web.Client.PostAsync("svcGlobalUpdate.asmx", content).Result.Content.ReadAsStringAsync().Result)
            Assert.Equal("true", Value(started, "Result"))

            Dim status As XElement = Nothing
            ' The loop polls up to 100 × 50 ms = 5 s. status keeps the last answer even if the
            ' update is still running.
            For i As Integer = 0 To 99
                status = Invoke("svcGlobalUpdate", "GetGlobalUpdateStatus")
                If Value(status, "isRunning") = "false" Then Exit For
                Threading.Thread.Sleep(50)
            Next
            Assert.Equal("Completed", Value(status, "Message"))
            ' finishedCount counts the sites updated, and only the site added here is expected.
            Assert.Equal("1", Value(status, "finishedCount"))
            ' The global LogMaxDays field shows up per site as LogDaysBeforeDelete.
            Assert.Equal("40", Value(Invoke("SiteAdmin", "GetSite", "SiteID", id), "LogDaysBeforeDelete"))
            ' ShowCharts takes a boolean, so "yes" is refused with -2.
            Dim notBoolean As New StringContent(envelope.Replace("<name>LogMaxDays</name><val>40</val>", "<name>ShowCharts</name><val>yes</val>"), Text.Encoding.UTF8, "text/xml")
            notBoolean.Headers.Add("SOAPAction", """" & ns & "/UpdateAllDomainSettings""")
            Assert.Equal("-2", Value(XElement.Parse(web.Client.PostAsync("svcGlobalUpdate.asmx", notBoolean).Result.Content.ReadAsStringAsync().Result), "ResultCode"))
            Invoke("SiteAdmin", "DeleteSite", "SiteID", id, "DeleteFiles", "false")
        Finally
            ServiceWorker.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub PageHoldingTheMenuStopsAtItsLicenceCheck()
        ' A page that builds the menu fails with a LicenseException while unlicensed, served as a
        ' 500.
        Dim response As HttpResponseMessage = web.Client.GetAsync("Admin/frmSiteManagement.aspx").Result
        Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode)
        Assert.Contains("LicenseException", response.Content.ReadAsStringAsync().Result)
    End Sub

    <Theory>
    <InlineData("AboutSS/AboutSS.aspx", "RalveLia&#8482; (unlicensed) v.")>
    <InlineData("Calendar/frmPopupCalendar.aspx?date=2024-03-05&formloc=Form1.txtDate", "March")>
    <InlineData("Components/BrowseForm.aspx?path=/logs&server=none", "Unable to communicate with service to get folder list")>
    <InlineData("Components/frmShowMenu.aspx?MenuItem=Reports", "Client/Reports/frmTopQueriesByPage.aspx")>
    <InlineData("Components/frmPopupList.aspx?value=word&formloc=Form1.txtWord", "close_form_ok(")>
    <InlineData("Components/ProgressPopup.aspx?sessvar=SEOScrapers", "id=""ClosePanel""")>
    Public Sub PageWithoutTheMenuOpens(ByVal page As String, ByVal expected As String)
        ' These pages render without the menu, so they open with 200 despite the missing licence.
        Dim response As HttpResponseMessage = web.Client.GetAsync(page).Result
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Contains(expected, response.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub BrowsePopupKeepsAFolderNameWithADoubleQuoteInItsOkLink()
        ' The postback renders the OK link with the path that the page was opened with.
        Dim page As String = web.PostBack("Components/BrowseForm.aspx?path=/my%22logs&server=none", New Dictionary(Of String, String)).Content.ReadAsStringAsync().Result
        ' The quote in the path comes back escaped for JavaScript and HTML: \&quot;.
        Assert.Contains("onclick=""close_form_ok('/my\&quot;logs')"">OK</a>", page)
    End Sub

    <Fact>
    Public Sub FtpBrowsePopupOpensAFolderAndKeepsThePasswordOutOfThePage()
        Dim root As String = Path.Combine(web.Root, "ftproot")
        Directory.CreateDirectory(Path.Combine(root, "logs", "sub"))
        File.WriteAllText(Path.Combine(root, "logs", "sub", "ex1.log"), "one")
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' pyftpdlib serves root on a free port with the user "user" and the password "secretpw".
        Dim ftp = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & port & " -u user -P secretpw -d " & root) With {.UseShellExecute = False, .RedirectStandardError = True})
        Try
            ' The loop retries connecting for up to 100 × 100 ms = 10 s until the FTP server
            ' accepts.
            For i As Integer = 0 To 99
                Try
                    Using c As New TcpClient("127.0.0.1", port)
                    End Using
                    Exit For
                Catch ex As SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
            Dim page As String = "Components/FtpBrowseForm.aspx?path=/logs&FtpServer=127.0.0.1&FtpPort=" & port & "&FtpUsername=user&FtpPassword=secretpw&formloc=Form1.FtpDirectory"
            Dim html As String = web.Client.GetStringAsync(page).Result
            Assert.Contains("<option value=""/logs/sub"">[sub]</option>", html)
            Dim state As String = Regex.Match(html, "id=""__VIEWSTATE"" value=""([^""]*)""").Groups(1).Value
            ' The view state is base64 text, and its decoded bytes must not hold the FTP password.
            Assert.DoesNotContain("secretpw", Text.Encoding.UTF8.GetString(Convert.FromBase64String(state)))

            ' Picking a folder posts the page back, which lists that folder.
            Dim opened As HttpResponseMessage = web.PostBack(page, New Dictionary(Of String, String) From {{"ListBox1", "/logs/sub"}})
            Assert.Equal(HttpStatusCode.OK, opened.StatusCode)
            ' A file's option value is its folder with a trailing slash, and its text is the file
            ' name.
            Assert.Contains("<option value=""/logs/sub/"">ex1.log</option>", opened.Content.ReadAsStringAsync().Result)
        Finally
            ftp.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub AdministratorSignsInAndLandsOnLicensingWhileUnactivated()
        ' This expects the shared client to be signed out, so the unauthenticated request is sent
        ' to login.aspx.
        Dim client As HttpResponseMessage = web.Client.GetAsync("Client/Reports/frmEmailThisReport.aspx").Result
        Assert.Equal(HttpStatusCode.Redirect, client.StatusCode)
        Assert.EndsWith("/login.aspx", client.Headers.Location.ToString())

        ' An empty site with a wrong password fails with the message of the administrator path.
        Dim wrong As HttpResponseMessage = web.PostBack("login.aspx", New Dictionary(Of String, String) From {{"txtSite", ""}, {"txtUserName", "admin"}, {"txtPassword", "wrong"}, {"btnLogin", "Sign in"}})
        Assert.Contains("The user name or password is not valid.", wrong.Content.ReadAsStringAsync().Result)

        Dim signedIn As HttpResponseMessage = web.PostBack("login.aspx", New Dictionary(Of String, String) From {{"txtSite", ""}, {"txtUserName", "admin"}, {"txtPassword", "admin"}, {"btnLogin", "Sign in"}})
        Assert.Equal(HttpStatusCode.Redirect, signedIn.StatusCode)
        ' Without licence activation, the signed-in administrator is redirected to the licensing
        ' page.
        Assert.EndsWith("/Admin/frmLicensing.aspx", signedIn.Headers.Location.ToString())
    End Sub
End Class
