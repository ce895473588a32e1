' The page shows the application-wide administrative settings in form controls and writes them
' back to the stored configuration after checks. On the first request, loadInfo copies the
' configuration into the controls. Saving runs btnSave_Click, then confirmed, then ValidateForm,
' then save and SaveToXML. When a retention value is short, confirmed swaps pnlMain for
' pnlConfirmations, and btnConfirm_Click or btnConfirmNo_Click then finishes or cancels. The
' handlers share state through those panels, the visibility of btnSave, and the ErrorText and
' ResultSuccess properties of the base page.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace SSWeb
Public Class frmGeneralSettings
    Inherits CustomPage

    ''' <summary>
    ''' Page_Load assigns this to TipText only on the first request. The auto-deletion warning is
    ''' wrapped in a font element with class tiptextcaution, so the text carries HTML markup.
    ''' </summary>
    Private Const TipText_Default As String = "The General Settings area is where you set your administrative information. You may change your Username and Password, " & _
                                               "set-up your default SMTP server and email address for notifications, and set the defaults for keeping log files.  " & _
                                               "<font class=""tiptextcaution"">Before setting the auto-deletion settings to anything besides (Never Delete), please ensure " & _
                                               "you have read and understand the help regarding these settings.</font>"

#Region " Web Form Designer Generated Code "

    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents txtAdminUsername As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstMonthsToKeepSmStats As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtAdminPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstDefaultLogFileDays As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtProblemsEmailAddress As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtProblemsMailServer As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblConfirmations As System.Web.UI.WebControls.Label
    Protected WithEvents btnConfirm As System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnlConfirmations As System.Web.UI.WebControls.Panel
    Protected WithEvents btnSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnConfirmNo As System.Web.UI.WebControls.LinkButton
    Protected WithEvents rbSendProblems As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents defaultSkin As System.Web.UI.WebControls.DropDownList
    Protected WithEvents allowSkinSettingForDomains As System.Web.UI.WebControls.CheckBox
    Protected WithEvents AllowMarketing As System.Web.UI.WebControls.CheckBox
    Protected WithEvents DefaultSmarterLogDirText As System.Web.UI.WebControls.TextBox
    Protected WithEvents somerow As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents EnableSidebarHelp As System.Web.UI.WebControls.CheckBox
    Protected WithEvents pnlMain As System.Web.UI.WebControls.Panel

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The titles and the admin menu are set on every request, postbacks included. The stored
    ''' settings are loaded only on the first request, so values the user has just posted are not
    ''' overwritten before the click handlers read them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        Title = "General Settings"
        DomainTitle = "Administration Area"

        MENU_Functions.BuildAdminMenu(WinXpMenu, Me)

        If Not IsPostBack Then
            TipText = TipText_Default
            loadInfo()
        End If

    End Sub
    ''' <summary>
    ''' The password box is never filled here. An empty password on save keeps the stored one. An
    ''' exception at any step stops the loading, leaves the later controls unset and shows a generic
    ''' error.
    ''' </summary>
    Private Sub loadInfo()
        btnSave.Visible = True
        Try
            Dim s As RalveLia.Config.ConfigSettings = RalveLia.Config.AppConfigFile.Settings
            txtAdminUsername.Text = s.RalveLiaAdmin
            txtProblemsEmailAddress.Text = s.ProblemEmailAddress
            txtProblemsMailServer.Text = s.ProblemSMTPServer
            ' A stored value of -1 selects "0". Any other number is selected as it is, and
            ' SelectValue appends it to the list if no item has that value.
            If s.DefaultSmarterLogFileMonths <> -1 Then
                SelectValue(lstMonthsToKeepSmStats, CStr(s.DefaultSmarterLogFileMonths))
            Else
                SelectValue(lstMonthsToKeepSmStats, CStr(0))
            End If

            ' Unlike the months check, every negative day count maps to "0". For example, -5
            ' selects "0" here, but -5 months would be added to its list as a new item.
            If s.DefaultLogFileDays > -1 Then
                SelectValue(lstDefaultLogFileDays, CStr(s.DefaultLogFileDays))
            Else
                SelectValue(lstDefaultLogFileDays, CStr(0))
            End If
            AllowMarketing.Checked = s.AllowMarketing
            EnableSidebarHelp.Checked = s.SidebarEnabled
            ' CStr of a Boolean gives "True" or "False". Lowercasing it matches the "true"
            ' comparison in ValidateForm.
            SelectValue(rbSendProblems, LCase(CStr(s.SendProblemEmails)))
            DefaultSmarterLogDirText.Text = s.DefaultSmarterLogDir

            Try
                ' The skin list is rebuilt from the names of the subfolders under Styles in the
                ' application's physical path. If reading that folder throws, the list holds a
                ' single "Default" item.
                defaultSkin.Items.Clear()
                Dim dir As New System.IO.DirectoryInfo(Utility.WebSiteConstants.PhysicalAppPath & "Styles")
                For Each styledirectory As System.IO.DirectoryInfo In dir.GetDirectories()
                    defaultSkin.Items.Add(New ListItem(styledirectory.Name, styledirectory.Name))
                Next
            Catch
                defaultSkin.Items.Clear()
                defaultSkin.Items.Add(New ListItem("Default", "Default"))
            End Try
            ' A stored skin whose folder no longer exists is still shown, because SelectValue
            ' appends it.
            SelectValue(defaultSkin, s.Skin)
        Catch ex As Exception
            ErrorText = "An error occurred while loading the settings."
        End Try
    End Sub

    ''' <summary>
    ''' Selects each item whose Value equals value and deselects the rest. If nothing matches, the
    ''' value is appended as both text and value and selected, so a stored setting always shows.
    ''' Example: items "0","1","3" with value "6" leave "6" added at the end and selected.
    ''' </summary>
    Private Sub SelectValue(ByVal lst As WebControls.DropDownList, ByVal value As String)
        Dim bExists As Boolean = False
        Dim li As ListItem
        For Each li In lst.Items
            If li.Value = value Then
                li.Selected = True
                bExists = True
            Else
                li.Selected = False
            End If
        Next

        If Not bExists Then
            li = New ListItem(value, value)
            li.Selected = True
            lst.Items.Add(li)
        End If
    End Sub

    ''' <summary>
    ''' Same matching and append rule as the DropDownList overload. The overload is chosen by the
    ''' type of control passed.
    ''' </summary>
    Private Sub SelectValue(ByVal lst As WebControls.RadioButtonList, ByVal value As String)
        Dim bExists As Boolean = False
        Dim li As ListItem
        For Each li In lst.Items
            If li.Value = value Then
                li.Selected = True
                bExists = True
            Else
                li.Selected = False
            End If
        Next

        If Not bExists Then
            li = New ListItem(value, value)
            li.Selected = True
            lst.Items.Add(li)
        End If
    End Sub

    ''' <summary>
    ''' Any exception that escapes SaveToXML becomes a generic failure message instead of an error
    ''' page.
    ''' </summary>
    Private Sub save()
        Try
            SaveToXML()
        Catch ex As Exception
            ErrorText = "Failed to save settings"
        End Try
    End Sub
    ''' <summary>
    ''' The steps are: record whether the skin changed, check the inputs and stop at the first
    ''' failure, copy the controls into the settings object, and assign it back. LoadSkin runs only
    ''' if no earlier step exited.
    ''' </summary>
    Private Sub SaveToXML()
        Dim changeSidebar As Boolean = False
        Dim ret As Boolean
        Dim sReturnedValues As String
        Try

            Dim s As RalveLia.Config.ConfigSettings = RalveLia.Config.AppConfigFile.Settings
            Dim changeSkin As Boolean = False
            ' Compared before s.Skin is overwritten below. Otherwise the change could not be
            ' detected.
            If s.Skin <> defaultSkin.SelectedValue Then
                changeSkin = True
            End If

            ' Rejection is judged only by sReturnedValues being non-empty. The Boolean result ret
            ' is not consulted.
            ret = Gen_Functions.Parse_ValidateChar(txtAdminUsername.Text, sReturnedValues)
            If sReturnedValues <> "" Then
                ErrorText = "Invalid charater(s) in Admin username."
                Exit Sub
            Else
            End If
            ret = Gen_Functions.Parse_ValidateChar(txtAdminPassword.Text, sReturnedValues)
            If sReturnedValues <> "" Then
                ErrorText = "Invalid charater(s) in Admin password."
                Exit Sub
            Else
            End If
            ' An empty address skips the email check here. ValidateForm already requires an
            ' address when problem emails are enabled.
            If txtProblemsEmailAddress.Text <> "" Then
                ret = Gen_Functions.validateEmail(txtProblemsEmailAddress.Text)
                If ret = False Then
                    ErrorText = "Default ""Problems"" email address is invalid. Please enter a valid email address."
                    Exit Sub
                Else
                End If
            End If
            s.RalveLiaAdmin = txtAdminUsername.Text
            ' An empty password field keeps the stored password, which matches loadInfo never
            ' displaying it.
            If txtAdminPassword.Text <> "" Then
                s.RalveLiaPassword = txtAdminPassword.Text
            End If
            s.ProblemSMTPServer = txtProblemsMailServer.Text
            ' CBool accepts the lowercase "true" or "false" values produced in loadInfo.
            s.SendProblemEmails = CBool(rbSendProblems.SelectedValue)
            s.DefaultSmarterLogFileMonths = CInt(lstMonthsToKeepSmStats.SelectedItem.Value)
            s.DefaultLogFileDays = CInt(lstDefaultLogFileDays.SelectedItem.Value)
            s.ProblemEmailAddress = txtProblemsEmailAddress.Text
            s.AllowMarketing = AllowMarketing.Checked
            ' Compared before the assignment below, so a toggle can trigger a redirect to the
            ' matching frame page.
            If s.SidebarEnabled <> EnableSidebarHelp.Checked Then
                changeSidebar = True
            End If
            s.SidebarEnabled = EnableSidebarHelp.Checked
            s.DefaultSmarterLogDir = DefaultSmarterLogDirText.Text
            s.Skin = defaultSkin.SelectedValue

            Try
                ' Assigning the object back to Settings stores it. If that fails, the error
                ' message replaces the success text and the skin is not reloaded.
                RalveLia.Config.AppConfigFile.Settings = s
                If changeSkin Then
                    ResultSuccess = "Your settings have been saved.  Some elements of the skin may not appear correctly in your browser until you click refresh."
                Else
                    ResultSuccess = "Your settings have been saved."
                End If
                If changeSidebar = True Then
                    If s.SidebarEnabled Then
                        Response.Redirect("../StartSidebarFrames.htm")
                    Else
                        Response.Redirect("../HideSidebarFrames.htm")
                    End If
                End If
            Catch ex As Exception
                ErrorText = "An error occurred while saving the settings."
                Exit Sub
            End Try
        Catch ex As Exception
            ErrorText = "An error occurred while loading the settings."
            Exit Sub
        End Try


        ' This is reached only after a save with no validation exit and no exception.
        [Global].LoadSkin()
    End Sub
    ''' <summary>
    ''' Returns True when no retention value is in the warning range, which is 1–6 days or 1–11
    ''' months. Otherwise it shows the confirmation panel with a message, hides Save and returns
    ''' False. Example: 3 days and 24 months gives the days-only message "3 days". Values of 0 never
    ''' prompt.
    ''' </summary>
    Private Function confirmed() As Boolean
        Dim daysToKeepValue As Integer
        Dim monthsToKeepValue As Integer = Convert.ToInt32(lstMonthsToKeepSmStats.SelectedItem.Value)
        daysToKeepValue = Convert.ToInt32(lstDefaultLogFileDays.SelectedItem.Value)

        Dim mvalue As String = "s"
        If monthsToKeepValue = 1 Then mvalue = ""
        Dim dvalue As String = "s"
        If daysToKeepValue = 1 Then dvalue = ""

        ' AndAlso binds tighter than OrElse, so this reads as (days 1–6) or (months 1–11).
        If daysToKeepValue < 7 AndAlso daysToKeepValue > 0 OrElse _
            monthsToKeepValue < 12 AndAlso monthsToKeepValue > 0 Then
            pnlMain.Visible = False
            pnlConfirmations.Visible = True
            lblConfirmations.Visible = True
        End If

        If daysToKeepValue < 7 AndAlso daysToKeepValue > 0 AndAlso _
            monthsToKeepValue < 12 AndAlso monthsToKeepValue > 0 Then
            lblConfirmations.Text = "We recommend that you save the original log files for at least 7 days, and that you save " & _
                                    "the ralvelia logs for at least 12 months.<br>" & _
                                    "You are about to set the original log files to expire after only " & daysToKeepValue & " day" & dvalue & " and the ralvelia logs to expire " & _
                                    "after only " & monthsToKeepValue & " month" & mvalue & ".<br><br>"

        ElseIf daysToKeepValue < 7 AndAlso daysToKeepValue > 0 Then
            lblConfirmations.Text = "We recommend that you save the original log files for at least 7 days.<br>" & _
                                    "You are about to set the original log files to expire after only " & daysToKeepValue & " day" & dvalue & ".<br><br>"

        ElseIf monthsToKeepValue < 12 AndAlso monthsToKeepValue > 0 Then
            lblConfirmations.Text = "We recommend that you save the ralvelia logs for at least 12 months.<br>" & _
                                    "You are about to set the ralvelia logs to expire after only " & monthsToKeepValue & " month" & mvalue & ".<br><br>"
        Else
            Return True
        End If
        btnSave.Visible = False
        Return False
    End Function

    ''' <summary>
    ''' Confirming skips confirmed, so a short retention period is accepted. It still validates
    ''' first. On success, SavedMessage replaces the text SaveToXML set.
    ''' </summary>
    Private Sub btnConfirm_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnConfirm.Click
        ErrorText = ""
        pnlMain.Visible = True
        pnlConfirmations.Visible = False
        btnSave.Visible = True
        If ValidateForm("Edit") Then Exit Sub
        save()
        If ErrorText = "" Then
            ResultSuccess = Utility.WebSiteConstants.SavedMessage
        End If
    End Sub
    ''' <summary>
    ''' Returns True when a field is missing, so callers exit on True. All missing fields are listed
    ''' in one message. A password is required only if none is stored yet. The problem address and
    ''' server are required only when "true" is selected.
    ''' </summary>
    Private Function ValidateForm(ByVal sAction As String) As Boolean
        Dim sb As New System.Text.StringBuilder
        Dim bError As Boolean = False

        sb.Append("Please correct the following field(s):<br>")
        If txtAdminUsername.Text = "" Then
            bError = True
            sb.Append("Global Admin Username<br>")
        End If
        If txtAdminPassword.Text = "" AndAlso RalveLia.Config.AppConfigFile.Settings.RalveLiaPassword = "" Then
            bError = True
            sb.Append("Global Admin Password<br>")
        End If
        If rbSendProblems.SelectedValue = "true" Then
            If txtProblemsEmailAddress.Text = "" Then
                bError = True
                sb.Append("Problems email address for errors<br>")
            End If
            If txtProblemsMailServer.Text = "" Then
                bError = True
                sb.Append("Problems mail server<br>")
            End If
        End If
        If bError Then
            ErrorText = sb.ToString
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The order matters: confirmed may stop here to ask about short retention before any
    ''' validation or saving happens.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ErrorText = ""
        If Not confirmed() Then
            Exit Sub
        End If
        If ValidateForm("Edit") Then Exit Sub
        save()
        pnlMain.Visible = True
        pnlConfirmations.Visible = False
    End Sub

    ''' <summary>
    ''' Cancelling restores the main form without saving. The posted values stay in the controls for
    ''' editing.
    ''' </summary>
    Private Sub btnConfirmNo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnConfirmNo.Click
        pnlMain.Visible = True
        pnlConfirmations.Visible = False
        btnSave.Visible = True
    End Sub
End Class
End Namespace
