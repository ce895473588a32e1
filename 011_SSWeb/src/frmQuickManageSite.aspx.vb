' Serves an admin menu page for one site, chosen by the SiteID query-string value, which every
' handler reads again from the request rather than from stored state. Page_Load loads the site to
' set the page heading and builds the admin menu on each request. The edit and back buttons
' redirect within the admin area. The users, settings and import buttons each emit a script that
' opens the site's own Default.aspx, with a page parameter, in a separate browser window.
Imports System.Web.UI.WebControls
Imports SSWeb.Utility
Imports ALSARO.WebControls.Navigation
Imports RalveLia.Config

Namespace SSWeb
Public Class frmQuickManageSite
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents WinXpMenu As ASPnetMenu
    Protected WithEvents Label6 As Label
    Protected WithEvents lblSiteID As Label
    Protected WithEvents lblUserName As Label
    Protected WithEvents lblSiteName As Label
    Protected WithEvents RemoveFilesBox As CheckBox
    Protected WithEvents btnYes As LinkButton
    Protected WithEvents btnNo As LinkButton
    Protected WithEvents btnEditGo As LinkButton
    Protected WithEvents btnUserGo As LinkButton
    Protected WithEvents btnSSGo As LinkButton
    Protected WithEvents btnSiteImpGo As LinkButton
    ' NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object
    Protected WithEvents btnBack As LinkButton

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Help text for the tip area; Page_Load assigns it only on the first request of the page.
    ''' </summary>
    Private Const TipText_Default As String = "From this Page you can Quick Manage a site, by accessing both RalveLia Admin Only and Client Controlled areas to perform tasks that end users might find daunting."

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Title = "Manage Site Menu"

        Dim siteid As Integer
        Dim TempSite As ConfigSite

        ' The site is fetched on every request, postbacks included, so DomainTitle shows the
        ' site's name each time; only the tip text is limited to the first load.
        siteid = CInt(Request.QueryString("SiteID"))

        TempSite = ConfigSite.GetOne(siteid)
        DomainTitle = TempSite.Name

        MENU_Functions.BuildAdminMenu(WinXpMenu, Me)

        If Not IsPostBack Then 'The first time the page comes it won't be a postback
            TipText = TipText_Default
        End If
    End Sub

    Private Sub btnInfoGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim TempSiteID As Integer
        TempSiteID = CInt(Request.QueryString("SiteID"))

        Response.Redirect("frmSiteStatus.aspx?SiteID=" & CStr(TempSiteID))
    End Sub

    Private Sub btnEditGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEditGo.Click
        Dim TempSiteID As Integer
        TempSiteID = CInt(Request.QueryString("SiteID"))

        Response.Redirect("frmAddEditSite.aspx?SiteID=" & CStr(TempSiteID))
    End Sub

    Private Sub btnDeleteGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim TempSiteID As Integer
        TempSiteID = CInt(Request.QueryString("SiteID"))

        Response.Redirect("frmDeleteSite.aspx?SiteID=" & CStr(TempSiteID))
    End Sub

    Private Sub btnUserGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUserGo.Click
        Dim myString As String
        Dim TempSiteID As Integer
        TempSiteID = CInt(Request.QueryString("SiteID"))
        ' This is a named target, not a reserved one, so the browser reuses the same window when
        ' any of these three buttons opens a page under the same name.
        Dim windowName As String = "_new"

        ' Only a positive SiteID builds the script; otherwise the click does nothing and the page
        ' simply re-renders. For SiteID=42 the window opens VirtualAppPath followed by
        ' Default.aspx?SiteID=42&page=frmAdminUsers.aspx.
        If TempSiteID > 0 Then
            myString = "<script language='JavaScript'>" _
            & "myWindow = window.open('" & WebSiteConstants.VirtualAppPath & "Default.aspx?SiteID=" & TempSiteID & "&page=frmAdminUsers.aspx ', '" & windowName & "')" _
            & "</script>"
            ' The block is written into the response to this postback, so the window opens when
            ' the browser loads the returned page.
            RegisterClientScriptBlock("mywindow", myString)
        End If

    End Sub

    Private Sub btnSSGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSSGo.Click
        Dim myString As String
        Dim TempSiteID As Integer
        TempSiteID = CInt(Request.QueryString("SiteID"))
        Dim windowName As String = "_new"

        ' This follows the same pattern as the users button and differs only in the page
        ' parameter, here frmSiteSettings.aspx.
        If TempSiteID > 0 Then
            myString = "<script language='JavaScript'>" _
            & "myWindow = window.open('" & WebSiteConstants.VirtualAppPath & "Default.aspx?SiteID=" & TempSiteID & "&page=frmSiteSettings.aspx ', '" & windowName & "')" _
            & "</script>"
            RegisterClientScriptBlock("mywindow", myString)
        End If

    End Sub

    Private Sub btnSiteImpGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSiteImpGo.Click
        Dim myString As String
        Dim TempSiteID As Integer
        TempSiteID = CInt(Request.QueryString("SiteID"))
        Dim windowName As String = "_new"

        ' Same pattern again, passing frmImportSettings.aspx as the page to open.
        If TempSiteID > 0 Then
            myString = "<script language='JavaScript'>" _
            & "myWindow = window.open('" & WebSiteConstants.VirtualAppPath & "Default.aspx?SiteID=" & TempSiteID & "&page=frmImportSettings.aspx ', '" & windowName & "')" _
            & "</script>"
            RegisterClientScriptBlock("mywindow", myString)
        End If

    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("frmSiteManagement.aspx")
    End Sub
End Class
End Namespace
