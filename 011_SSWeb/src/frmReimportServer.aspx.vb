' Serves a confirmation page for re-importing a whole server, identified by the ServerID
' query-string value. On the first request ShowSite loads the server and writes its name and ID
' into labels. View state carries those labels to the postback, where the Yes handler reads the ID
' back. It then marks the settings of each site on that server with the action "reimporting",
' saves them and redirects to the server status page. The No handler only redirects there.
Imports System.Web.UI.WebControls
Imports SSWeb.Utility
Imports ALSARO.WebControls.Navigation
Imports RalveLia.Config

Namespace SSWeb
Public Class frmReimportServer
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    Protected WithEvents WinXpMenu As ASPnetMenu
    Protected WithEvents lblUserName As Label
    Protected WithEvents lblSiteName As Label
    Protected WithEvents lblFName As Label
    Protected WithEvents btnYes As LinkButton
    Protected WithEvents btnNo As LinkButton
    Protected WithEvents lblServerID As Label

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Const TipText_Default As String = "Re-importing a server involves deleting ALL RalveLia data files for the <b><font color=yellow>entire server</font></b> and re-importing from the original log files.  This change is <b><font color=yellow>irreversable</font></b>, and only those original log files that exist will be re-imported.  <b><font color=yellow>All data in previous log files that no longer exist will be gone forever.</font></b>  To re-import this server, click the [re-import] button."
    Private Const ErrorText_Server As String = "An error occurred while loading the server settings."

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Title = "Re-Import Server"
        DomainTitle = "Administration Area"
        MENU_Functions.BuildAdminMenu(WinXpMenu, Me)

        If Not IsPostBack Then 'The first time the page comes it won't be a postback
            TipText = TipText_Default
            ErrorText = ""
            ' A missing or empty ServerID skips loading and leaves the labels blank, so a later
            ' Yes click stops at its empty-ID check.
            If Not Request.QueryString("ServerID") Is Nothing AndAlso Request.QueryString("ServerID") <> "" Then
                ShowSite(CInt(Request.QueryString("ServerID")))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Any exception while loading is caught and reported through ErrorText instead of ending the
    ''' request; the labels then keep their empty values.
    ''' </summary>
    Private Sub ShowSite(ByVal ServerID As Integer)
        Try

            Dim TempServer As ConfigServer

            TempServer = ConfigServer.GetOne(ServerID)
            lblSiteName.Text = TempServer.Name
            lblServerID.Text = TempServer.ID

        Catch ex As Exception
            ErrorText = ErrorText_Server
        End Try

    End Sub

    Private Sub btnYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnYes.Click
        Dim TempSettings As ConfigSiteSettings
        Dim s As ConfigSite
        Dim arSites As ConfigSite()

        Dim TempServer As ConfigServer
        ' The ID comes back from lblServerID, which ShowSite filled on the first request and view
        ' state keeps on postback. If loading failed, the label is empty.
        If lblServerID.Text = "" Then
            ErrorText = ErrorText_Server
            Exit Sub
        End If
        TempServer = ConfigServer.GetOne(CInt(lblServerID.Text))
        arSites = TempServer.GetSites()
        ' An empty site array skips the loop and goes straight to the redirect. Each site's
        ' settings are loaded, given the new action and saved one at a time, so a failure part way
        ' through leaves the earlier sites already marked.
        For Each s In arSites
            TempSettings = s.GetSiteSettings()
            TempSettings.CurrentAction = "reimporting"
            TempSettings.Save()
        Next

        Response.Redirect("frmServerStatus.aspx?ServerID=" & lblServerID.Text)
    End Sub

    Private Sub btnNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNo.Click
        Response.Redirect("frmServerStatus.aspx?ServerID=" & lblServerID.Text)
    End Sub

End Class
End Namespace
