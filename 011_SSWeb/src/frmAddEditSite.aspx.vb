' Runs a multi-step web wizard that either creates a new site or edits an existing one, depending
' on whether the SiteID query value is present. Every step lives on this one page as a table row,
' and setVisible switches which rows show, so field values carry across postbacks as the user
' moves through General Info, Site Admin, Log Files, the SmarterLogBrowse step and, when the add
' path raises warnings, a confirmation row. Each step button calls ValidateForm before moving on.
' Adding calls AddSite for the site record and its owner, with rollback on failure, and then
' AddSiteSettings. Editing loads values in doEdit and writes them back in btnSave_Click, and both
' paths end by asking the service to refresh the site and redirecting to frmSiteManagement.aspx.
Imports System.Environment
Imports System.net
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports RalveLia.Config
Imports EvbeDex
Imports System.Web.UI.HtmlControls
Imports EvbeDex.Licensing

Namespace SSWeb
''' <summary>
''' Inherits CustomPage, whose ErrorText, TipText, Title and DomainTitle properties this page sets
''' at each step to show problems and describe the current step.
''' </summary>
Public Class frmAddEditSite
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    ''' <summary>
    ''' These three browse controls hold the raw log folder, the SmarterLogBrowse folder and the
    ''' export folder in their Text. Their ServerIP is set from the selected server when the Site
    ''' Admin step is shown.
    ''' </summary>
    Protected WithEvents SmarterLogBrowse As BrowseButton
    Protected WithEvents ExportLocationBrowse As BrowseButton
    Protected WithEvents LogFileBrowse As BrowseButton
    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents txtSiteID As TextBox
    Protected WithEvents lblSiteID As Label
    Protected WithEvents txtDomainName As TextBox
    Protected WithEvents lstServer As DropDownList
    Protected WithEvents lblServerName As Label
    Protected WithEvents txtFirstName As TextBox
    Protected WithEvents txtLastName As TextBox
    Protected WithEvents txtAdminUserName As TextBox
    Protected WithEvents txtAdminPassword As TextBox
    Protected WithEvents lblAdminPass As Label
    Protected WithEvents lstTimeZone As DropDownList
    ''' <summary>
    ''' Warning row shown only after btnAdd_Click collects service-check warnings. btnYes saves
    ''' anyway and btnNo goes back to the log file step.
    ''' </summary>
    Protected WithEvents pnlConfirm As HtmlTableRow
    Protected WithEvents btnShowServerList As LinkButton
    Protected WithEvents btnSave As LinkButton
    Protected WithEvents btnAdd As LinkButton
    Protected WithEvents btnCancel As LinkButton
    Protected WithEvents btnForce As LinkButton
    Protected WithEvents btnYes As LinkButton
    Protected WithEvents btnNo As LinkButton
    ''' <summary>
    ''' The step rows do not match their names. pnlStep1 is General Info, pnlStep2 and pnlStep2Alt
    ''' are the add and edit Site Admin rows, pnlLogLocation is Log Files (state "Step3") and
    ''' pnlStep3 is the SmarterLogBrowse step (state "Step4").
    ''' </summary>
    Protected WithEvents pnlStep1 As HtmlTableRow
    Protected WithEvents pnlStep2 As HtmlTableRow
    Protected WithEvents btnStep1 As LinkButton
    Protected WithEvents btnStep2 As LinkButton
    Protected WithEvents btnBackStep1 As LinkButton
    Protected WithEvents lblSaved As Label
    Protected WithEvents pnlSaved As HtmlTableRow
    Protected WithEvents pnlLogLocation As HtmlTableRow
    Protected WithEvents btnBackStep3 As LinkButton
    Protected WithEvents btnBackStep2 As LinkButton
    Protected WithEvents btnStep3 As LinkButton
    Protected WithEvents FtpServer As TextBox
    Protected WithEvents FtpPort As TextBox
    Protected WithEvents FtpDirectory As TextBox
    Protected WithEvents FtpUsername As TextBox
    Protected WithEvents FtpPassword As TextBox
    Protected WithEvents FtpInterval As DropDownList
    Protected WithEvents lblAdminUser As Label
    Protected WithEvents lstLogFormat As DropDownList
    Protected WithEvents txtWildcard As TextBox
    Protected WithEvents lstDefaultLogFileDays As DropDownList
    Protected WithEvents txtLogFileExportLocURL As TextBox
    Protected WithEvents lstMonthsToKeepSmStats As DropDownList
    Protected WithEvents AutoGenerateButton As LinkButton
    ''' <summary>
    ''' Holds the values "Local" and "FTP", which decide which log source is validated, probed by
    ''' the service and saved as FtpSettings.Enabled.
    ''' </summary>
    Protected WithEvents LogLocation As DropDownList
    Protected WithEvents LocalPanel As HtmlTableRow
    Protected WithEvents FTPPanel As HtmlTableRow
    Protected WithEvents ServerLabel As Label
    Protected WithEvents TestFTPButton As LinkButton
    Protected WithEvents FtpTestResults As Label
    Protected WithEvents FtpTestResultsPanel As HtmlTableRow
    ''' <summary>
    ''' On the edit Site Admin row these choose between creating a new owner from the txtAdminEdit
    ''' fields and promoting a user picked in lstSiteAdmin. btnSave_Click reads which one is
    ''' checked.
    ''' </summary>
    Protected WithEvents rbUseExistingUser As RadioButton
    Protected WithEvents rbCreatePrimaryUser As RadioButton
    Protected WithEvents txtAdminEditPassword As TextBox
    Protected WithEvents txtAdminEditFirstName As TextBox
    Protected WithEvents txtAdminEditLastName As TextBox
    Protected WithEvents txtAdminEditUserName As TextBox
    Protected WithEvents pnlStep2Alt As HtmlTableRow
    Protected WithEvents lstSiteAdmin As DropDownList
    Protected WithEvents pnlStep3 As HtmlTableRow
    ''' <summary>
    ''' Both labels receive raw HTML in Page_Load: one gets the Browse link and the other the script
    ''' block the link calls.
    ''' </summary>
    Protected WithEvents FtpDirectoryBrowseButtonLabel As Label
    Protected WithEvents FtpDirectoryscriptFunc As Label
    Protected WithEvents chkStripAfterSemi As CheckBox
    Protected WithEvents lblConfirmWarning As Label

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Variables:"
    ''' <summary>
    ''' Raw SiteID query value set in Page_Load. Nothing or empty means add mode, and the handlers
    ''' reread Request.QueryString themselves for the same test.
    ''' </summary>
    Private siteID As String
    ''' <summary>
    ''' Help texts assigned to TipText as setVisible moves between steps.
    ''' </summary>
    Private Const TipText_AddSite As String = "This wizard will walk you through the steps of adding a site to RalveLia.  Please fill out all of the information requested fully and accurately.  Please use the information found in the help as a guide to filling out the fields.  No changes will be saved until the wizard is completed."
    Private Const TipText_EditSite As String = "This wizard will walk you through the pages to edit a site in RalveLia.  Please fill out all of the information requested fully and accurately.  Please use the information found in the help as a guide to filling out the fields.  No changes will be saved until the wizard is completed."
    Private Const TipText_Step_Admin As String = "The site admin is the primary person responsible for a site's statistics.  This user will have permissions to add other users to this site, as well as make changes to the way statistics are imported for this site."
    Private Const TipText_Step_SmarterLogAndExports As String = "The Smarter Logs are a proprietary database format used by RalveLia to reduce disk space usage up to 90%.  Settings below affect where and how long these database files are kept.  The export location is where exported files will be stored when a user chooses to export their logs."
    Private Const TipText_Step_LogFiles As String = "Log files for a site may come from a variety of sources, although only one source for log files can be active at once per site.  Local files will import faster and update more frequently than remote locations."
    Private Const TipText_Step_Warning As String = "Warnings may appear when adding a site if the service cannot be contacted, or if data does not appear to have been entered correctly.  You may choose to ignore these warnings by clicking [no] below."
