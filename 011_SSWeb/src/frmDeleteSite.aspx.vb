' Shows a confirmation page for deleting a site. On first load it reads SiteID from the query
' string and shows the site's ID and name. On Yes it first sends a delete statement for the site
' through ServiceCommunication. The table it targets depends on the checkbox. Only after that call
' succeeds does it remove the site's configuration record. Any failure stays on the page with an
' error. Success or No returns to site management.
Option Strict On
Option Explicit On 

Namespace SSWeb
Public Class frmDeleteSite
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents btnDelete As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblUserName As System.Web.UI.WebControls.Label
    Protected WithEvents lblSiteName As System.Web.UI.WebControls.Label
    Protected WithEvents Label6 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSiteID As System.Web.UI.WebControls.Label
    Protected WithEvents RemoveFilesBox As System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnYes As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnNo As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnCancel As System.Web.UI.WebControls.ImageButton

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Const TipText_Default As String = "Deleting a site is a permanent operation.  Be sure you understand the implications of performing this operation before you do so.  If you choose to delete SmarterLog files, you will have no way of restoring the log files from this site unless you have made backups."

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Title = "Delete Site"
        DomainTitle = "Administration Area"
        MENU_Functions.BuildAdminMenu(Me.WinXpMenu, Me)
        If Not IsPostBack Then
            TipText = TipText_Default
            ErrorText = ""
            ' A missing or empty SiteID skips loading. A non-numeric value makes CInt throw.
            If Not Request.QueryString("SiteID") Is Nothing AndAlso Request.QueryString("SiteID") <> "" Then
                ShowSite(CInt(Request.QueryString("SiteID")))
            End If
        End If
    End Sub

    Private Sub ShowSite(ByVal SiteID As Integer)
        Dim site As RalveLia.Config.ConfigSite = RalveLia.Config.ConfigSite.GetOne(SiteID)
        ' If the site is not found, the labels stay empty and the error text is set.
        If site Is Nothing Then
            ' Error
            ErrorText = "An error occurred while loading the site settings.  Please contact support."
            Exit Sub
        End If
        lblSiteID.Text = site.ID.ToString()
        lblSiteName.Text = site.Name

    End Sub

    Private Sub btnYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnYes.Click
        Try
            ' A checked box targets config_sites. An unchecked box targets config_sites_no_delete.
            ' Both statements are sent through the same call with the site ID as the first
            ' argument.
            If RemoveFilesBox.Checked Then
                ' Delete the entire site
                ServiceCommunication.ExecuteQueryOnSite(lblSiteID.Text, "delete from config_sites where siteID=" & CInt(lblSiteID.Text).ToString())
            Else
                ' Just delete the configuration, NOT the log entries
                ServiceCommunication.ExecuteQueryOnSite(lblSiteID.Text, "delete from config_sites_no_delete where siteID=" & CInt(lblSiteID.Text).ToString())
            End If
            ' This runs only if the query above returned without an exception, so a failed service
            ' call leaves the configuration record in place.
            RalveLia.Config.ConfigSite.Delete(CInt(lblSiteID.Text))
        Catch ex As System.Exception
            ' Only messages mentioning "Site ID" are shown word for word. Everything else gets the
            ' generic support message.
            If ex.Message.IndexOf("Site ID") > -1 Then
                ErrorText = ex.Message
            Else
                ErrorText = "An error occurred while deleting the site.  Please contact support."
            End If
            ' Skipping the redirect keeps the error visible on this page.
            Exit Sub
        End Try
        Response.Redirect("frmSiteManagement.aspx")
    End Sub

    Private Sub btnNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNo.Click
        ' No leaves the site untouched and goes back to site management.
        Response.Redirect("frmSiteManagement.aspx")
    End Sub
End Class
End Namespace
