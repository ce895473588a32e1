' Loads and saves site-wide settings for the current user's site. On first load the stored
' accuracy threshold is mapped to one of five radio buttons, and the SMTP server and sender
' address fields are filled in. On save, the email fields are validated and the user must own the
' site; then the chosen threshold and, under an Enterprise license, the email fields are written
' and saved. Both handlers find the user through [Global].CurrentUser and load settings by that
' user's site ID. Results are reported through the base page's ErrorText and ResultSuccess.
Imports RalveLia.Config
Imports System.Math
Imports System.Web
Imports System.Configuration
Imports EvbeDex.Licensing
Namespace SSWeb
Public Class frmSiteSettings
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents RadioButton1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents Radiobutton3 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents Radiobutton5 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents Radiobutton7 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents Radiobutton9 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents txtSMTP As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label5 As System.Web.UI.WebControls.Label
    Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnlEntRow As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents pnlPriorityRow As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents pnlEntRow2 As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblAltMenu As System.Web.UI.WebControls.Label

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ' Helper for validation
    Private Function validateForm() As String
        ' Check for email address
        If Licensing.Functionality = FunctionalityKeyType.Enterprise Then
            ' The SMTP server and sender address must be filled in together. VB's And evaluates
            ' both sides, but here each side is only a text comparison.
            If txtSMTP.Text <> "" And txtEmail.Text = "" Then
                Me.ErrorText = "You must enter a valid email address to send from."
                Return "ERROR"
            End If
            If txtEmail.Text <> "" And txtSMTP.Text = "" Then
                Me.ErrorText = "You must enter a valid SMTP server to send the reports from"
                Return "ERROR"
            End If
            ' The address format is checked only when both fields are filled in, so leaving both
            ' empty passes and clears them on save.
            If txtEmail.Text <> "" And txtSMTP.Text <> "" Then
                If Gen_Functions.validateEmail(txtEmail.Text) = False Then
                    Me.ErrorText = "You must enter a valid email address to send from"
                    Return "ERROR"
                End If
            End If
            ' Outside an Enterprise license the function ends without a Return and yields Nothing,
            ' which does not match "ERROR" in btnSave_Click, so the save goes on.
            Return String.Empty
        End If
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Title = "Site Settings"

        'get userdata for current user
        Dim dsData As LoggedInUserInfo = [Global].CurrentUser
        Dim config As ConfigUser = ConfigUser.GetOne(CInt(dsData.siteID), dsData.userName, dsData.isAdmin)

        'Attach skin
        MENU_Functions.BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)

        'If a professional license, hide email fields
        If Licensing.Functionality = FunctionalityKeyType.Professional Then
            ' Hiding these rows fits the save handler, which writes the email fields only under an
            ' Enterprise license.
            pnlEntRow.Visible = False
            pnlEntRow2.Visible = False
        End If

        ' The controls are filled only on the first request, so on postback btnSave_Click reads
        ' the user's choices rather than the stored values.
        If Not Page.IsPostBack Then
            Me.TipText = "As site administrator you may set certain site-wide settings that will affect all users. For more information on how the settings affect your site, please refer to the help."
            ' Get site settings
            Dim settings As ConfigSiteSettings = ConfigSiteSettings.GetOne(CInt(dsData.siteID))
            ' Stored values are grouped into bands by their lower bound. For example, a stored 6
            ' passes >= 5 and selects Radiobutton5, and the next save writes 5. Anything below 3,
            ' including 0 or negative values, selects RadioButton1.
            If settings.AccuracyThreshold >= 9 Then
                Radiobutton9.Checked = True
            ElseIf settings.AccuracyThreshold >= 7 Then
                Radiobutton7.Checked = True
            ElseIf settings.AccuracyThreshold >= 5 Then
                Radiobutton5.Checked = True
            ElseIf settings.AccuracyThreshold >= 3 Then
                Radiobutton3.Checked = True
            Else
                RadioButton1.Checked = True
            End If
            ' Check for SMTP server and From Address
            If Not settings.SMTPServer Is Nothing Then
                txtSMTP.Text = settings.SMTPServer
                ' A sender address is shown only when an SMTP server is also stored.
                If Not settings.EmailReportFromAddress Is Nothing Then
                    txtEmail.Text = settings.EmailReportFromAddress
                End If
            End If
        End If

    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Clear error text
        Me.ErrorText = ""
        ' Did we validate the form?
        Select Case validateForm()
            ' Validation has already set ErrorText, so the handler only needs to stop.
            Case "ERROR"
                Exit Sub
        End Select
        'get userdata for current user
        Dim dsData As LoggedInUserInfo = [Global].CurrentUser
        Dim currentUser As ConfigUser = ConfigUser.GetOne(CInt(dsData.siteID), dsData.userName, dsData.isAdmin)
        ' Make sure we are saving for an administrator
        If currentUser.IsSiteOwner = False Then
            Exit Sub
        End If
        ' Now we can save
        Dim config As ConfigSiteSettings = ConfigSiteSettings.GetOne(CInt(dsData.siteID))
        ' Set values
        If Radiobutton9.Checked Then
            config.AccuracyThreshold = 9
        ElseIf Radiobutton7.Checked Then
            config.AccuracyThreshold = 7
        ElseIf Radiobutton5.Checked Then
            config.AccuracyThreshold = 5
        ElseIf Radiobutton3.Checked Then
            config.AccuracyThreshold = 3
        Else
            ' If no button is checked, the threshold is saved as 1, the same as RadioButton1.
            config.AccuracyThreshold = 1
        End If

        'If enterprise, save email fields
        If Licensing.Functionality = FunctionalityKeyType.Enterprise Then
            ' Empty text boxes are saved as empty strings, because validation accepts both fields
            ' blank.
            config.SMTPServer = txtSMTP.Text
            config.EmailReportFromAddress = txtEmail.Text
        End If
        ' Save setting in database
        Try
            config.Save()
        Catch ex As Exception
            ' When the save fails, ResultSuccess is never set, so only this error is shown.
            Me.ErrorText = "Error while saving site settings. Please contact supprt."
            Exit Sub
        End Try
        Me.ResultSuccess = Utility.WebSiteConstants.SavedMessage
        ' Clear error text
        Me.ErrorText = ""

    End Sub

End Class
End Namespace