#End Region

    ''' <summary>
    ''' Selects the item whose Value equals value and clears Selected on every other item, so the
    ''' list never holds two selections. If nothing matches, a new item with value as both text and
    ''' value is appended and selected. For example, a stored FTP interval of "45" that is missing
    ''' from FtpInterval becomes an extra "45" entry instead of raising an exception.
    ''' </summary>
    Private Sub SelectValue(ByVal lst As DropDownList, ByVal value As String)
        Dim found As Boolean = False
        Dim li As ListItem
        For Each li In lst.Items
            If li.Value = value Then
                li.Selected = True
                found = True
            Else
                li.Selected = False
            End If
        Next
        If Not found Then
            li = New ListItem(value, value)
            li.Selected = True
            lst.Items.Add(li)
        End If
    End Sub

    ''' <summary>
    ''' Runs on every request. It rebuilds the FTP browse script and the admin menu, and only on the
    ''' first load sets Add or Edit mode, fills the servers and time zones, and loads either the
    ''' stored site or the configured defaults. On postbacks the controls keep their state and the
    ''' click handlers drive the wizard.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Emits a client function show_ftpbrowse that opens FtpBrowseForm.aspx in a small popup,
        ' passing the FTP fields in its query string. The JavaScript braces are passed in as
        ' format arguments {2} and {3} because literal braces in a format string would be read as
        ' placeholders. {0} is empty, so the function name carries no suffix.
        FtpDirectoryscriptFunc.Text = String.Format("{4}<SCRIPT language=javascript>{4}  function show_ftpbrowse{0}(formloc, caldate, FtpServer, FtpPort, FtpUsername, FtpPassword) {4}  {2}{4}    {4}    nWindow = window.open(""{1}Components/FtpBrowseForm.aspx?path=""+caldate+""&FtpServer=""+FtpServer+""&FtpPort=""+FtpPort+""&FtpUsername=""+FtpUsername+""&FtpPassword=""+FtpPassword+""&formloc=""+formloc, ""PopupCalendar"", ""toolbar=0,width=250,height=300,resizable=1""); {4}  {3}{4}</SCRIPT>{4}", "", Utility.WebSiteConstants.VirtualAppPath, "{", "}", Environment.NewLine)
        ' The Browse link calls that function with the current values of the Form1 FTP fields and
        ' passes 'Form1.FtpDirectory' as formloc.
        FtpDirectoryBrowseButtonLabel.Text = String.Format("<a href=""#"" id=""{2}_DateDropdownButton"" onclick=""show_ftpbrowse{2}('{0}.FtpDirectory', {0}.FtpDirectory.value, {0}.FtpServer.value, {0}.FtpPort.value, {0}.FtpUsername.value, {0}.FtpPassword.value); return false;""  name=""FtpDirectoryBrowseButton"" class=""button"">Browse</A>", "Form1", Utility.WebSiteConstants.VirtualAppPath, "")

        Me.DomainTitle = "Administration Area"
        Call MENU_Functions.BuildAdminMenu(Me.WinXpMenu, Me)

        If (Not IsPostBack) Then
            Me.ErrorText = ""
        End If

        ' A non-empty SiteID selects edit mode here and in every handler that rereads the query
        ' string.
        siteID = Request.QueryString("SiteID")

        If Not IsPostBack Then
            If (siteID Is Nothing) OrElse (siteID = "") Then
                'This is not modifying a site but adding one.
                setVisible("Add")
                ' Only add mode gets an Auto-Detect entry at index 0 with value "auto".
                ' btnAdd_Click later swaps it for a detected format or for W3Cex.
                Me.lstLogFormat.Items.Insert(0, New ListItem("Auto-Detect", "auto"))
                Me.lstLogFormat.SelectedValue = "auto"
            Else
                'this is editing an existing site.
                setVisible("Edit")
            End If

            ' A non-empty ChangeServer query value shows the server drop-down straight away
            ' instead of the read-only server name.
            If (Not Request.QueryString("ChangeServer") Is Nothing) And (Not Request.QueryString("ChangeServer") = "") Then
                ServerLabel.Visible = True
                lstServer.Visible = True
                lblServerName.Visible = False

            End If

            ' Must run before doEdit, which selects the site's server by walking lstServer.Items.
            loadServers()

            'Time zone must be called before edit because it changes the selection. 
            Call loadTimeZones()

            If (Not siteID Is Nothing) AndAlso (siteID <> "") Then
                ' The site ID is shown read-only in edit mode, so the auto-generate button is
                ' hidden.
                doEdit(CInt(siteID))
                Me.AutoGenerateButton.Visible = False
            Else
                ' A new site starts on TimeZoneList's default ID, and SelectValue appends it if
                ' loadTimeZones did not list it.
                Dim newID As Object = TimeZoneList.GetDefaultID
                SelectValue(lstTimeZone, newID)

                Me.AutoGenerateButton.Visible = True

                'Most Recent Log Files Days
                Try
                    ' Assigning a SelectedValue that is absent from the list raises
                    ' ArgumentOutOfRangeException, so a configured default the list lacks falls
                    ' back to "0".
                    Me.lstDefaultLogFileDays.SelectedValue = AppConfigFile.Settings.DefaultLogFileDays
                Catch orEx As ArgumentOutOfRangeException
                    lstDefaultLogFileDays.SelectedValue = "0"
                End Try

                'Older Smarter Logs Months
                Try
                    lstMonthsToKeepSmStats.SelectedValue = AppConfigFile.Settings.DefaultSmarterLogFileMonths
                Catch orEx As ArgumentOutOfRangeException
                    lstMonthsToKeepSmStats.SelectedValue = "0"
                End Try

                ' Pre-fills the SmarterLogBrowse folder with the configured default, which
                ' ValidateForm step 3 later requires to contain a directory separator.
                SmarterLogBrowse.Text = AppConfigFile.Settings.DefaultSmarterLogDir
            End If
        End If
    End Sub

#Region "Private Functions:"

    ''' <summary>
    ''' Central state switch for the wizard. It first hides every step row and navigation button,
    ''' then shows only those for sAction. The states run Add or Edit (General Info), Step2 (Site
    ''' Admin), Step3 (Log Files), Step4 (SmarterLogBrowse), then Confirm or Saved. Any other
    ''' sAction leaves all rows and buttons hidden.
    ''' </summary>
    Private Sub setVisible(ByVal sAction As String)

        'This sub will set the visible state of all of the objects on the page based on the sAction Parameter.

        'First, default all to false.
        pnlStep1.Visible = False
        pnlStep2.Visible = False
        pnlStep2Alt.Visible = False
        pnlStep3.Visible = False
        pnlLogLocation.Visible = False
        pnlConfirm.Visible = False
        pnlSaved.Visible = False

        btnStep1.Visible = False
        btnStep2.Visible = False
        btnCancel.Visible = False
        btnSave.Visible = False
        btnAdd.Visible = False
        btnShowServerList.Visible = False
        btnBackStep1.Visible = False
        btnBackStep2.Visible = False
        btnStep3.Visible = False
        btnBackStep3.Visible = False


        If sAction = "Add" Then

            Me.Title = "General Info"
            Me.TipText = TipText_AddSite

            pnlStep1.Visible = True ' General Info
            txtSiteID.Visible = True
            lblSiteID.Visible = False
            ' Only Enterprise functionality offers a server choice when adding, and other editions
            ' hide the list and its label.
            If Licensing.Functionality = FunctionalityKeyType.Enterprise Then
                lblServerName.Visible = True
                lstServer.Visible = True
                ServerLabel.Visible = True
            Else
                lblServerName.Visible = False
                lstServer.Visible = False
                ServerLabel.Visible = False
            End If
            lblServerName.Visible = False
            txtAdminUserName.Visible = True
            lblAdminUser.Visible = False
            txtAdminPassword.Visible = True
            lblAdminPass.Visible = False
            btnStep1.Visible = True
            btnCancel.Visible = True

            Dim sites As ConfigSite() = ConfigSite.GetAll

            ' Compares the current site count with SiteLicenses, where -1 skips the check. With 10
            ' licenses and 10 sites the user is warned here before entering any data, and
            ' btnAdd_Click refuses the save later.
            If (sites.Length >= Licensing.ProductLicense.SiteLicenses And Not Licensing.ProductLicense.SiteLicenses = -1) Then
                Me.ErrorText = String.Format("You have reached the maximum number of sites that your license allows.  " & _
                                             "Please contact <a href='http://www.contoso.example' target='_new'>www.contoso.example</a> to " & _
                                             "learn how to increase the number of sites you can run concurrently.")
            End If

        ElseIf sAction = "Edit" Then

            Me.Title = "General Info"
            Me.TipText = TipText_EditSite

            pnlStep1.Visible = True  ' General Info
            txtSiteID.Visible = False
            lblSiteID.Visible = True
            lstServer.Visible = False
            If Licensing.Functionality = FunctionalityKeyType.Enterprise Then
                lblServerName.Visible = True
                ServerLabel.Visible = True
            Else
                lblServerName.Visible = False
                ServerLabel.Visible = False
            End If
            txtAdminUserName.Visible = True
            lblAdminUser.Visible = False
            txtAdminPassword.Visible = True
            lblAdminPass.Visible = False
            ' The time zone is locked while editing. doEdit still selects the stored zone, and
            ' btnSave_Click writes back whatever is selected.
            lstTimeZone.Enabled = False

            btnStep1.Visible = True
            btnCancel.Visible = True

            If Licensing.Functionality = FunctionalityKeyType.Enterprise Then
                'This button shows the drop down list of the server, since we don't want it to be easy to change
                btnShowServerList.Visible = True
            End If

        ElseIf sAction = "Step2" Then

            ' Edit shows pnlStep2Alt, where the owner is picked or created, while add shows
            ' pnlStep2, where the first owner is entered.
            If Request.QueryString("SiteID") <> "" Then
                'EDIT
                Me.Title = "Site Admin"
                Me.TipText = TipText_Step_Admin

                lblAdminUser.Visible = True
                txtAdminUserName.Visible = False
                pnlStep2Alt.Visible = True
            Else
                'ADD
                Me.Title = "Site Admin"
                Me.TipText = TipText_Step_Admin

                lblAdminUser.Visible = False
                txtAdminUserName.Visible = True
                pnlStep2.Visible = True
            End If

            btnStep2.Visible = True
            btnBackStep1.Visible = True
            btnCancel.Visible = True

            ' Reads lstServer's selected value as an integer. When GetOne finds no server, the
            ' three browse controls get an empty ServerIP.
            Dim cServer As ConfigServer = ConfigServer.GetOne(CInt(lstServer.SelectedValue))
            If (cServer Is Nothing) Then
                LogFileBrowse.ServerIP = ""
                SmarterLogBrowse.ServerIP = ""
                ExportLocationBrowse.ServerIP = ""
            Else
                LogFileBrowse.ServerIP = cServer.IP
                SmarterLogBrowse.ServerIP = cServer.IP
                ExportLocationBrowse.ServerIP = cServer.IP
            End If

        ElseIf sAction = "Step4" Then

            If Request.QueryString("SiteID") <> "" Then
                'EDIT
                Me.Title = "Smarter Logs"
                Me.TipText = TipText_Step_SmarterLogAndExports
            Else
                'ADD
                Me.Title = "Smarter Logs"
                Me.TipText = TipText_Step_SmarterLogAndExports
            End If

            pnlStep3.Visible = True
            btnCancel.Visible = True
            ' The last step offers Save when editing and Add when adding, because the two handlers
            ' persist the data differently.
            If Request.QueryString("SiteID") <> "" Then
                btnSave.Visible = True
            Else
                btnAdd.Visible = True
            End If

            btnBackStep3.Visible = True

        ElseIf sAction = "Step3" Then

            If Request.QueryString("SiteID") <> "" Then
                'EDIT
                'Log Locations
                Me.Title = "Log Files"
                Me.TipText = TipText_Step_LogFiles

            Else
                'ADD
                Me.Title = "Log Files"
                Me.TipText = TipText_Step_LogFiles
            End If

            pnlLogLocation.Visible = True
            btnCancel.Visible = True
            btnBackStep2.Visible = True
            btnStep3.Visible = True

            ' Called directly so the Local and FTP rows and the FTP defaults match the current
            ' LogLocation value whenever this step is shown, not only when the selection changes.
            LogLocation_SelectedIndexChanged(Me, New EventArgs)

        ElseIf sAction = "Confirm" Then
            Me.TipText = TipText_Step_Warning
            If Request.QueryString("SiteID") <> "" Then
                'EDIT
                Me.Title = "Warning"
            Else
                'ADD
                Me.Title = "Warning"
            End If

            ' No navigation buttons are made visible in this state, only the confirm row.
            pnlConfirm.Visible = True

        ElseIf sAction = "Saved" Then
            Me.Title = "Saved"
            pnlSaved.Visible = True
            Me.lblSaved.Text = "Site information was saved successfully. To continue, please select a where to go next from the Menu."
        End If

    End Sub

    ''' <summary>
    ''' Validates General Info before moving to Site Admin. sAction is set only when adding. When
    ''' editing it stays Nothing, so ValidateForm skips the site ID checks and checks only the
    ''' domain name.
    ''' </summary>
    Private Sub btnStep1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStep1.Click
        Dim sAction As String

        If (Request.QueryString("SiteID") = "") Then
            sAction = "Add"
        End If

        If Not ValidateForm(sAction, 1) Then
            'it is valid, go to next...
            setVisible("Step2")
            ErrorText = ""
        End If
    End Sub

    ''' <summary>
    ''' Adding validates the new owner fields (step 2). Editing uses step 5, which checks the owner
    ''' fields only when rbCreatePrimaryUser is checked. Both paths continue to Log Files.
    ''' </summary>
    Private Sub btnStep2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStep2.Click

        If (Request.QueryString("SiteID") = "") Then
            Dim sAction As String = "Add"

            If Not ValidateForm(sAction, 2) Then
                'it is valid, go to next...
                setVisible("Step3")
                ErrorText = ""
            End If
        Else
            Dim sAction As String = "Edit"

            If Not ValidateForm(sAction, 5) Then
                'it is valid, go to next
                setVisible("Step3")
                ErrorText = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills every wizard field from the stored site, its settings, its server and its users. A
    ''' missing settings or server record caught by the check hides Save. Any exception lands in the
    ''' outer Catch with a generic ErrorText.
    ''' </summary>
    Private Sub doEdit(ByVal siteID As Integer)
        Try
            Dim cSite As ConfigSite = ConfigSite.GetOne(siteID)
            Dim cSiteSet As ConfigSiteSettings = ConfigSiteSettings.GetOne(cSite.ID)
            Dim cServer As ConfigServer = ConfigServer.GetOne(cSite.ServerID)
            Dim users As ConfigUser() = ConfigUser.GetAllForSite(cSite.ID)
            Dim userOwner As ConfigUser

            If ((cSite Is Nothing) Or (cSiteSet Is Nothing) Or (cServer Is Nothing)) Then
                Me.ErrorText = "An error occurred while loading the configuration settings."
                btnSave.Visible = False
            Else

                Dim newID As Object = TimeZoneList.GetDefaultID
                ' A TimeZoneID of 0 falls back to the default ID. Any other value, such as 7, is
                ' selected, and SelectValue appends it if it is not listed.
                If cSiteSet.TimeZoneID <> 0 Then
                    newID = cSiteSet.TimeZoneID
                End If
                SelectValue(Me.lstTimeZone, newID)

                'Load the site admins
                Dim user As ConfigUser
                ' Every user of the site is offered as a possible owner, keyed by user name. If
                ' several are flagged IsSiteOwner, the last one in the array is the one
                ' preselected below.
                For Each user In users
                    Dim lst As New ListItem
                    lst.Text = user.UserName
                    lst.Value = user.UserName
                    Me.lstSiteAdmin.Items.Add(lst)
                    If user.IsSiteOwner Then
                        userOwner = user
                    End If
                Next

                'Select the server
                Dim li As ListItem
                Dim i As Integer = 0
                ' Compares the values as numbers, so "007" matches server 7. Each matching item
                ' sets SelectedIndex.
                For Each li In lstServer.Items
                    If CDbl(li.Value) = cSite.ServerID Then
                        lstServer.SelectedIndex = i
                    End If
                    i += 1
                Next

                lblSiteID.Text = siteID
                txtDomainName.Text = cSiteSet.DomainName

                ' Selects by the settings' ServerID as a string, overriding the selection made
                ' above, and hides Save when that server is not listed.
                Call SetServerID(cSiteSet.ServerID)
                lblServerName.Text = cServer.Name & " (" & cServer.ID & ")"
                chkStripAfterSemi.Checked = cSiteSet.StripAfterSemicolon

                If (Not userOwner Is Nothing) Then
                    SelectValue(Me.lstSiteAdmin, userOwner.UserName)
                End If

                ' An unknown stored format selects the first item. Otherwise the current selection
                ' is cleared first, because a DropDownList with two selected items throws when it
                ' renders.
                Dim aListItem As ListItem = lstLogFormat.Items.FindByValue(cSiteSet.LogFileFormat)
                If (aListItem Is Nothing) Then
                    lstLogFormat.SelectedIndex = 0
                Else
                    lstLogFormat.SelectedItem.Selected = False
                    aListItem.Selected = True
                End If

                txtWildcard.Text = cSiteSet.LogFileWildcard
                LogFileBrowse.Text = cSiteSet.LogFilePath
                SmarterLogBrowse.Text = cSiteSet.SmarterLogPath
                ExportLocationBrowse.Text = cSiteSet.LogFileExportPath
                txtLogFileExportLocURL.Text = cSiteSet.LogFileExportPathURL

                ' The source choice comes from FtpSettings.Enabled. The FTP fields load either
                ' way, so switching to FTP shows the saved values.
                If cSiteSet.FtpSettings.Enabled Then
                    LogLocation.SelectedValue = "FTP"
                Else
                    LogLocation.SelectedValue = "Local"
                End If

                FtpServer.Text = cSiteSet.FtpSettings.Server
                FtpDirectory.Text = cSiteSet.FtpSettings.Directory
                FtpUsername.Text = cSiteSet.FtpSettings.Username
                FtpPassword.Text = cSiteSet.FtpSettings.Password
                FtpPort.Text = cSiteSet.FtpSettings.Port
                SelectValue(Me.FtpInterval, cSiteSet.FtpSettings.Interval)

                'Most Recent Log Files Days
                Try
                    ' Falls back from the site's value to the configured default and then to "0".
                    ' Each step catches ArgumentOutOfRangeException when its value is missing from
                    ' the list.
                    Me.lstDefaultLogFileDays.SelectedValue = cSiteSet.LogMaxDays
                Catch orEx As ArgumentOutOfRangeException
                    Try
                        Me.lstDefaultLogFileDays.SelectedValue = AppConfigFile.Settings.DefaultLogFileDays
                    Catch subEx As ArgumentOutOfRangeException
                        lstDefaultLogFileDays.SelectedValue = "0"
                    End Try
                End Try

                'Older Smarter Logs Months
                Try
                    Me.lstMonthsToKeepSmStats.SelectedValue = cSiteSet.SmarterLogMaxMonths
                Catch orEx As ArgumentOutOfRangeException
                    Try
                        Me.lstMonthsToKeepSmStats.SelectedValue = AppConfigFile.Settings.DefaultSmarterLogFileMonths
                    Catch subEx As ArgumentOutOfRangeException
                        Me.lstMonthsToKeepSmStats.SelectedValue = "0"
                    End Try
                End Try
            End If

        Catch ex As Exception
            Me.ErrorText = "An error occurred while getting the settings for the site."

        End Try
    End Sub

    ''' <summary>
    ''' Selects the item whose Value equals ID.ToString and clears the others. If none matches, Save
    ''' is hidden and the list is left with no item marked selected.
    ''' </summary>
    Private Sub SetServerID(ByVal ID As Integer)
        Dim strID As String = ID.ToString
        Dim found As Boolean = False
        Dim li As ListItem
        For Each li In lstServer.Items
            If li.Value = strID Then
                found = True
                li.Selected = True
            Else
                li.Selected = False
            End If
        Next
        If (Not found) Then
            btnSave.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds lstServer from every configured server, using the name as text and the ID as value.
    ''' With no servers it sets ErrorText and disables Add and Save, since both later read
    ''' lstServer.SelectedItem.
    ''' </summary>
    Private Sub loadServers()

        Dim liServer As New ListItem
        Dim li As ListItem
        Dim servers As ConfigServer() = ConfigServer.GetAll

        lstServer.Items.Clear()

        For Each cServer As ConfigServer In servers
            li = New ListItem
            li.Text = cServer.Name
            li.Value = cServer.ID
            lstServer.Items.Add(li)
        Next

        If lstServer.Items.Count = 0 Then
            Me.ErrorText = "You must add a server before you can add a site."
            Me.btnAdd.Enabled = False
            btnSave.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Creates the site record and its owner user and returns a status string: "OK: Site added" on
    ''' success or text starting with "ERROR:". Callers test for an "ok:" prefix without regard to
    ''' case. The input checks run in order and the first failure returns, so siteID 0 with an empty
    ''' name reports only the site ID.
    ''' </summary>
    Public Function AddSite(ByVal ownerUserName As String, ByVal ownerPassword As String, ByVal ownerFirstName As String, ByVal ownerLastName As String, ByVal siteID As Integer, ByVal siteName As String, ByVal serverID As Integer) As String

        Try

            If siteID < 1 Then
                Return "ERROR: Invalid Site ID."
            ElseIf siteName = "" Then
                Return "ERROR: Invalid Site Name."
            ElseIf serverID < 1 Then
                Return "ERROR: Invalid Server ID."
            ElseIf ownerUserName = "" Then
                Return "ERROR: Invalid User Name."
            ElseIf ownerPassword = "" Then
                Return "ERROR: Invalid Password."
            ElseIf ConfigServer.GetOne(serverID) Is Nothing Then
                Return "ERROR: Server does not exist."
            End If

            ' Checks the ID again at save time because the step 1 check ran on an earlier
            ' postback.
            If (Not ConfigSite.GetOne(siteID) Is Nothing) Then
                Return "ERROR: Invalid Site ID.  Site already exists."
            End If

            Try
                Dim cSite As New ConfigSite
                cSite.ID = siteID
                cSite.Name = siteName
                cSite.ServerID = serverID
                ' The site is saved before the owner because addAdminUser looks the site up and
                ' refuses an unknown site ID.
                cSite.Save()

                Dim ownerResult As String = addAdminUser(ownerFirstName, ownerLastName, ownerUserName, ownerPassword, siteID)
                If (ownerResult <> "OK") Then
                    ' A failed owner is turned into an exception so the Catch below undoes the
                    ' saved site.
                    Throw New Exception(ownerResult)
                End If
                Return "OK: Site added"
            Catch ex As Exception
                ' The user delete has its own Try, so if it fails the site cleanup still runs.
                ' Inside the second Try, a failing service query skips ConfigSite.Delete. Errors
                ' from either cleanup are ignored, and the caller gets "ERROR: Site was not
                ' created." either way.
                Try
                    'what went wrong?!
                    ConfigUser.Delete(siteID, ownerUserName)
                Catch ex1 As Exception

                End Try

                Try
                    ServiceCommunication.ExecuteQueryOnSite(siteID.ToString, "delete from config_sites_no_delete where siteID=" & siteID.ToString)
                    ConfigSite.Delete(siteID)

                Catch ex2 As Exception

                End Try
                Return "ERROR: Site was not created."
            End Try
        Catch ex As Exception
            Return "ERROR: An error occurred while adding a site."
        End Try

    End Function

    ''' <summary>
    ''' Creates a user for siteID, flagged as site owner with the "Admin" security level. It returns
    ''' "OK" (without the colon AddSite uses) or an "ERROR:" text. The site must already exist, and
    ''' no current owner is demoted here; btnSave_Click does that after a success.
    ''' </summary>
    Private Function addAdminUser(ByVal fName As String, ByVal lName As String, ByVal userName As String, ByVal pass As String, ByVal siteID As Integer) As String

        Dim cUser As New ConfigUser
        Dim cSite As ConfigSite

        If userName = "" Then
            Return "ERROR: Username invalid."
        ElseIf pass = "" Then
            Return "ERROR: Password invalid."
        ElseIf siteID < 1 Then
            Return "ERROR: Invalid Site ID."
        End If

        'Chek for correct siteID
        Try
            cSite = ConfigSite.GetOne(siteID)

            If (cSite Is Nothing) Then
                Return "ERROR: Site ID is invalid."
            End If
        Catch ex As Exception
            Return "ERROR: Error getting site inormation."
        End Try

        cUser.FirstName = fName
        cUser.LastName = lName
        cUser.UserName = userName
        cUser.SiteID = siteID
        cUser.Password = pass
        cUser.IsSiteOwner = True
        cUser.SecurityLevel = "Admin"

        Try
            cUser.Save()
        Catch ex As Exception
            Return "ERROR: Error saving user information."
        End Try

        Return "OK"
    End Function

    ''' <summary>
    ''' Builds a settings record from every wizard field, saves it, and then asks the service to
    ''' refresh the site. The CInt conversions run outside the Try, so a conversion failure reaches
    ''' the caller rather than setting ErrorText, and both callers wrap this call. A "not
    ''' authorized" reply still returns True, with ErrorText saying the settings were saved but not
    ''' passed to the service.
    ''' </summary>
    Private Function AddSiteSettings() As Boolean

        Dim cSettings As New ConfigSiteSettings
        Dim extList As New ArrayList

        cSettings.SiteID = CInt(txtSiteID.Text)
        cSettings.DomainName = txtDomainName.Text
        cSettings.StripAfterSemicolon = chkStripAfterSemi.Checked
        cSettings.ServerID = CInt(lstServer.SelectedItem.Value)
        cSettings.LogFileWildcard = txtWildcard.Text
        cSettings.LogFilePath = LogFileBrowse.Text
        cSettings.LogFileFormat = lstLogFormat.SelectedItem.Value
        cSettings.SmarterLogPath = SmarterLogBrowse.Text
        cSettings.LogFileExportPath = ExportLocationBrowse.Text
        cSettings.LogFileExportPathURL = txtLogFileExportLocURL.Text
        cSettings.SmarterLogMaxMonths = CInt(lstMonthsToKeepSmStats.SelectedItem.Value)

        cSettings.TimeZoneID = CInt(lstTimeZone.SelectedItem.Value)
        cSettings.LogMaxDays = CInt(lstDefaultLogFileDays.SelectedItem.Value)

        ' FTP is stored as enabled only when LogLocation is "FTP". The FTP fields are saved either
        ' way.
        cSettings.FtpSettings.Enabled = (LogLocation.SelectedValue = "FTP")
        cSettings.FtpSettings.Server = FtpServer.Text
        cSettings.FtpSettings.Directory = FtpDirectory.Text
        cSettings.FtpSettings.Username = FtpUsername.Text
        cSettings.FtpSettings.Password = FtpPassword.Text
        cSettings.FtpSettings.Port = CInt(FtpPort.Text)
        cSettings.FtpSettings.Interval = CInt(FtpInterval.SelectedItem.Value)

        Try
            cSettings.Save()

            'Retrain any logs that have already been inserted into the database due to timezone changes.
            Dim result As String = ServiceCommunication.updateOneSite(cSettings.SiteID)
            If (result = "not authorized") Then
                Me.ErrorText = "Site settings have been saved, but could not be communicated to service due to MRS Not Authorized.  Please contact Contoso support (support@contoso.example) for information in resolving this issue."
            End If

            Return True

        Catch ex As Exception
            Me.ErrorText = "Site settings NOT saved.  " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Callers move forward on Not ValidateForm(...) and stay on the step when it returns True. The
    ''' step numbers differ from setVisible's: 1 is General Info, 2 the new site's owner, 3 the
    ''' SmarterLogBrowse folder (used by btnAdd and btnSave), 4 the log source (used by btnStep3)
    ''' and 5 the edit-mode owner. sAction matters only in step 1.
    ''' </summary>
    Private Function ValidateForm(ByVal sAction As String, ByVal intStep As Integer) As Boolean
        'Param: sAction(Add/Edit/Etc) - If this is being called from the Add or Edit button, it should contain that value. For all other calls it should contain "Other"
        'Param: intStep -            The current step of the process this is being called from.

        'This function will validate the form, returning true if it does not validate.

        Dim b As Boolean
        Dim strTemp As String
        Dim sbErrorNotValid As New Text.StringBuilder
        Dim blnNotValid As Boolean = False

        b = False

        Select Case intStep
            Case 1 ' General Info
                sbErrorNotValid.Append("Please correct the following items before moving to next step: <br>")
                If (sAction = "Add") Then ' This is a check to make sure that the Site ID is not already used.
                    If txtSiteID.Text = "" Then
                        sbErrorNotValid.Append("Site ID" & "<br>")
                        blnNotValid = True
                    ElseIf Not IsNumeric(txtSiteID.Text) Then
                        sbErrorNotValid.Append("Site ID must contain only numbers" & "<br>")
                        blnNotValid = True
                    ElseIf (Not ConfigSite.GetOne(CInt(txtSiteID.Text)) Is Nothing) Then
                        sbErrorNotValid.Append("Site ID entered is already in use" & "<br>")
                        blnNotValid = True
                    End If
                End If

                txtDomainName.Text = txtDomainName.Text.Trim
                If (txtDomainName.Text = "" Or txtDomainName.Text.ToLower = "http://") Then
                    blnNotValid = True
                    sbErrorNotValid.Append("Domain Name" & "<br>")
                ElseIf txtDomainName.Text.ToLower.StartsWith("http://") Then
                    txtDomainName.Text = txtDomainName.Text.Substring(7)
                End If
            Case 2 ' Site Admin
                sbErrorNotValid.Append("Please correct the following items before moving to next step: <br>")

                ' The owner name and password are trimmed in place, so leading or trailing spaces
                ' are never saved.
                txtAdminUserName.Text = txtAdminUserName.Text.Trim
                If txtAdminUserName.Text = "" Then
                    blnNotValid = True
                    sbErrorNotValid.Append("Admin Username" & "<br>")
                End If

                txtAdminPassword.Text = txtAdminPassword.Text.Trim
                If txtAdminPassword.Text = "" Then
                    blnNotValid = True
                    sbErrorNotValid.Append("Admin Password" & "<br>")
                End If

                'Make sure that the name and password don't have illeagle values:
                b = Gen_Functions.Parse_ValidateChar(txtAdminUserName.Text, strTemp)
                If Not strTemp = "" Then
                    sbErrorNotValid.Append("Invalid characters in Admin Username" & "<br>")
                    blnNotValid = True
                End If

                b = Gen_Functions.Parse_ValidateChar(txtAdminPassword.Text, strTemp)
                If Not strTemp = "" Then
                    sbErrorNotValid.Append("Invalid characters in Admin Password" & "<br>")
                    blnNotValid = True
                End If
            Case 3 ' Smarter Logs
                sbErrorNotValid.Append("Please correct the following items before moving to next step: <br>")

                SmarterLogBrowse.Text = SmarterLogBrowse.Text.Trim
                If SmarterLogBrowse.Text = "" Then
                    blnNotValid = True
                    sbErrorNotValid.Append("Smarter Log File Location" & "<br>")
                ElseIf SmarterLogBrowse.Text.IndexOf(IO.Path.DirectorySeparatorChar) = -1 Then
                    blnNotValid = True
                    sbErrorNotValid.Append("Smarter Log File Location must contain a path separator (""" & IO.Path.DirectorySeparatorChar & """)" & "<br>")
                End If

            Case 4 'Log Files
                sbErrorNotValid.Append("Please correct the following items before saving site: <br>")

                txtWildcard.Text = txtWildcard.Text.Trim
                ' "*.log" passes. "access.log" fails for having no '*' or '?'. Exactly "*" or
                ' "*.*" fails for having no extension.
                If txtWildcard.Text.IndexOf("*"c) = -1 AndAlso txtWildcard.Text.IndexOf("?"c) = -1 Then
                    blnNotValid = True
                    sbErrorNotValid.Append("Log file wildcards must have at least one '*' or '?'" & "<br>")
                ElseIf txtWildcard.Text = "*" Or txtWildcard.Text = "*.*" Then
                    blnNotValid = True
                    sbErrorNotValid.Append("Log file wildcards must contain an extension (For example, *.* is not permitted, use *.log instead)" & "<br>")
                End If

                ' Only the fields of the chosen source are checked, so an FTP site may leave
                ' LogFileBrowse empty and a local site may leave the FTP fields empty.
                If (LogLocation.SelectedValue = "Local") Then
                    LogFileBrowse.Text = LogFileBrowse.Text.Trim
                    If LogFileBrowse.Text = "" Then
                        blnNotValid = True
                        sbErrorNotValid.Append("Log File Location" & "<br>")
                    ElseIf LogFileBrowse.Text.IndexOf(IO.Path.DirectorySeparatorChar) = -1 Then
                        blnNotValid = True
                        sbErrorNotValid.Append("Log File Location must contain a path separator (""" & IO.Path.DirectorySeparatorChar & """)" & "<br>")
                    End If
                Else

                    FtpServer.Text = FtpServer.Text.Trim
                    If FtpServer.Text = "" Then
                        blnNotValid = True
                        sbErrorNotValid.Append("Ftp Server" & "<br>")
                    End If

                    FtpPort.Text = FtpPort.Text.Trim
                    If FtpPort.Text = "" Then
                        blnNotValid = True
                        sbErrorNotValid.Append("Ftp Port" & "<br>")
                    End If

                    FtpUsername.Text = FtpUsername.Text.Trim
                    If FtpUsername.Text = "" Then
                        blnNotValid = True
                        sbErrorNotValid.Append("Ftp Username (Enter ""Anonymous"" for anonymous login)" & "<br>")
                    End If

                    ' An empty port fails both the empty check and IsNumeric, so it produces two
                    ' messages.
                    If Not IsNumeric(FtpPort.Text) Then
                        blnNotValid = True
                        sbErrorNotValid.Append("Ftp Port must be a number (usually 21)" & "<br>")
                    End If

                End If


            Case 5 ' Site Admin Edit
                ' Step 5 checks nothing when an existing user is promoted, since there are no new
                ' owner fields to fill in.
                If rbCreatePrimaryUser.Checked Then

                    sbErrorNotValid.Append("Please correct the following items before moving to next step: <br>")

                    txtAdminEditUserName.Text = txtAdminEditUserName.Text.Trim
                    If txtAdminEditUserName.Text = "" Then
                        blnNotValid = True
                        sbErrorNotValid.Append("Admin Username" & "<br>")
                    End If

                    txtAdminEditPassword.Text = txtAdminEditPassword.Text.Trim
                    If txtAdminEditPassword.Text = "" Then
                        blnNotValid = True
                        sbErrorNotValid.Append("Admin Password" & "<br>")
                    End If

                    'Make sure that the name and password don't have illeagle values:
                    b = Gen_Functions.Parse_ValidateChar(txtAdminEditUserName.Text, strTemp)
                    If Not strTemp = "" Then
                        sbErrorNotValid.Append("Invalid characters in Admin Username" & "<br>")
                        blnNotValid = True
                    End If

                    b = Gen_Functions.Parse_ValidateChar(txtAdminEditPassword.Text, strTemp)
                    If Not strTemp = "" Then
                        sbErrorNotValid.Append("Invalid characters in Admin Password" & "<br>")
                        blnNotValid = True
                    End If
                End If
        End Select

        ' The heading added at the start of each step is shown only when at least one item failed.
        If blnNotValid Then
            Me.ErrorText = sbErrorNotValid.ToString
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Fills lstTimeZone with every TimeZoneList entry: text from the entry's ToString and value
    ''' from its ID, the form SelectValue and the save handlers expect.
    ''' </summary>
    Private Sub loadTimeZones()
        Dim tz As TimeZoneEntry
        Dim li As ListItem

        lstTimeZone.Items.Clear()

        For Each tz In TimeZoneList.GetAll
            li = New ListItem(tz.ToString, tz.ID.ToString)
            lstTimeZone.Items.Add(li)
        Next
    End Sub
#End Region

#Region "Controls on Page"

    ''' <summary>
    ''' Turns down the warnings and returns to Log Files so the source can be corrected. Nothing has
    ''' been saved at this point.
    ''' </summary>
    Private Sub btnNo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNo.Click
        setVisible("Step3")
    End Sub

    ''' <summary>
    ''' Saves despite btnAdd_Click's warnings, using the same AddSite then AddSiteSettings order and
    ''' any format btnAdd_Click substituted, such as W3Cex for "auto". On failure it returns to Log
    ''' Files. On success it redirects without storing a search.
    ''' </summary>
    Private Sub btnYes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnYes.Click
        'Since they confirmed, this will save the configuration settings.
        Dim strTemp As String = AddSite(txtAdminUserName.Text, txtAdminPassword.Text, txtFirstName.Text, txtLastName.Text, CInt(txtSiteID.Text), txtDomainName.Text, CInt(lstServer.SelectedItem.Value))

        If Not strTemp.ToLower.StartsWith("ok:") Then
            ErrorText = "Site NOT created. ERROR: " & strTemp
            setVisible("Step3")
            Exit Sub
        Else
            Dim b As Boolean
            Try
                b = AddSiteSettings()
                If Not b Then
                    ErrorText = "Site Settings NOT saved"
                    setVisible("Step3")
                    Exit Sub
                End If
            Catch ex As Exception
                ErrorText = "Site Settings NOT saved"
                setVisible("Step3")
                Exit Sub
            End Try
            Response.Redirect("frmSiteManagement.aspx")
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Response.Redirect("frmSiteManagement.aspx")
    End Sub

    ''' <summary>
    ''' Final add step. It validates the SmarterLogBrowse folder, rechecks the license limit, then
    ''' asks the selected server's service to check the log source. Any warning moves the user to
    ''' the confirm row with the collected messages. Otherwise the site and settings are created and
    ''' a search for the new domain is stored before redirecting.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim strTemp As String
        Dim bIsSuccess As Boolean = False
        Dim sbErrors As New Text.StringBuilder
        Dim serverConfig As ConfigServer
        Dim isError As Boolean = False

        ErrorText = ""
        bIsSuccess = ValidateForm("Add", 3)

        If bIsSuccess Then
            Exit Sub
        End If

        Dim sites As ConfigSite() = ConfigSite.GetAll

        If (sites.Length >= Licensing.ProductLicense.SiteLicenses And Not Licensing.ProductLicense.SiteLicenses = -1) Then
            Me.ErrorText = String.Format("You have reached the maximum number of sites that your license allows.  " & _
                                         "Please contact Contoso to " & _
                                         "learn how to increase the number of sites you can run concurrently.")
            Return
        End If

        serverConfig = ConfigServer.GetOne(CInt(lstServer.SelectedItem.Value))

        Try
            ' The heading is added before any check runs, and sbErrors is only shown when isError
            ' is set.
            sbErrors.Append("The following warning(s) were generated, would you like to save anyway?<br><br>")
            'Check to see if the log files exist:
            If LogLocation.SelectedValue = "FTP" Then
                'Test the ftp login credentials:

                'Auto-detect is impossible from FTP
                If (lstLogFormat.SelectedValue = "auto") Then
                    sbErrors.Append("The log type of log files downloaded from an FTP server cannot be auto-detected.  If you continue, RalveLia will assume the logs are going to be W3C Extended logs.<br>")
                    lstLogFormat.SelectedValue = "W3Cex"
                    isError = True
                End If

                ' Single quotes in each value are doubled so they stay inside the quoted arguments
                ' of the query text sent to the service. For example, a password a'b is sent as
                ' 'a''b'.
                Dim cmd As String = String.Format("select * from testftpserver('{0}', '{1}', '{2}', '{3}', '{4}', '{5}');", FtpServer.Text.Replace("'", "''"), FtpPort.Text.Replace("'", "''"), FtpDirectory.Text.Replace("'", "''"), FtpUsername.Text.Replace("'", "''"), FtpPassword.Text.Replace("'", "''"), txtWildcard.Text.Replace("'", "''"))
                Dim dt As DataTable = ServiceCommunication.ExecuteQuery(serverConfig.IP, cmd)
                Dim success As Boolean = False
                Dim message As String

                ' The service answers with one row. A false Success gives a "no matching files"
                ' warning when Message is "No files", and a connection warning otherwise.
                success = CType(dt.Rows(0).Item("Success"), Boolean)
                message = CType(dt.Rows(0).Item("Message"), String)
                If Not success Then
                    If message = "No files" Then
                        sbErrors.Append("There are no files that matched your log file wildcard on the FTP server you specified.<br>")
                    Else
                        sbErrors.Append("Could not connect to the FTP server you specified.<br>")
                    End If
                    isError = True
                End If
            Else
                'Verify the log dir exists:
                Dim cmd As String = String.Format("select * from verify_path('{0}', '{1}')", LogFileBrowse.Text.Replace("'", "''"), txtWildcard.Text.Replace("'", "''"))
                Dim dt As DataTable = ServiceCommunication.ExecuteQuery(serverConfig.IP, cmd)
                ' verify_path returns DirExists and FileMatches. A missing directory or zero
                ' matches is a warning, and "auto" becomes W3Cex because there is nothing to
                ' sample.
                If (dt.Rows(0).Item("DirExists") = False) Then
                    sbErrors.Append("The log directory you specified does not exist<br>")
                    If (lstLogFormat.SelectedValue = "auto") Then
                        sbErrors.Append("<br>As as result, the log file type cannot be detected automatically.  If you continue, RalveLia will assume the logs are going to be W3C Extended logs.<br>")
                        lstLogFormat.SelectedValue = "W3Cex"
                    End If
                    isError = True
                Else
                    If (dt.Rows(0).Item("FileMatches") = 0) Then
                        sbErrors.Append("There are no files present in the log directory you specified<br>")
                        If (lstLogFormat.SelectedValue = "auto") Then
                            sbErrors.Append("<br>As as result, the log file type cannot be detected automatically.  If you continue, RalveLia will assume the logs are going to be W3C Extended logs.<br>")
                            lstLogFormat.SelectedValue = "W3Cex"
                        End If
                        isError = True
                    Else
                        ' Auto-detection runs only when matching files exist and "auto" is
                        ' selected. If the returned LogType is not in the list, setting
                        ' SelectedValue throws and the inner Catch falls back to W3Cex.
                        If (lstLogFormat.SelectedValue = "auto") Then
                            Try
                                dt = ServiceCommunication.ExecuteQuery(serverConfig.IP, String.Format("select * from auto_detect('{0}', '{1}')", LogFileBrowse.Text.Replace("'", "''"), txtWildcard.Text.Replace("'", "''")))
                                If (dt.Rows(0).Item("CouldDetect") = False) Then
                                    sbErrors.Append("Could not detect log file type automatically.  If you continue, RalveLia will assume the logs are going to be W3C Extended logs.<br>")
                                    lstLogFormat.SelectedValue = "W3Cex"
                                    isError = True
                                Else
                                    'Detected auto type
                                    lstLogFormat.SelectedValue = dt.Rows(0).Item("LogType").ToString
                                End If
                            Catch ex As Exception
                                sbErrors.Append("Could not detect log file type automatically.  If you continue, RalveLia will assume the logs are going to be W3C Extended logs.<br>")
                                lstLogFormat.SelectedValue = "W3Cex"
                                isError = True
                            End Try
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure talking to the service, including a result with no rows, becomes one
            ' warning that names the server IP.
            Utility.Log.Trace(ex)
            sbErrors.AppendFormat("Could not communicate with RalveLia service on IP {0}.  This is necessary to check your data.", serverConfig.IP)
            isError = True

        End Try


        ' With warnings nothing is saved yet, and the confirm row carries the messages so the user
        ' can pick btnYes or btnNo.
        If (isError) Then
            setVisible("Confirm")
            lblConfirmWarning.Text = sbErrors.ToString
            Exit Sub
        Else
            strTemp = AddSite(txtAdminUserName.Text, txtAdminPassword.Text, txtFirstName.Text, txtLastName.Text, CInt(txtSiteID.Text), txtDomainName.Text, CInt(lstServer.SelectedItem.Value))

            If Not strTemp.ToLower.StartsWith("ok:") Then
                ErrorText = "Site NOT created. ERROR: " & strTemp
                Exit Sub
            Else
                Dim b As Boolean
                Try
                    b = AddSiteSettings()
                    If Not b Then
                        ErrorText = "Site Settings NOT saved"
                        Exit Sub
                    End If
                Catch ex As Exception
                    ErrorText = "Site Settings NOT saved.  " & ex.Message
                    Exit Sub
                End Try

                ' Stores a search for the new domain name, with page 0, server 0 and 25 rows, in
                ' Session("currentSearch") before redirecting.
                Dim s As frmSiteManagement.Search = New frmSiteManagement.Search
                s._currentPage = 0
                s._currentServer = 0
                s._Rows = 25
                s._searchString = txtDomainName.Text
                Session("currentSearch") = s
                Response.Redirect("frmSiteManagement.aspx")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Edit path final step. It validates the SmarterLogBrowse folder, copies every field onto the
    ''' stored site and settings records, and saves the site first. Each save failure stops with
    ''' ErrorText, so a failed settings save leaves the site record already updated. After that the
    ''' owner is changed if requested and the service is told to refresh the site.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim bIsSuccess As Boolean = False

        bIsSuccess = ValidateForm("Edit", 3)

        If bIsSuccess Then
            Exit Sub
        End If

        'vadidation complete now save the settings
        Dim cSite As ConfigSite = ConfigSite.GetOne(CInt(lblSiteID.Text))
        Dim cSiteSet As ConfigSiteSettings = ConfigSiteSettings.GetOne(CInt(lblSiteID.Text))
        cSiteSet.DomainName = txtDomainName.Text
        ' The site's name follows the domain name, as it does when AddSite creates the site.
        cSite.Name = txtDomainName.Text
        cSite.ServerID = CInt(lstServer.SelectedItem.Value)

        cSiteSet.LogFileWildcard = txtWildcard.Text
        cSiteSet.LogFilePath = LogFileBrowse.Text
        cSiteSet.LogFileFormat = lstLogFormat.SelectedItem.Value
        cSiteSet.SmarterLogPath = SmarterLogBrowse.Text
        cSiteSet.LogFileExportPath = ExportLocationBrowse.Text
        cSiteSet.LogFileExportPathURL = txtLogFileExportLocURL.Text
        cSiteSet.SmarterLogMaxMonths = CInt(lstMonthsToKeepSmStats.SelectedItem.Value)

        cSiteSet.LogMaxDays = CInt(lstDefaultLogFileDays.SelectedItem.Value)

        cSiteSet.TimeZoneID = CInt(lstTimeZone.SelectedItem.Value)
        cSiteSet.ServerID = CInt(lstServer.SelectedItem.Value)

        cSiteSet.StripAfterSemicolon = chkStripAfterSemi.Checked

        cSiteSet.FtpSettings.Enabled = LogLocation.SelectedValue = "FTP"
        cSiteSet.FtpSettings.Server = Me.FtpServer.Text
        cSiteSet.FtpSettings.Directory = Me.FtpDirectory.Text
        cSiteSet.FtpSettings.Username = Me.FtpUsername.Text
        cSiteSet.FtpSettings.Password = Me.FtpPassword.Text
        cSiteSet.FtpSettings.Port = CInt(Me.FtpPort.Text)
        cSiteSet.FtpSettings.Interval = CInt(Me.FtpInterval.SelectedItem.Value)

        Try
            cSite.Save()
        Catch ex As Exception
            ErrorText = "Site info could NOT be saved.  " & ex.Message
            Exit Sub
        End Try

        Try
            cSiteSet.Save()
        Catch ex As Exception
            ErrorText = "Site settings could NOT be saved.  " & ex.Message
            Exit Sub
        End Try

        ' The new owner is created first, and the current owner is demoted only after "ok", so a
        ' failed creation leaves the old owner in place.
        If Me.rbCreatePrimaryUser.Checked Then
            Dim strTemp As String

            Dim oCurOwner As ConfigUser = ConfigUser.GetSiteOwner(CInt(lblSiteID.Text))
            'Set the cur owner to not the owner, we will create a new owner.
            Try
                strTemp = addAdminUser(Me.txtAdminEditFirstName.Text, Me.txtAdminEditLastName.Text, Me.txtAdminEditUserName.Text, Me.txtAdminEditPassword.Text, CInt(Me.lblSiteID.Text))

                If (strTemp.ToLower = "ok") Then
                    'This means that the user was successfully created
                    oCurOwner.IsSiteOwner = False
                    oCurOwner.Save()
                Else
                    ErrorText = "The new site owner could NOT be created.  " & strTemp
                    Exit Sub
                End If
            Catch ex As Exception
                ErrorText = "An error occurred during saving the user information."
                Exit Sub
            End Try

        ElseIf Me.rbUseExistingUser.Checked Then

            ' Demotes the current owner and promotes the user chosen in lstSiteAdmin, saving the
            ' current owner first.
            Dim oNewOwner As ConfigUser
            Dim oCurOwner As ConfigUser = ConfigUser.GetSiteOwner(CInt(Me.lblSiteID.Text))
            oNewOwner = ConfigUser.GetOne(CInt(Me.lblSiteID.Text), Me.lstSiteAdmin.SelectedItem.Value, [Global].CurrentUser.isAdmin)

            Try
                oCurOwner.IsSiteOwner = False
                oNewOwner.IsSiteOwner = True
                oCurOwner.Save()
                oNewOwner.Save()
            Catch ex As Exception
                ErrorText = "An error occurred during saving the user information."
                Exit Sub
            End Try
        End If

        'This sets all of the servers nextlogtime back to now. Because the timezone has been changed, we must make sure
        'That any future logs are not imported
        Try
            ' Refresh errors are ignored because the settings are already saved at this point.
            ServiceCommunication.updateOneSite(cSiteSet.SiteID)
        Catch ex As Exception

        End Try

        Me.TipText = ""
        Me.ErrorText = ""
        setVisible("Saved")
        lblServerName.Text = lstServer.SelectedItem.Text

        Response.Redirect("frmSiteManagement.aspx")
    End Sub

    ''' <summary>
    ''' Reveals the server drop-down that edit mode hides behind the read-only name, and warns that
    ''' moving the site is the preferred way to change its server.
    ''' </summary>
    Private Sub btnShowServerList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShowServerList.Click
        lstServer.Visible = True
        ServerLabel.Visible = True
        lblServerName.Visible = False
        btnShowServerList.Visible = False

        ErrorText = "You may now set the server parameter of the site.  Please be aware that the best method of changing the server assignment of a site is to perform a [Move] from the Site Info page."
    End Sub

    ''' <summary>
    ''' Returns to General Info in the mode chosen by the SiteID query value, clearing any earlier
    ''' error.
    ''' </summary>
    Private Sub btnBackStep1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBackStep1.Click
        ErrorText = ""
        If Request.QueryString("SiteID") <> "" Then
            setVisible("Edit")
        Else
            setVisible("Add")
        End If

    End Sub

    Private Sub btnBackStep2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBackStep2.Click
        ErrorText = ""
        setVisible("Step2")
    End Sub

    Private Sub btnBackStep3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBackStep3.Click
        ErrorText = ""
        setVisible("Step3")
    End Sub

    ''' <summary>
    ''' Validates the log source (ValidateForm step 4) before showing the SmarterLogBrowse step.
    ''' Step 4 ignores sAction.
    ''' </summary>
    Private Sub btnStep3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStep3.Click
        Dim sAction As String

        If (Request.QueryString("SiteID") = "") Then
            sAction = "Add"
        End If

        If Not ValidateForm(sAction, 4) Then
            'it is valid, go to next...
            setVisible("Step4")
            ErrorText = ""
        End If
    End Sub

    Private Sub AutoGenerateButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AutoGenerateButton.Click
        ' Fills the site ID with a value from ConfigSite.GetFreeSiteID, which step 1 still checks
        ' when the user moves on.
        txtSiteID.Text = ConfigSite.GetFreeSiteID()
    End Sub

    Private Sub LogLocation_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles LogLocation.SelectedIndexChanged
        LogFileBrowse.Enabled = LogLocation.SelectedValue = "Local"
        LocalPanel.Visible = LogLocation.SelectedValue = "Local"
        FTPPanel.Visible = LogLocation.SelectedValue = "FTP"

        FtpServer.Enabled = LogLocation.SelectedValue = "FTP"
        FtpDirectory.Enabled = LogLocation.SelectedValue = "FTP"
        FtpUsername.Enabled = LogLocation.SelectedValue = "FTP"
        FtpPassword.Enabled = LogLocation.SelectedValue = "FTP"
        FtpPort.Enabled = LogLocation.SelectedValue = "FTP"
        FtpInterval.Enabled = LogLocation.SelectedValue = "FTP"

        If (FtpServer.Text.Length = 0) Then
            FtpServer.Text = txtDomainName.Text.Replace("www.", "ftp.").Replace("http://", "")
            If (Not FtpServer.Text.StartsWith("ftp.")) Then
                FtpServer.Text = "ftp." & FtpServer.Text
            End If
        End If
        If (FtpDirectory.Text.Length = 0) Then
            FtpDirectory.Text = "/"
        End If
        If (FtpUsername.Text.Length = 0) Then
            FtpUsername.Text = "Anonymous"
            If (FtpPassword.Text.Length = 0) Then
                FtpPassword.Text = "my@email.com"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the same testftpserver query as btnAdd_Click to the selected server's service and
    ''' writes the outcome to FtpTestResults. "No files" is reported as a success with no matches.
    ''' Any exception, including a missing server, gives a generic message, and the results row is
    ''' shown in every case.
    ''' </summary>
    Private Sub TestFTPButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TestFTPButton.Click
        Dim cmd As String
        Dim message As String
        Dim success As Boolean
        Dim serverConfig As ConfigServer
        Try
            cmd = String.Format("select * from testftpserver('{0}', '{1}', '{2}', '{3}', '{4}', '{5}');", FtpServer.Text.Replace("'", "''"), FtpPort.Text.Replace("'", "''"), FtpDirectory.Text.Replace("'", "''"), FtpUsername.Text.Replace("'", "''"), FtpPassword.Text.Replace("'", "''"), txtWildcard.Text.Replace("'", "''"))
            serverConfig = ConfigServer.GetOne(CInt(lstServer.SelectedItem.Value))
            Dim dt As DataTable = ServiceCommunication.ExecuteQuery(serverConfig.IP, cmd)

            success = CType(dt.Rows(0).Item("Success"), Boolean)
            message = CType(dt.Rows(0).Item("Message"), String)
            If success Then
                'No problems
                FtpTestResults.Text = "FTP Test succeeded."
            Else
                If message = "No files" Then
                    FtpTestResults.Text = "FTP Test succeeded, but no files were found that matched your log file wildcard."
                ElseIf message = "Could not find directory" Then
                    FtpTestResults.Text = "FTP Test failed - Could not find directory specified"
                Else
                    FtpTestResults.Text = "FTP Test failed - " & message
                End If
            End If
        Catch ex As Exception
            FtpTestResults.Text = "There was a problem connecting to the service to validate the ftp location from there."
        End Try
        FtpTestResultsPanel.Visible = True
    End Sub

    ''' <summary>
    ''' When the other radio button is also checked, this one is cleared, so btnSave_Click does not
    ''' see both choices at once.
    ''' </summary>
    Private Sub rbCreatePrimaryUser_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rbCreatePrimaryUser.CheckedChanged
        If (Me.rbUseExistingUser.Checked) Then
            Me.rbCreatePrimaryUser.Checked = False
        End If
    End Sub

    Private Sub rbUseExistingUser_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rbUseExistingUser.CheckedChanged
        If (Me.rbCreatePrimaryUser.Checked) Then
            Me.rbUseExistingUser.Checked = False
        End If
    End Sub

    Private Sub SmarterLogBrowseButton_Click(ByVal sender As Object, ByVal e As EventArgs)

    End Sub
#End Region

End Class
End Namespace
