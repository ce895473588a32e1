Imports System.IO
Imports System.Web
Imports RalveLia.Config
Imports SSWeb.Utility

Namespace SSWeb
    ''' <summary>
    ''' The 2.x web application. Start reads the settings from the Config folder of the web root,
    ''' loads the DNS cache and starts the background threads; End stops them and saves the cache.
    ''' </summary>
    Public Class [Global]
        Inherits System.Web.HttpApplication

        Public Shared IsApplicationEnding As Boolean = False
        ''' <summary>Host, port and application path of the last request, without a trailing /.</summary>
        Public Shared lastFullAppPath As String = ""
        Public Shared dnsCacher As dnsCache

        ''' <summary>
        ''' The user of this session; a signed-out user until login.aspx sets one. Nothing outside a
        ''' request with a session.
        ''' </summary>
        Public Shared Property CurrentUser() As LoggedInUserInfo
            Get
                Dim ctx As HttpContext = HttpContext.Current
                If ctx Is Nothing OrElse ctx.Session Is Nothing Then Return Nothing
                If ctx.Session("CurrentUser") Is Nothing Then ctx.Session("CurrentUser") = New LoggedInUserInfo
                Return CType(ctx.Session("CurrentUser"), LoggedInUserInfo)
            End Get
            Set(ByVal Value As LoggedInUserInfo)
                HttpContext.Current.Session("CurrentUser") = Value
            End Set
        End Property

        ''' <summary>
        ''' Points the session's skin and image paths at the skin in the settings (Styles/[skin]/),
        ''' the Default skin when that folder is missing.
        ''' </summary>
        Public Shared Sub LoadSkin()
            Dim skin As String = AppConfigFile.Settings.Skin
            If skin Is Nothing OrElse skin = "" OrElse Not Directory.Exists(Path.Combine(WebSiteConstants.PhysicalAppPath, "Styles", skin)) Then skin = "Default"
            HttpContext.Current.Session("SkinPath") = WebSiteConstants.VirtualAppPath & "Styles/" & skin & "/Other/"
            HttpContext.Current.Session("ImagePath") = WebSiteConstants.VirtualAppPath & "Styles/" & skin & "/Images/"
        End Sub

        Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
            AppConfigFile.ConfigPath = WebSiteConstants.PhysicalConfigPathNS
            dnsCacher = New dnsCache
            dnsCacher.ipList = New Hashtable
            dnsCacher.savePath = Path.Combine(WebSiteConstants.PhysicalConfigPathNS, "dnsCache.dat")
            dnsCacher.filterFrequency = New TimeSpan(0, 10, 0)
            Try
                If File.Exists(dnsCacher.savePath) Then dnsCacher.GetInfo()
            Catch ex As Exception
                Log.Trace(ex)
            End Try
            dnsCacher.filterThread = New Threading.Thread(AddressOf dnsCacher.FilterThreadSub)
            dnsCacher.filterThread.IsBackground = True
            dnsCacher.StartFilter()
            ServiceCommunication.StartThread()
            BackgroundTasks.cleanImages.start()
            BackgroundTasks.emailReports.start()
        End Sub

        Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
            LoadSkin()
        End Sub

        Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
            lastFullAppPath = Request.Url.Authority & Request.ApplicationPath.TrimEnd("/"c)
        End Sub

        Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
            IsApplicationEnding = True
            ServiceCommunication.StopThread()
            BackgroundTasks.cleanImages.StopThread()
            BackgroundTasks.emailReports.StopThread()
            Try
                dnsCacher.SaveInfo()
            Catch ex As Exception
                Log.Trace(ex)
            End Try
        End Sub

    End Class
End Namespace
