' Lets an administrator move a site's log files from the server that hosts it to another
' configured server, editing the site's log paths along the way. Page_Load builds the admin menu
' and sends Professional-licensed installs back to site management. On first load it reads the
' SiteID query value and calls ShowSite to fill the labels, destination list and path boxes.
' btnYes_Click reloads the site from that same query value, rejects loopback servers and hands the
' chosen server and edited paths to SiteAdmin.internalMoveSite. Problems are reported through
' ErrorText, and success or cancel redirects to the site status page.
Imports EvbeDex.Common
Imports ALSARO.WebControls.Navigation
Imports System.Web.UI.WebControls

Namespace SSWeb
Public Class frmMoveSite
    Inherits CustomPage


    ''' <summary>
    ''' Shown as the page tip only on the first, non-postback load.
    ''' </summary>
    Const TipText_Default As String = "Signaling a site to move will instruct the current server that hosts this site to move all of its Smarter Log files to the destination server.  After the file move is completed, the new settings for server will be implemented.  The time required to complete this process is proportional to the size of the site."

#Region " Web Form Designer Generated Code "

    Protected WithEvents WinXpMenu As Global.ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents btnDelete As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblSiteName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblSiteID As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblServerCurrent As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label5 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents SmarterLogPath As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label6 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents LogPath As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label7 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents LogExportPath As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents LogExportURL As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label8 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnYes As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnNo As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnlMain As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lstDestinationServer As Global.System.Web.UI.WebControls.DropDownList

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

        Title = "Move Site"
        DomainTitle = "Administration Area"
        MENU_Functions.BuildAdminMenu(Me.WinXpMenu, Me)

        'Only powerful users can change these settings
        If Licensing.Functionality = FunctionalityKeyType.Professional Then
            ' Response.Redirect with a single argument ends the response, so nothing below runs
            ' for these installs.
            Response.Redirect("frmSiteManagement.aspx")
        End If

        ' Filling the controls only on first load keeps the user's list selection and edited paths
        ' on postback; running ShowSite again would clear the list and overwrite the text boxes.
        If Not IsPostBack Then

            TipText = TipText_Default
            ErrorText = ""

            'Load site and verify sid param
            If Not Request.QueryString("SiteID") Is Nothing AndAlso Request.QueryString("SiteID") <> "" Then
                ' The value goes through CInt, so a non-numeric SiteID throws here, before
                ' ShowSite's Try block is entered.
                ShowSite(CInt(Request.QueryString("SiteID")))
            Else
                Response.Redirect("frmSiteManagement.aspx")
            End If

        End If


    End Sub

    ''' <summary>
    ''' Loads the site by ID and fills the labels, destination list and the four path boxes from the
    ''' site's settings. A loopback host hides the form but still lets the remaining fields load.
    ''' </summary>
    Private Sub ShowSite(ByVal SiteID As Integer)

        Try
            Dim oConfigSite As RalveLia.Config.ConfigSite = RalveLia.Config.ConfigSite.GetOne(SiteID)

            lblSiteID.Text = oConfigSite.ID

            Dim objConfigServer As RalveLia.Config.ConfigServer = oConfigSite.GetServer

            ' When the host uses the loopback address, the move form and Yes button are hidden.
            If objConfigServer.IP = "127.0.0.1" Then
                ErrorText = "Cannot move a site to or from a server with IP address 127.0.0.1.  To resolve this problem, please assign the real IP addresses for both machines via server management."
                Me.btnYes.Visible = False
                Me.pnlMain.Visible = False
            End If

            Me.lblServerCurrent.Text = objConfigServer.Name & " (" & objConfigServer.ID & ")"

            Me.lblSiteName.Text = oConfigSite.Name

            ' Load the list of potentially destination servers
            lstDestinationServer.Items.Clear()
            Dim oAllConfigServers() As RalveLia.Config.ConfigServer = RalveLia.Config.ConfigServer.GetAll()
            For Each objConfigServer_All As RalveLia.Config.ConfigServer In oAllConfigServers
                ' The current host is left out of the list. Example: with servers 1, 2 and 3 and
                ' the site on 2, the list holds "name (1)" and "name (3)" with values 1 and 3.
                ' With only one server the list is empty, which btnYes_Click detects through
                ' SelectedItem.
                If (objConfigServer.ID <> objConfigServer_All.ID) Then
                    lstDestinationServer.Items.Add(New ListItem(objConfigServer_All.Name & " (" & objConfigServer_All.ID & ")", objConfigServer_All.ID))
                End If
            Next

            Dim objSiteSettings As RalveLia.Config.ConfigSiteSettings = oConfigSite.GetSiteSettings()

            Me.SmarterLogPath.Text = objSiteSettings.SmarterLogPath
            Me.LogPath.Text = objSiteSettings.LogFilePath
            Me.LogExportPath.Text = objSiteSettings.LogFileExportPath
            Me.LogExportURL.Text = objSiteSettings.LogFileExportPathURL

        Catch ex As Exception
            ' Any exception in the loading steps ends up here. Controls filled before the failure
            ' keep their values.
            ErrorText = "An error occurred while loading the settings."
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same redirect rule as btnNo_Click, with the signature of an ImageButton click
    ''' handler.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)

        If (Not (Request.QueryString("SiteID") Is Nothing)) AndAlso (Not (Request.QueryString("SiteID") = "")) Then
            Response.Redirect("frmSiteStatus.aspx?siteID=" & Request.QueryString("SiteID"))
        Else
            Response.Redirect("frmSiteManagement.aspx")
        End If

    End Sub

    ''' <summary>
    ''' Starts the move. The site is looked up again from the query string, not from lblSiteID.
    ''' </summary>
    Private Sub btnYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnYes.Click

        Dim oSiteAdmin As New SiteAdmin()

        Dim oConfigSite As RalveLia.Config.ConfigSite = RalveLia.Config.ConfigSite.GetOne(CInt(Request.QueryString("SiteID")))

        Dim objConfigServer As RalveLia.Config.ConfigServer = oConfigSite.GetServer()
        If lstDestinationServer.SelectedItem Is Nothing Then
            ErrorText = "No destination server is available. Please configure another server via server management."
            Exit Sub
        End If
        ' The item value is the server ID written by ShowSite, so it converts back to an integer
        ' for the lookup.
        Dim objConfig_DestinationServer As RalveLia.Config.ConfigServer = RalveLia.Config.ConfigServer.GetOne(System.Convert.ToInt32(lstDestinationServer.SelectedItem.Value))

        If objConfigServer.IP.Trim = "127.0.0.1" Or objConfig_DestinationServer.IP.Trim = "127.0.0.1" Then

            ErrorText = "Cannot move a site to or from a server with IP address 127.0.0.1.  To resolve this problem, please assign the real IP addresses for both machines via server management."

        Else
            ' The move routine reports its outcome as a string instead of throwing.
            Dim Errors As String = oSiteAdmin.internalMoveSite(CInt(Request.QueryString("SiteID")), System.Convert.ToInt32(lstDestinationServer.SelectedItem.Value), SmarterLogPath.Text, LogPath.Text, LogExportPath.Text, LogExportURL.Text)

            ' Only a result that begins with "ERROR" counts as a failure. Any other text,
            ' including an empty string, is treated as success and redirects.
            If Errors.StartsWith("ERROR") Then
                ErrorText = Errors
                SSWeb.Utility.Log.Trace(ErrorText, 99, 1)
            Else
                'success, return to status page
                Response.Redirect("frmSiteStatus.aspx?siteID=" & Request.QueryString("SiteID"))
            End If

        End If

    End Sub

    ''' <summary>
    ''' Cancels the move: goes back to the site's status page when a SiteID is present, otherwise to
    ''' site management.
    ''' </summary>
    Private Sub btnNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNo.Click
        If (Not (Request.QueryString("SiteID") Is Nothing)) AndAlso (Not (Request.QueryString("SiteID") = "")) Then
            Response.Redirect("frmSiteStatus.aspx?siteID=" & Request.QueryString("SiteID"))
        Else
            Response.Redirect("frmSiteManagement.aspx")
        End If
    End Sub
End Class
End Namespace
