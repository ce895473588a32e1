Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Web.UI
Imports System.Web

Imports SSWeb.Utility
Imports EvbeDex.Common

Namespace SSWeb
''' <summary>
''' Lets a user view and change their profile and report defaults. The "Action" query value picks
''' the mode: "Edit" loads the signed-in user, "EditUser" loads a user whose name comes
''' Base64-encoded in the "UserName" query value, and any other value shows a blank form for adding
''' a user. Page_Load fills the controls only on the first request. btnSave_Click reads them back on
''' postback, validates them and saves through ConfigUser. Both methods read the same query values,
''' so the postback must keep the original query string. Both methods also decode the user name the
''' same way.
''' </summary>
Public Class frmMySettings
    Inherits CustomPage

    'This view is very similar to a UserEdit page, but a user's own forms present other options to the user,
    'so the page may use different functionality. 

#Region "Public Declarations"

    ''' <summary>
    ''' Tip shown in "Edit" mode, where the signed-in user edits their own record.
    ''' </summary>
    Private Const TipText_Default As String = "These settings will affect how RalveLia behaves when you are logged in.  These settings are defaults for your user, and a few can be overridden when generating reports."
    ''' <summary>
    ''' Tip shown in "EditUser" mode, where another user's record is loaded.
    ''' </summary>
    Private Const TipText_OtherUser As String = "These settings will affect how RalveLia behaves for the user below.  These settings are defaults for this user, and a few can be overridden when generating reports.  In addition to the standard functionality granted to users, administrators can modify your user list and configure your site settings."
    ''' <summary>
    ''' Tip shown in every mode other than "Edit" and "EditUser", which is the add-user form.
    ''' </summary>
    Private Const TipText_AddUser As String = "Users are granted access to all of your web site statistics.  These settings are defaults for the new user, and a few can be overridden when generating reports.  In addition to the standard functionality granted to users, administrators can modify your user list and configure your site settings."

#End Region

