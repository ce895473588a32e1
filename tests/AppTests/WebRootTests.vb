Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports SeldeLin
Imports Xunit

''' <summary>
''' Serves a copy of the 2.x web root (011_SSWeb/App, with App.dll in its bin) with SeldeLin in the
''' test process, so that the settings it writes stay out of the tree.
''' </summary>
Public Class WebRootFixture
    Implements IDisposable

    Public ReadOnly Root As String
    Public ReadOnly Client As HttpClient
    Private ReadOnly server As WebServer

    Public Sub New()
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(dir.FullName, "011_SSWeb", "App"))
            dir = dir.Parent
        Loop
        Dim source As String = Path.Combine(dir.FullName, "011_SSWeb", "App")
        Root = Path.Combine(Path.GetTempPath(), "app2x-" & Guid.NewGuid().ToString("N"))
        For Each f As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim target As String = Path.Combine(Root, f.Substring(source.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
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
        Dim html As String = Client.GetStringAsync(page).Result
        For Each m As Match In Regex.Matches(html, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            fields(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        Return Client.PostAsync(page, New FormUrlEncodedContent(fields)).Result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Stop()
        Directory.Delete(Root, True)
    End Sub
End Class

<Collection("WebServer")>
Public Class WebRootTests
    Implements IClassFixture(Of WebRootFixture)

    Private ReadOnly web As WebRootFixture

    Public Sub New(ByVal fixture As WebRootFixture)
        web = fixture
    End Sub

    <Fact>
    Public Sub PageHoldingTheMenuStopsAtItsLicenceCheck()
        Dim response As HttpResponseMessage = web.Client.GetAsync("Admin/frmSiteManagement.aspx").Result
        Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode)
        Assert.Contains("LicenseException", response.Content.ReadAsStringAsync().Result)
    End Sub

    <Theory>
    <InlineData("AboutSS/AboutSS.aspx", "RalveLia&#8482; (unlicensed) v.")>
    <InlineData("Calendar/frmPopupCalendar.aspx?date=2024-03-05&formloc=Form1.txtDate", "March")>
    <InlineData("Components/BrowseForm.aspx?path=/logs&server=127.0.0.1", "Unable to communicate with service to get folder list")>
    <InlineData("Components/frmShowMenu.aspx?MenuItem=Reports", "Client/Reports/frmTopQueriesByPage.aspx")>
    Public Sub PageWithoutTheMenuOpens(ByVal page As String, ByVal expected As String)
        Dim response As HttpResponseMessage = web.Client.GetAsync(page).Result
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Contains(expected, response.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub AdministratorSignsInAndLandsOnLicensingWhileUnactivated()
        Dim client As HttpResponseMessage = web.Client.GetAsync("Client/Reports/frmEmailThisReport.aspx").Result
        Assert.Equal(HttpStatusCode.Redirect, client.StatusCode)
        Assert.EndsWith("/login.aspx", client.Headers.Location.ToString())

        Dim wrong As HttpResponseMessage = web.PostBack("login.aspx", New Dictionary(Of String, String) From {{"txtSite", ""}, {"txtUserName", "admin"}, {"txtPassword", "wrong"}, {"btnLogin", "Sign in"}})
        Assert.Contains("The user name or password is not valid.", wrong.Content.ReadAsStringAsync().Result)

        Dim signedIn As HttpResponseMessage = web.PostBack("login.aspx", New Dictionary(Of String, String) From {{"txtSite", ""}, {"txtUserName", "admin"}, {"txtPassword", "admin"}, {"btnLogin", "Sign in"}})
        Assert.Equal(HttpStatusCode.Redirect, signedIn.StatusCode)
        Assert.EndsWith("/Admin/frmLicensing.aspx", signedIn.Headers.Location.ToString())
    End Sub
End Class
