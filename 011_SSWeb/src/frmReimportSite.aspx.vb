' Asks an administrator to confirm re-importing one site and, on confirmation, marks that site for
' re-import. The first request takes the site ID from the query string and shows the site's ID and
' name. After that, the ID label carries the site between requests, because both buttons read the
' ID back from lblSiteID and not from the query string. Confirming writes the action to the site's
' settings, tells the service about the site and goes to the site status page. Cancelling goes
' straight to the status page.
Namespace SSWeb
Public Class frmReimportSite
    Inherits SSWeb.CustomPage

    Private Const TipText_Default As String = "Re-importing a site involves deleting ALL RalveLia data files for the specified site and re-importing from the original log files.  This change is <b><font class=tiptextcaution>irreversable</font></b>, and only those original log files that exist will be re-imported.  <b><font class=tiptextcaution>All data in previous log files that no longer exist will be gone forever.</font></b>  To re-import this site, click the [re-import] button."
    Private Const ErrorText_Site As String = "An error occurred while loading the site settings."

    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents lblUserName As System.Web.UI.WebControls.Label
    Protected WithEvents lblSiteName As System.Web.UI.WebControls.Label
    Protected WithEvents Label6 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSiteID As System.Web.UI.WebControls.Label
    Protected WithEvents btnYes As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnNo As System.Web.UI.WebControls.LinkButton

#Region " Web Form Designer Generated Code "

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
        'Put user code to initialize the page here
        Title = "Re-Import Site"
        DomainTitle = "Administration Area"
        Call MENU_Functions.BuildAdminMenu(WinXpMenu, Me)
        If Not IsPostBack Then
            TipText = TipText_Default
            ErrorText = ""

            ' A missing or empty SiteID leaves the labels untouched, so no site is shown.
            If Not Request.QueryString("SiteID") Is Nothing Then
                If Not Request.QueryString("SiteID") = "" Then
                    ShowSite(CType(Request.QueryString("SiteID"), Integer))
                End If
            End If
        End If
    End Sub

    Private Sub ShowSite(ByVal SiteID As Integer)
        Try
            Dim site As RalveLia.Config.ConfigSite = RalveLia.Config.ConfigSite.GetOne(SiteID)
            lblSiteID.Text = CType(site.ID, String)
            lblSiteName.Text = CType(site.Name, String)
        Catch ex As Exception
            ' Any failure while fetching or reading the site only sets the error text and leaves
            ' the labels as they were.
            ErrorText = ErrorText_Site
        End Try
    End Sub

    Private Sub btnYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnYes.Click
        Dim ConfigSiteSettings As RalveLia.Config.ConfigSiteSettings = RalveLia.Config.ConfigSiteSettings.GetOne(CType(lblSiteID.Text, Integer))
        ' The action is saved before the service is called, so the stored settings already carry
        ' "reimporting" when updateOneSite is told about the site.
        ConfigSiteSettings.CurrentAction = "reimporting"
        ConfigSiteSettings.Save()
        ServiceCommunication.updateOneSite(ConfigSiteSettings.SiteID)
        Response.Redirect("frmSiteStatus.aspx?SiteID=" & lblSiteID.Text)
    End Sub

    Private Sub btnNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNo.Click
        Response.Redirect("frmSiteStatus.aspx?SiteID=" & lblSiteID.Text)
    End Sub

End Class
End Namespace