#Region " Web Form Designer Generated Code "

    ''' <summary>
    ''' Filled on every request by MENU_Functions.BuildDynamicMenu, together with lblAltMenu.
    ''' </summary>
    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents lblUserName As System.Web.UI.WebControls.Label
    Protected WithEvents lblUser As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Shown only on the add form; in edit modes the name appears in lblUser instead, and
    ''' btnSave_Click reads the new name from here.
    ''' </summary>
    Protected WithEvents txtUserName As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblPassword As System.Web.UI.WebControls.Label
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblFName As System.Web.UI.WebControls.Label
    Protected WithEvents txtFName As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblLName As System.Web.UI.WebControls.Label
    Protected WithEvents txtLName As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSecurityLevel As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Disabled in "Edit" mode and enabled in "EditUser" mode; on save its value is applied only
    ''' when the record is not the site owner.
    ''' </summary>
    Protected WithEvents lstSecLevel As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblDateRange As System.Web.UI.WebControls.Label
    Protected WithEvents lstDateRange As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblDefaultRows As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Items are built from the configured row options in Page_Load; an item whose value is 0 is
    ''' labelled "All".
    ''' </summary>
    Protected WithEvents lstRows As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblShowCharts As System.Web.UI.WebControls.Label
    Protected WithEvents chkShowCharts As System.Web.UI.WebControls.CheckBox
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents chkResolveIPs As System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents chkGenReports As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblAltMenu As System.Web.UI.WebControls.Label

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs before btnSave_Click on a postback. It resets the title and success message, rebuilds
    ''' the menu and, on the first request only, fills the controls for the chosen mode.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim cSettings As RalveLia.Config.ConfigSettings
        Dim cUser As RalveLia.Config.ConfigUser
        Dim cRequestedUser As RalveLia.Config.ConfigUser
        Dim RowsOptions() As String
        Dim Option_row As String
        Dim li As ListItem
        Dim i As Integer
        Dim action, UserInfo As String
        Dim s As LoggedInUserInfo

        Title = "My Settings"
        ' Cleared on every request; btnSave_Click runs after Load, so it can set the message again
        ' on the same postback.
        ResultSuccess = ""

        action = Request.QueryString("Action")
        UserInfo = Request.QueryString("UserName")
        s = [Global].CurrentUser

        i = 0
        cSettings = RalveLia.Config.AppConfigFile.Settings
        ' Record of the signed-in user; the "Edit" branch reads from it, and the "EditUser" branch
        ' replaces it with the requested user.
        cUser = RalveLia.Config.ConfigUser.GetOne(s.siteID, s.userName, s.isAdmin)

        ' build menu
        MENU_Functions.BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)

        ' Controls are filled only on the first request; on postback the list items and selections
        ' added here must come back through view state for btnSave_Click to read.
        If Not IsPostBack Then
            ErrorText = ""

            ' A missing Action value compares equal to an empty string here, so it falls through
            ' to the add-user branch.
            Select Case action
                Case "Edit" 'We'll be loading our own settings here
                    lstSecLevel.Enabled = False 'This is not our own setting, but rather our site owner's setting, so we won't let the user edit it.
                    TipText = TipText_Default

                    Try
                        txtPassword.Visible = False
                        lblPassword.Visible = True
                        txtUserName.Visible = False
                        lblUser.Visible = True

                        ' RowOptionsList is comma-separated. For "10,25,0" the items are "10",
                        ' "25" and "All", with values "10", "25" and "0". Val returns 0 for text
                        ' that does not start with a number, so such an entry also becomes "All".
                        RowsOptions = cSettings.RowOptionsList.Split(CChar(","))

                        For Each Option_row In RowsOptions
                            li = New ListItem
                            If Val(Option_row) = 0 Then
                                li.Text = "All"
                            Else
                                li.Text = Option_row
                            End If
                            li.Value = CStr(Val(Option_row))
                            lstRows.Items.Add(li)
                        Next

                        cRequestedUser = RalveLia.Config.ConfigUser.GetOne(s.siteID, UserInfo, s.isAdmin)
                        Try
                            ' Each loop selects the last item whose value matches the stored
                            ' setting. If nothing matches, the selection is left as it is.
                            For i = 0 To lstSecLevel.Items.Count - 1
                                If cUser.SecurityLevel = CType(lstSecLevel.Items(i).Value, String) Then lstSecLevel.SelectedIndex = i
                            Next
                            For i = 0 To lstDateRange.Items.Count - 1
                                ' Item values are converted to Double before comparing, so "30"
                                ' matches a stored 30. A value that is not numeric throws here and
                                ' ends in the outer error message.
                                If cUser.DefaultReportRangeDays = CType(lstDateRange.Items(i).Value, Double) Then lstDateRange.SelectedIndex = i
                            Next
                            For i = 0 To lstRows.Items.Count - 1
                                If cUser.DefaultRowCount = CType(lstRows.Items(i).Value, Double) Then lstRows.SelectedIndex = i
                            Next

                            'If none of the rows are seleted then we select the last one, which should be all
                            If lstRows.SelectedIndex = -1 Then lstRows.SelectedIndex = lstRows.Items.Count - 1

                            lblUser.Text = cUser.UserName
                            lblPassword.Text = cUser.Password
                            txtFName.Text = xmlSafe.fromXML(cUser.FirstName)
                            txtLName.Text = xmlSafe.fromXML(cUser.LastName)
                            If cUser.ShowCharts Then
                                chkShowCharts.Checked = True
                            Else
                                chkShowCharts.Checked = False
                            End If
                            If cUser.ResolveIPs Then
                                chkResolveIPs.Checked = True
                            Else
                                chkResolveIPs.Checked = False
                            End If
                            If cUser.AutoGenReports Then
                                chkGenReports.Checked = True
                            Else
                                chkGenReports.Checked = False
                            End If

                        Catch ex As Exception
                            ' Logged here and rethrown, so the outer Catch logs the exception
                            ' again and sets the message the user sees.
                            Log.Trace(ex)
                            Throw ex
                        End Try

                    Catch ex As Exception
                        Log.Trace(ex)
                        ErrorText = "An error occurred while loading the user settings."
                    End Try

                ' Runs for an administrator opening another user, or for a link to the site owner.
                ' The target name is decoded from the query string, not taken from the session.
                Case "EditUser" 'We'll be loading another site user (if administrator) or the site owner here
                    Dim encodedUserName As String
                    Dim decodedUserName As String

                    ' In a query string a '+' arrives as a space, so spaces are turned back into
                    ' '+' to restore the Base64 text.
                    encodedUserName = Request.QueryString("UserName").Replace(" ", "+")
                    ' The key comes from a Random seeded with the site ID. btnSave_Click repeats
                    ' these exact steps, so both places must stay in step with whatever builds the
                    ' encoded link. These steps run before the Try, so a missing UserName or a
                    ' failed decode is not turned into ErrorText.
                    Dim crypto As New CryptographyHelper(0)
                    crypto.SetKey(New Random(CInt([Global].CurrentUser.siteID)))
                    decodedUserName = crypto.DecodeFromBase64(encodedUserName)

                    lstSecLevel.Enabled = True
                    TipText = TipText_OtherUser
                    Try
                        txtPassword.Visible = False
                        lblPassword.Visible = True
                        txtUserName.Visible = False
                        lblUser.Visible = True

                        RowsOptions = cSettings.RowOptionsList.Split(CChar(","))

                        For Each Option_row In RowsOptions
                            li = New ListItem
                            If Val(Option_row) = 0 Then
                                li.Text = "All"
                            Else
                                li.Text = Option_row
                            End If
                            li.Value = CStr(Val(Option_row))
                            lstRows.Items.Add(li)
                        Next

                        ' The record is looked up in the caller's site with the caller's admin
                        ' flag, so the lookup itself decides which users can be opened.
                        cUser = RalveLia.Config.ConfigUser.GetOne(s.siteID, decodedUserName, s.isAdmin)

                        ' Together with the next check, the title stays "My Settings" only when a
                        ' non-administrator opens their own record.
                        If Not s.isAdmin And Not (s.userName = decodedUserName) Then 'We aren't editing our settings, but we aren't an admin either
                            Title = "User Settings"
                        End If

                        If s.isAdmin Then
                            Title = "User Settings"
                        End If

                        Try
                            For i = 0 To lstSecLevel.Items.Count - 1
                                If cUser.SecurityLevel = CType(lstSecLevel.Items(i).Value, String) Then lstSecLevel.SelectedIndex = i
                            Next
                            For i = 0 To lstDateRange.Items.Count - 1
                                If cUser.DefaultReportRangeDays = CType(lstDateRange.Items(i).Value, Double) Then lstDateRange.SelectedIndex = i
                            Next
                            For i = 0 To lstRows.Items.Count - 1
                                If cUser.DefaultRowCount = CType(lstRows.Items(i).Value, Double) Then lstRows.SelectedIndex = i
                            Next

                            lblUser.Text = cUser.UserName
                            lblPassword.Text = cUser.Password
                            txtFName.Text = xmlSafe.fromXML(cUser.FirstName)
                            txtLName.Text = xmlSafe.fromXML(cUser.LastName)
                            If cUser.ShowCharts Then
                                chkShowCharts.Checked = True
                            Else
                                chkShowCharts.Checked = False
                            End If
                            If cUser.ResolveIPs Then
                                chkResolveIPs.Checked = True
                            Else
                                chkResolveIPs.Checked = False
                            End If
                            If cUser.AutoGenReports Then
                                chkGenReports.Checked = True
                            Else
                                chkGenReports.Checked = False
                            End If


                        Catch ex As Exception
                            Log.Trace(ex)
                            Throw ex
                        End Try

                    Catch ex As Exception
                        Log.Trace(ex)
                        ErrorText = "An error occurred while loading the user settings."
                    End Try

                ' No record is loaded, so the name and password boxes are shown and the list
                ' selections keep their defaults.
                Case Else 'We'll be adding a new user here
                    TipText = TipText_AddUser
                    Title = "User Settings"
                    txtPassword.Visible = True
                    lblPassword.Visible = False
                    txtUserName.Visible = True
                    lblUser.Visible = False

                    RowsOptions = cSettings.RowOptionsList.Split(CChar(","))

                    For Each Option_row In RowsOptions
                        li = New ListItem
                        If Val(Option_row) = 0 Then
                            li.Text = "All"
                        Else
                            li.Text = Option_row
                        End If
                        li.Value = CStr(Val(Option_row))
                        lstRows.Items.Add(li)
                    Next

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Validates the form, then updates or creates a ConfigUser according to the same Action value
    ''' Page_Load used. For "Add" and "EditUser" it then goes back to the admin user list.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim cUser As RalveLia.Config.ConfigUser
        Dim siteID, strUserName, strNewUserName, strPassword, srtFName, strLName As String
        Dim strDateRange, strSecLevel, strErrorText, strRows As String
        Dim action As String
        Dim s As LoggedInUserInfo
        Dim ErrorOccured As Boolean
        Dim errorInfo As New System.Text.StringBuilder

        s = [Global].CurrentUser

        action = Request.QueryString("Action")
        ErrorOccured = False
        errorInfo.Append("Please correct the following field(s):<br>")

        ' Required fields are checked only for "Add". Messages build up in one string, so with
        ' both fields empty the user sees the heading followed by "UserName<br>Password".
        If action = "Add" Then
            If txtUserName.Text = "" Then 'check for null UserName
                ErrorOccured = True
                errorInfo.Append("UserName<br>")
            End If
            If txtPassword.Text = "" Then 'check for null password
                ErrorOccured = True
                errorInfo.Append("Password")
            End If
        End If

        If ErrorOccured Then
            ErrorText = errorInfo.ToString
            Exit Sub
        End If

        ' Read from the lists' posted selections. Since the lists are filled only on the first
        ' request, this depends on their items having survived the postback.
        strSecLevel = lstSecLevel.SelectedItem.Value
        strDateRange = lstDateRange.SelectedItem.Value
        strRows = lstRows.SelectedItem.Value

        strUserName = lblUser.Text
        strNewUserName = txtUserName.Text
        strPassword = txtPassword.Text
        srtFName = txtFName.Text
        strLName = txtLName.Text

        '------ validate input on login info
        Dim validLogin As Boolean = Gen_Functions.validateLoginInfo(action, txtUserName.Text, txtPassword.Text, strErrorText)

        'Now we need to XML-safe the input to ensure no problems saving to XML
        srtFName = xmlSafe.toXML(srtFName)
        ' Encoding happens before the name check, so Parse_ValidateName checks the encoded text,
        ' not the raw input.
        strLName = xmlSafe.toXML(strLName)

        ' The result of the login check is taken from strErrorText, not from validLogin; any text
        ' there stops the save before anything is written.
        If strErrorText <> "" Then
            ErrorText = "Error validating user info. <BR>" & strErrorText
            Exit Sub
        End If

        ' Each failed name check sets its own message and leaves at once, so only the first
        ' problem found is reported.
        If Not Gen_Functions.Parse_ValidateName(srtFName) Then
            ErrorText = "Invalid characters in First Name. Please use only A-Z, a-z, 0-9 and ""'""."
            Exit Sub
        End If
        If Not Gen_Functions.Parse_ValidateName(strLName) Then
            ErrorText = "Invalid characters in Last Name. Please use only A-Z, a-z, 0-9 and ""'""."
            Exit Sub
        End If


        Try
            siteID = s.siteID

            ' Decodes the name the same way as Page_Load's "EditUser" branch, so the save reaches
            ' the same record that was shown.
            If action = "EditUser" Then 'Saving changes to a site user or the site owner.  We need to get the decoded username to save correctly
                Dim encodedUserName As String
                Dim decodedUserName As String

                encodedUserName = Request.QueryString("UserName").Replace(" ", "+")
                Dim crypto As New CryptographyHelper(0)
                crypto.SetKey(New Random(CInt([Global].CurrentUser.siteID)))
                decodedUserName = crypto.DecodeFromBase64(encodedUserName)

                cUser = RalveLia.Config.ConfigUser.GetOne(s.siteID, decodedUserName, s.isAdmin)
                ' List values are whole-number strings; a row count of 0 is the "All" choice.
                cUser.DefaultReportRangeDays = CInt(strDateRange)
                cUser.DefaultRowCount = CInt(strRows)

                ' The site owner's security level is never changed from this page, whatever the
                ' list shows.
                If Not cUser.IsSiteOwner Then
                    cUser.SecurityLevel = strSecLevel
                End If
                cUser.FirstName = srtFName
                cUser.LastName = strLName

                If chkShowCharts.Checked Then
                    cUser.ShowCharts = True
                Else
                    cUser.ShowCharts = False
                End If
                If chkResolveIPs.Checked Then
                    cUser.ResolveIPs = True
                Else
                    cUser.ResolveIPs = False
                End If
                If chkGenReports.Checked Then
                    cUser.AutoGenReports = True
                Else
                    cUser.AutoGenReports = False
                End If

                cUser.Save()

            ElseIf action = "Add" Then
                ' The new user is built fully in memory and saved only after the duplicate check,
                ' so a clash writes nothing.
                Dim TempUser As New RalveLia.Config.ConfigUser
                Dim Query_ExistingUsers As RalveLia.Config.ConfigUser()

                ' Existing users are read before the new one is built, and only for the caller's
                ' site, so the same name may exist on other sites.
                Query_ExistingUsers = RalveLia.Config.ConfigUser.GetAllForSite(s.siteID)

                TempUser.SiteID = s.siteID
                TempUser.UserName = strNewUserName
                TempUser.Password = strPassword
                TempUser.DefaultReportRangeDays = CInt(strDateRange)
                TempUser.DefaultRowCount = CInt(strRows)
                TempUser.FirstName = srtFName
                TempUser.LastName = strLName
                TempUser.SecurityLevel = strSecLevel
                TempUser.ShowCharts = chkShowCharts.Checked
                TempUser.ResolveIPs = chkResolveIPs.Checked
                TempUser.AutoGenReports = chkGenReports.Checked

                '--------------- Check for already existing user
                For Each user As RalveLia.Config.ConfigUser In Query_ExistingUsers
                    ' Names are compared with a plain string equality against each existing user.
                    If user.UserName = TempUser.UserName Then
                        ErrorText = "User already exists. Please choose another username."
                        Exit Sub
                    End If
                Next

                TempUser.Save()

            ElseIf action = "Edit" Then
                ' The record is reloaded by the signed-in user's name, so this branch cannot write
                ' to another user whatever the page shows.
                cUser = RalveLia.Config.ConfigUser.GetOne(s.siteID, s.userName, s.isAdmin)
                cUser.DefaultReportRangeDays = CInt(strDateRange)
                cUser.DefaultRowCount = CInt(strRows)

                If Not cUser.IsSiteOwner Then
                    cUser.SecurityLevel = strSecLevel
                End If
                cUser.FirstName = srtFName
                cUser.LastName = strLName

                If chkShowCharts.Checked Then
                    cUser.ShowCharts = True
                Else
                    cUser.ShowCharts = False
                End If
                If chkResolveIPs.Checked Then
                    cUser.ResolveIPs = True
                Else
                    cUser.ResolveIPs = False
                End If
                If chkGenReports.Checked Then
                    cUser.AutoGenReports = True
                Else
                    cUser.AutoGenReports = False
                End If

                cUser.Save()

            End If
            ' Set after whichever branch ran, including when the Action value matched none of them
            ' and nothing was saved.
            ResultSuccess = SSWeb.Utility.WebSiteConstants.SavedMessage
            ErrorText = ""
        Catch ex As Exception
            ErrorText = "An error occurred while saving the user settings."
            ' The entry goes to "UserExceptions.log" with the site ID, user name and exception
            ' message. Exit Sub skips the redirect below, so the error stays on screen.
            Utility.Log.Trace("My Settings: Site ID = " & [Global].CurrentUser.siteID & "Username = " & [Global].CurrentUser.userName & "ERROR:" & ex.Message, "UserExceptions.log", 1, "", -1)
            Exit Sub
        End Try

        ' Reached only after a save that did not fail. Response.Redirect ends the response, so for
        ' these two actions the success message is never shown on this page.
        If (action = "Add" Or action = "EditUser") Then
            Response.Redirect("frmAdminUsers.aspx") 'Add can only occur from the Admin page.  
        End If


    End Sub

End Class
End Namespace
