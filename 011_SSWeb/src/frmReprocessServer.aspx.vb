' Confirmation page for re-processing the statistics of every site on one server. On the first
' request it reads ServerID from the query string, looks the server up and shows its name and ID
' in labels. On postback the button handlers read the ID back from lblServerID, not from the query
' string. Yes marks each of the server's sites as reprocessing and opens the server status page.
' No returns to that page without changing anything.
#Region " Imports "
Imports EvbeDex.Licensing
Imports EvbeDex.Common
Imports RalveLia.Config
#End Region

Namespace SSWeb
Public Class frmReprocessServer
    Inherits CustomPage

#Region " Private constants "
    Const TipText_Default As String = "Re-processing a server's statistics involves re-calculating the statistics for the all sites on a server from the RalveLia log files.  This operation is considered safe to use, and will have no negative effects with the exception that the site will be unavailable for reports until the re-process is complete.  To re-process the statistics for this site, click the [re-process] button."
    Const ErrorText_Server As String = "An error occurred while loading the server settings."
#End Region

#Region " Web Form Designer Generated Code "

    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents lblUserName As System.Web.UI.WebControls.Label
    Protected WithEvents lblSiteName As System.Web.UI.WebControls.Label
    Protected WithEvents lblFName As System.Web.UI.WebControls.Label
    Protected WithEvents lblServerID As System.Web.UI.WebControls.Label
    Protected WithEvents btnYes As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnNo As System.Web.UI.WebControls.LinkButton

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Title = "Re-process Server Statistics"
        DomainTitle = "Administration Area"

        MENU_Functions.BuildAdminMenu(WinXpMenu, Me)

        ' Only the first request fills the page; on postback the labels keep the values set here.
        If Not Page.IsPostBack Then
            TipText = TipText_Default
            ErrorText = ""

            ' A missing or empty ServerID skips ShowSite, so lblServerID stays blank and Yes later
            ' reports ErrorText_Server.
            If Request.QueryString("ServerID") IsNot Nothing AndAlso Request.QueryString("ServerID") <> "" Then
                ShowSite(CInt(Request.QueryString("ServerID")))
            End If
        End If
    End Sub

   
    ''' <summary>
    ''' Any exception from the lookup or the label assignments is swallowed and shown only through
    ''' ErrorText, so the labels may stay blank.
    ''' </summary>
    Private Sub ShowSite(ByVal ServerID As Integer)

        Try
            Dim tmpServer As ConfigServer = ConfigServer.GetOne(ServerID)

            lblSiteName.Text = tmpServer.Name
            ' The button handlers get the server ID only from this label.
            lblServerID.Text = CStr(tmpServer.ID)

        Catch ex As Exception
            ErrorText = ErrorText_Server
        End Try


    End Sub

    Private Sub btnYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnYes.Click

        ' A blank label means ShowSite never ran or failed, so no site is marked.
        If lblServerID.Text = "" Then
            ErrorText = ErrorText_Server
            Exit Sub
        End If

        Dim tmpServer As ConfigServer = ConfigServer.GetOne(CInt(lblServerID.Text))

        ' Each site's settings are saved separately; an exception partway leaves the sites before
        ' it already marked and skips the redirect.
        For Each tmpSite As ConfigSite In tmpServer.GetSites
            Dim sset As ConfigSiteSettings = tmpSite.GetSiteSettings
            sset.CurrentAction = "reprocessing"
            sset.Save()
        Next

        Response.Redirect("frmServerStatus.aspx?ServerID=" & lblServerID.Text)
    End Sub


    ''' <summary>
    ''' With a blank label the redirect carries an empty ServerID.
    ''' </summary>
    Private Sub btnNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNo.Click
        Response.Redirect("frmServerStatus.aspx?ServerID=" & lblServerID.Text)
    End Sub
End Class
End Namespace
