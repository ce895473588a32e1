' Shows a confirmation page for removing a server record. On first load it reads ServerID from the
' query string and fills the labels with that server's ID, IP and name. The Yes handler later
' deletes by the number held in lblServerID, so that label carries the ID from the first request
' to the postback. A successful delete or a click on No returns to the server management page. A
' failed delete stays on this page and shows an error.
Option Strict On
Option Explicit On 

Namespace SSWeb
Public Class frmDeleteServer
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    Protected WithEvents lblUserName As System.Web.UI.WebControls.Label
    Protected WithEvents Label6 As System.Web.UI.WebControls.Label
    Protected WithEvents lblFName As System.Web.UI.WebControls.Label
    Protected WithEvents lblServerID As System.Web.UI.WebControls.Label
    Protected WithEvents lblServerIP As System.Web.UI.WebControls.Label
    Protected WithEvents lblServerName As System.Web.UI.WebControls.Label
    Protected WithEvents btnYes As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnNo As System.Web.UI.WebControls.LinkButton
    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Const TipText_Default As String = "Deleting a server will remove it from RalveLia, but the service will not be uninstalled automatically.  Before deleting a server, all sites on that server must be deleted.  You may not delete a server that has sites."

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Title = "Delete Server"
        DomainTitle = "Administration Area"
        MENU_Functions.BuildAdminMenu(Me.WinXpMenu, Me)
        If Not IsPostBack Then
            TipText = TipText_Default
            ErrorText = ""
            ' The Nothing and empty checks keep CInt from running on a missing value, but a
            ' non-numeric ServerID is not checked and throws here.
            If Not Request.QueryString("ServerID") Is Nothing AndAlso Request.QueryString("ServerID") <> "" Then
                ShowServer(CInt(Request.QueryString("ServerID")))
            End If
        End If
    End Sub

    Private Sub ShowServer(ByVal ServerID As Integer)
        Dim server As RalveLia.Config.ConfigServer = RalveLia.Config.ConfigServer.GetOne(ServerID)
        ' An unknown ID leaves the labels unfilled and only sets the error text.
        If server Is Nothing Then
            ErrorText = "The server could not be found."
            Exit Sub
        End If
        lblServerID.Text = server.ID.ToString()
        lblServerIP.Text = server.IP
        lblServerName.Text = server.Name
    End Sub

    Private Sub btnYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnYes.Click
        Try
            ' The ID is parsed from the label text. If ShowServer did not fill it, CInt can throw
            ' and lands in the Catch below like any other failure.
            RalveLia.Config.ConfigServer.Delete(CInt(lblServerID.Text))
        Catch ex As System.Exception
            ' Exceptions whose message contains one of these two fragments are shown to the user
            ' word for word. Every other exception is replaced by generic text.
            If ex.Message.IndexOf("Server cannot") > -1 Then
                ErrorText = ex.Message
            ElseIf ex.Message.IndexOf("currently sites assigned") > -1 Then
                ErrorText = ex.Message
            Else
                ErrorText = "An error was encountered while trying to delete the server."
            End If
            ' Leaving here skips the redirect, so the error text stays visible on this page.
            Exit Sub
        End Try
        Response.Redirect("frmServerManagement.aspx")
    End Sub

    Private Sub btnNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNo.Click
        ' Returns to server management without deleting anything.
        Response.Redirect("frmServerManagement.aspx")
    End Sub
End Class
End Namespace
