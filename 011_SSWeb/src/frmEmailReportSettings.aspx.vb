' Admin page for viewing and editing the email report settings held in
' RalveLia.Config.AppConfigFile.Settings. Page_Load redirects non-Enterprise licenses away, builds
' the admin menu, and fills the controls through loadInfo on the first request only. loadInfo
' builds the max-rows choices from a comma-separated option string, then selects each stored value
' through helpers that either add an unknown value or fall back to the first entry. btnSave_Click
' runs Save, which copies the controls back into the settings object and reassigns it, then shows
' the saved message only if no error text was set.
Option Strict On
Option Explicit On 

Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace SSWeb
Public Class frmEmailReportSettings
    Inherits CustomPage

    Const TipText_Default As String = "Changing the email reports settings will help you control the load on your server.  Email reports start to process at regular intervals, and by modifying these settings, you can manage how the process works.  Please be sure you have read the help and understand these settings before overriding them."

#Region "Web Form Designer Generated Code"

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
        Me.Title = "Email Report Settings"
        Me.DomainTitle = "Administration Area"

        ' Response.Redirect with a URL alone ends the response, so the rest of the load does not
        ' run for other license levels.
        If Licensing.Functionality <> FunctionalityKeyType.Enterprise Then
            Response.Redirect("frmSiteManagement.aspx")
        End If

        MENU_Functions.BuildAdminMenu(WinXpMenu, Me)

        ' Loading only on the first request keeps the user's postback selections from being
        ' overwritten, and keeps lstMaxRows from getting its items added a second time.
        If IsPostBack = False Then
            TipText = TipText_Default

            loadInfo()
        End If

    End Sub

    Private Sub loadInfo()
        btnSave.Visible = True
        Try
            Dim config As RalveLia.Config.ConfigSettings = RalveLia.Config.AppConfigFile.Settings
            ' Val reads the leading number of each entry, so "10, 0,50" yields items 10 and 50.
            ' The raw "0" entry is skipped.
            Dim rowLst() As String = config.RowOptionsList.Split(",".ToCharArray)
            Dim row As String
            For Each row In rowLst
                Dim item As New ListItem
                If row <> "0" Then
                    item.Text = CStr(Val(row))
                    item.Value = CStr(Val(row))
                    lstMaxRows.Items.Add(item)
                End If
            Next

            'Load settings
            SelectValue(lstSendInterval, CStr(config.EmailReportsSendInterval))
            SelectValue(lstSleepTime, CStr(config.EmailReportsSleepTime))
            ' CStr of a Boolean gives "True" or "False", and item matching is case-sensitive, so
            ' the value is lowercased before the lookup.
            SelectValue(rblSendErrors, LCase(CStr(config.EmailReportsSendErrorEmails)))
            SelectValue(rblSendOverTime, LCase(CStr(config.EmailReportsSendOverTimeEmail)))
            ' Unlike the other settings, an unknown max-rows value is not added to the list. The
            ' first option is selected instead.
            SelectValueMaxRows(lstMaxRows, CStr(config.EmailReportsMaxRowsToReturn))
            txtDefaultSMTPServer.Text = config.DefaultSMTPServer
            txtFromEmailAddress.Text = config.FromEmailAddress
        Catch ex As Exception
            ' Any failure leaves the controls only partly filled, and shows a general message.
            ErrorText = "An error occurred while loading the settings."
        End Try
    End Sub

    Private Sub Save()
        Try
            SaveToXML()
        Catch ex As Exception
            ErrorText = "An error occurred while saving the settings."
        End Try
    End Sub

    Private Sub SaveToXML()
        Try
            Dim config As RalveLia.Config.ConfigSettings = RalveLia.Config.AppConfigFile.Settings

            config.DefaultSMTPServer = Me.txtDefaultSMTPServer.Text
            ' An error while reading or converting a control lands in the outer handler and shows
            ' the loading message. Only a failure of the assignment below shows the saving
            ' message.
            config.EmailReportsSendInterval = CInt(Me.lstSendInterval.SelectedItem.Value)
            config.FromEmailAddress = Me.txtFromEmailAddress.Text
            config.EmailReportsSleepTime = CInt(Me.lstSleepTime.SelectedItem.Value)
            config.EmailReportsMaxRowsToReturn = CInt(Me.lstMaxRows.SelectedItem.Value)
            config.EmailReportsSendErrorEmails = CBool(Me.rblSendErrors.SelectedItem.Value)
            config.EmailReportsSendOverTimeEmail = CBool(Me.rblSendOverTime.SelectedItem.Value)

            Try
                ' The edited object is handed back through the Settings setter so the changes take
                ' effect.
                RalveLia.Config.AppConfigFile.Settings = config
            Catch ex As Exception
                ErrorText = "An error occurred while saving the settings."
            End Try

        Catch ex As Exception
            ErrorText = "An error occurred while loading the settings."
        End Try

    End Sub


#Region "Set Selected Value"
    ''' <summary>
    ''' Every non-matching item is cleared so only one stays selected. If the stored value, say "7",
    ''' is missing, it is added and selected so that saving again keeps it.
    ''' </summary>
    Private Sub SelectValue(ByVal lst As DropDownList, ByVal value As String)
        Dim exists As Boolean = False
        Dim item As ListItem
        For Each item In lst.Items
            If item.Value = value Then
                item.Selected = True
                exists = True
            Else
                item.Selected = False
            End If
        Next
        If exists = False Then
            item = New ListItem(value, value)
            item.Selected = True
            lst.Items.Add(item)
        End If
    End Sub

    Private Sub SelectValueMaxRows(ByVal lst As DropDownList, ByVal value As String)
        Dim exists As Boolean = False
        Dim item As ListItem
        For Each item In lst.Items
            If item.Value = value Then
                item.Selected = True
                exists = True
            Else
                item.Selected = False
            End If
        Next
        If exists = False Then
            lst.SelectedIndex = 0
        End If
    End Sub

    Private Sub SelectValue(ByVal lst As RadioButtonList, ByVal value As String)
        Dim exists As Boolean = False
        Dim item As ListItem
        For Each item In lst.Items
            If item.Value = value Then
                item.Selected = True
                exists = True
            Else
                item.Selected = False
            End If
        Next
        If exists = False Then
            item = New ListItem(value, value)
            item.Selected = True
            lst.Items.Add(item)
        End If
    End Sub
#End Region

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Save()
        ' An empty ErrorText means neither Save nor SaveToXML recorded a failure during this
        ' click.
        If ErrorText = "" Then
            Me.ResultSuccess = SSWeb.Utility.WebSiteConstants.SavedMessage
        End If
    End Sub
End Class
End Namespace
