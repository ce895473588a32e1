' Confirmation page for re-processing one site's statistics. On the first request it reads SiteID
' from the query string and shows the site's ID and name in labels. lblSiteID then carries the ID
' into the button handlers on postback. Yes sets the site's CurrentAction to "reprocessing", saves
' it, notifies the service through ServiceCommunication.updateOneSite, and opens the site status
' page. No returns to that page without changing anything.
#Region " Imports "
Imports EvbeDex.Licensing
Imports EvbeDex.Common
Imports RalveLia.Config
#End Region

Namespace SSWeb
Public Class frmReprocessSite
    Inherits CustomPage

#Region " Private constants "
    Const TipText_Default As String = "Re-processing a site's statistics involves re-calculating the statistics for the specified site from the RalveLia log files.  This operation is considered safe to use, and will have no negative effects with the exception that the site will be unavailable for reports until the re-process is complete.  Changing the time zone for a site also initiates a re-process.  To re-process the statistics for this site, click the [re-process] button."
    Const ErrorText_Site As String = "An error occurred while loading the site settings."
#End Region

#Region " Web Form Designer Generated Code "

    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents lblUserName As System.Web.UI.WebControls.Label
    Protected WithEvents lblSiteName As System.Web.UI.WebControls.Label
    Protected WithEvents Label6 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSiteID As System.Web.UI.WebControls.Label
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
        Title = "Re-process Site Statistics"
        DomainTitle = "Administration Area"

        MENU_Functions.BuildAdminMenu(WinXpMenu, Me)

        ' Only the first request fills the labels; on postback they keep the values set here.
        If Not Page.IsPostBack Then
            TipText = TipText_Default
            ErrorText = ""

            ' A missing or empty SiteID skips ShowSite and leaves both labels blank.
            If Request.QueryString("SiteID") IsNot Nothing AndAlso Request.QueryString("SiteID") <> "" Then
                ShowSite(CInt(Request.QueryString("SiteID")))
            End If
        End If
    End Sub


    ''' <summary>
    ''' Any exception from the lookup or the label assignments is swallowed and shown only through
    ''' ErrorText.
    ''' </summary>
    Private Sub ShowSite(ByVal SiteID As Integer)

        Try
            Dim tmpSite As ConfigSite = ConfigSite.GetOne(SiteID)

            lblSiteID.Text = CStr(tmpSite.ID)
            lblSiteName.Text = tmpSite.Name

        Catch ex As Exception
            ErrorText = ErrorText_Site
        End Try


    End Sub


    Private Sub btnYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnYes.Click
        ' The settings are fetched with the site ID from the label, so they belong to the site
        ' shown on the page.
        Dim sset As ConfigSiteSettings = ConfigSiteSettings.GetOne(CInt(lblSiteID.Text))
        sset.CurrentAction = "reprocessing"
        sset.Save()

        ' The service is called only after Save, so by then the stored action is already
        ' "reprocessing".
        ServiceCommunication.updateOneSite(sset.SiteID)

        Response.Redirect("frmSiteStatus.aspx?SiteID=" & lblSiteID.Text)
    End Sub


    ''' <summary>
    ''' With a blank label the redirect carries an empty SiteID.
    ''' </summary>
    Private Sub btnNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNo.Click
        Response.Redirect("frmSiteStatus.aspx?SiteID=" & lblSiteID.Text)
    End Sub
End Class
End Namespace
