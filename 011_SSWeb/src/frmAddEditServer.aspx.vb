' Web form that either adds a new monitored server record or edits an existing one, depending on
' whether a ServerID is present in the query string. Page_Load chooses the mode on the first
' request. The EditMode setter switches which buttons and ID controls are visible. InputIsValid
' then relies on that visibility, so the mode must be set before any validation runs. Save reloads
' the record by its shown ID and updates it. Add re-checks the input, rejects duplicate IDs or
' IPs, creates the record with a new service key, and then asks the remote service to query
' status. Both paths end with a redirect to the server management page.
Option Explicit On

Imports System.Text

Imports RalveLia
Imports RalveLia.Config.Remoting.Interfaces, RalveLia.Config.Remoting.POCO
Imports EvbeDex.Web

Namespace SSWeb
Public Class frmAddEditServer
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents lblUserName As System.Web.UI.WebControls.Label
    Protected WithEvents lblServerID As System.Web.UI.WebControls.Label
    Protected WithEvents txtServerID As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents txtServerIP As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblFName As System.Web.UI.WebControls.Label
    Protected WithEvents btnCancel As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnAdd As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnSave As System.Web.UI.WebControls.LinkButton

    Protected WithEvents AutoGenerateButton As System.Web.UI.WebControls.LinkButton

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Protected WithEvents txtServerName As System.Web.UI.WebControls.TextBox

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub
#End Region

    Private Const TipText_Add As String = "A server represents a physical machine that is running the RalveLia service.  It is necessary to add a server entry for each machine on your network that will collect statistics."
    Private Const TipText_Edit As String = "A server represents a physical machine that is running the RalveLia service.  It is necessary to add a server entry for each machine on your network that will collect statistics."
    Private Const TipText_Saved As String = "Server saved."

    ''' <summary>
    ''' Backing field for EditMode; it is assigned only through the property, so control visibility
    ''' stays in step with the mode.
    ''' </summary>
    Protected _EditMode As Boolean = False

    ''' <summary>
    ''' Entry point for page
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DomainTitle = "Administration Area"

        Dim strServerID As String
        Dim AllSites As Boolean

        'Put user code to initialize the page here
        MENU_Functions.BuildAdminMenu(Me.WinXpMenu, Me)

        ErrorText = ""
        ' Only the first request reads the query string and loads stored values; on postbacks the
        ' controls keep what the user posted.
        If Not IsPostBack Then

            strServerID = Request.QueryString("ServerID")

            ' A missing or empty ServerID means add mode. Any other value goes through CInt
            ' outside ShowServer's Try, so a value such as "abc" throws here.
            If strServerID Is Nothing OrElse strServerID = "" Then
                ' this is a new server they want to enter
                EditMode = False
            Else
                ' they want to edit an existing server
                EditMode = True

                ShowServer(CInt(strServerID))
            End If

            ErrorText = ""
            AllSites = False
            If Not Request.QueryString("ServerID") Is Nothing AndAlso Request.QueryString("ServerID") <> "" Then
                ShowServer(CInt(Request.QueryString("ServerID")))
            End If
        End If
    End Sub

    Public Property EditMode() As Boolean
        Get
            Return _EditMode
        End Get
        Set(ByVal Value As Boolean)
            ' In edit mode the ID is shown as a read-only label and the ID text box and
            ' auto-generate link are hidden. This keeps the ID of an existing server out of reach,
            ' and btnSave replaces btnAdd.
            If Value Then
                Me.Title = "Edit Server"
                Me.btnAdd.Visible = False
                Me.btnSave.Visible = True
                Me.lblServerID.Visible = True
                Me.txtServerID.Visible = False
                Me.TipText = TipText_Edit
                Me.AutoGenerateButton.Visible = False
            Else
                Me.Title = "Add Server"
                Me.btnAdd.Visible = True
                Me.btnSave.Visible = False
                Me.lblServerID.Visible = False
                Me.txtServerID.Visible = True
                Me.TipText = TipText_Add
                Me.AutoGenerateButton.Visible = True
            End If
            _EditMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Fills both the label and the text box with the ID so either mode can display it. Any lookup
    ''' or conversion failure is replaced by a generic message, which can leave the fields partly
    ''' filled.
    ''' </summary>
    Private Sub ShowServer(ByVal ServerID As Integer)

        Dim ConfigServer As RalveLia.Config.ConfigServer

        Try
            ConfigServer = RalveLia.Config.ConfigServer.GetOne(ServerID)

            lblServerID.Text = ConfigServer.ID
            txtServerID.Text = ConfigServer.ID
            txtServerIP.Text = ConfigServer.IP
            txtServerName.Text = ConfigServer.Name

        Catch ex As Exception
            ErrorText = "Error occurred while getting server information. Please try again in a few minutes."
        End Try

    End Sub

    ''' <summary>
    ''' Verifies the input fields are correct
    ''' </summary>
    ''' <returns>Boolean value of correct input fields</returns>
    Private Function InputIsValid() As Boolean
        ' Gathers every problem into one HTML list rather than stopping at the first, counting
        ' them for the heading text.
        Dim sb As New StringBuilder
        Dim iCount As Integer = 0

        ' btnAdd's visibility stands in for add mode, so the ID is checked only when adding; in
        ' edit mode it comes from the label.
        If btnAdd.Visible Then
            If txtServerID.Text = "" Then
                sb.Append("Server ID cannot be blank<br>")
                iCount += 1
            Else
                Try
                    ' The parsed number is discarded; the call only tests convertibility, so "12a"
                    ' adds a message while "12" passes.
                    System.Convert.ToInt32(txtServerID.Text)
                Catch
                    sb.Append("The server ID must be an integer<br>")
                    iCount += 1
                End Try
            End If
        End If

        If txtServerIP.Text = "" Then
            sb.Append("Server IP cannot be blank<br>")
            iCount += 1
        Else
            If Not IsValidIP(txtServerIP.Text) Then
                ' The entered text is HTML-encoded because it is echoed into ErrorText, which is
                ' built with raw <br> markup.
                sb.Append("Invalid IP: " & Server.HtmlEncode(txtServerIP.Text) & " <br>")
                iCount += 1
            End If
        End If

        ' The trimmed name is written back to the control, so the save that follows stores the
        ' trimmed value.
        txtServerName.Text = txtServerName.Text.Trim

        If txtServerName.Text.Length = 0 Then
            sb.Append("Server name cannot be blank<br>")
            iCount += 1
        ElseIf txtServerName.Text.IndexOf(" ") > -1 Then
            sb.Append("Server name cannot contain spaces<br>")
            iCount += 1
        End If

        ' Picks singular or plural wording: one problem gives "problem", three give "problems".
        If iCount > 0 Then
            Dim StrS As String = "s"
            If iCount = 1 Then
                StrS = ""
            End If
            ErrorText = "Please correct the following problem" & StrS & " before proceeding:<br>" & sb.ToString
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks to see if the given IP is valid
    ''' </summary>
    ''' <param name="ip">The IP to be checked</param>
    ''' <returns>A boolean indicating valid or not</returns>
    Private Function IsValidIP(ByVal ip As String)
        Dim IsValid As Boolean = True
        Dim TmpList As String() = ip.Split(".")
        If TmpList.Length = 4 Then
            For Each strPart As String In TmpList
                Try
                    Dim num As Integer = Convert.ToInt32(strPart)
                    If num > 255 OrElse num < 0 Then
                        IsValid = False
                        Exit For
                    End If
                Catch
                    IsValid = False
                    Exit For
                End Try
            Next
        Else
            IsValid = False
        End If
        Return IsValid
    End Function

    ''' <summary>
    ''' Restarts the service
    ''' </summary>
    Private Sub btnRestartService_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim strIP As String = ""

        Try
            ' The server is looked up by the query-string ServerID, not the form fields. A lookup
            ' failure stops the sub before any query is sent.
            strIP = RalveLia.Config.ConfigServer.GetOne(CInt(Request.QueryString("ServerID"))).IP
        Catch
            ErrorText = "Failed to get ip for server id '" & Request.QueryString("ServerID") & "' service."
            Exit Sub
        End Try

        Try
            ' The configured timeout is multiplied by 60 * 1000, so a setting of 5 gives 300000.
            ServiceCommunication.ExecuteQuery(strIP, "select * from restart_server", SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
        Catch
            ErrorText = "Failed to restart service."
        End Try
    End Sub

    ''' <summary>
    ''' Verifies that a status ip is valid/checks the format of the IP
    ''' </summary>
    Private Sub valServerIP_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs)
        ' Validation starts as passing and is cleared at the first bad part, using the same
        ' four-part, 0-255 rule as IsValidIP.
        args.IsValid = True
        Dim iPart As Integer
        Dim TmpList As String() = args.Value.Split(".")

        If TmpList.Length = 4 Then
            For Each strPart As String In TmpList
                Try
                    iPart = Convert.ToInt32(strPart)
                    If iPart < 0 Or iPart >= 256 Then
                        args.IsValid = False
                        Exit Sub
                    End If
                Catch
                    args.IsValid = False
                    Exit Sub
                End Try
            Next
        Else
            args.IsValid = False
        End If
    End Sub

    ''' <summary>
    ''' Saves a server
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click

        Dim ConfigServer As RalveLia.Config.ConfigServer

        ' make sure all the values entered are ok
        If InputIsValid() Then

            ' The record is reloaded by the ID in the label, which ShowServer filled on the first
            ' request. Only the IP and name are overwritten, so the ID and other stored fields are
            ' kept.
            ConfigServer = RalveLia.Config.ConfigServer.GetOne(CInt(lblServerID.Text))
            ConfigServer.IP = txtServerIP.Text
            ConfigServer.Name = txtServerName.Text
            ConfigServer.Save()
            Dim msg As String = Server.UrlEncode(TipText_Saved)
            Me.Response.Redirect("frmServerManagement.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Adds a server to the server list
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click

        Dim ConfigServer As RalveLia.Config.ConfigServer

        ' Make sure all the values entered are OK
        If InputIsValid() Then

            ' Add repeats checks already made by InputIsValid, this time on trimmed text, and
            ' stops at the first failure with a single message.
            Try
                System.Convert.ToInt32(txtServerID.Text.Trim)
            Catch
                ErrorText = "The Server ID must be an integer."
                Exit Sub
            End Try

            If txtServerName.Text.Trim.Length = 0 Then
                ErrorText = "Server names must be at least one character."
                Exit Sub
            End If

            If txtServerIP.Text.Trim.Length = 0 Then
                ErrorText = "Please enter an IP."
                Exit Sub
            End If

            'we need to make sure that the server name does not contain spaces
            If txtServerName.Text.Trim.IndexOf(" ") > -1 OrElse txtServerName.Text.Trim.IndexOf(vbTab) > -1 Then
                ErrorText = "Server names cannot contain spaces or tabs."
                Exit Sub
            End If

            ' Uniqueness is checked for the ID first, then the IP, so a request that clashes on
            ' both reports only the ID.
            If RalveLia.Config.ConfigServer.ServerIDExists(CInt(txtServerID.Text.Trim)) Then
                ErrorText = "That Server ID is already in use."
                Exit Sub
            End If

            If RalveLia.Config.ConfigServer.ServerIPExists(txtServerIP.Text.Trim) Then
                ErrorText = "That Server IP is already in use."
                Exit Sub
            End If

            'Add the new server
            ConfigServer = New RalveLia.Config.ConfigServer
            ConfigServer.ID = CInt(txtServerID.Text.Trim)
            ConfigServer.IP = txtServerIP.Text.Trim
            ConfigServer.Name = txtServerName.Text.Trim
            ' Each new server gets its own generated service key. It is saved with the record and
            ' then passed to the remote service below.
            ConfigServer.ServiceKey = RalveLia.Config.ConfigServer.CreateKey()
            ConfigServer.Save()

            Dim msg As String
            Dim qoService As ISiteList

            Try
                ' Connects through remoting to the new server's IP and asks it to query status for
                ' all sites using the new key. Any failure is ignored, so the server is still
                ' added when its service cannot be reached.
                qoService = CType(Activator.GetObject(GetType(ISiteList), String.Format("tcp://{0}:50003/SiteList", ConfigServer.IP)), ISiteList)
                qoService.QueryStatusForAllSites(ConfigServer.ServiceKey)
            Catch
            End Try

            msg = Server.UrlEncode(TipText_Saved)
            Me.Response.Redirect("frmServerManagement.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Cancels the save
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Response.Redirect("frmServerManagement.aspx")
    End Sub

    ''' <summary>
    ''' Fills the ServerID with a free server ID
    ''' </summary>
    Private Sub AutoGenerateButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AutoGenerateButton.Click
        ' Places a free ID in the text box. The user can still edit it before Add, where the
        ' duplicate-ID check still applies.
        txtServerID.Text = RalveLia.Config.ConfigServer.GetFreeServerID()
    End Sub

End Class
End Namespace
