Option Strict Off
Option Explicit On
Imports EvbeDex.Licensing
Imports RalveLia.Config
Imports ALSARO.WebControls.Navigation

Namespace SSWeb

Partial Public Class frmExportMyLogs
    Inherits CustomPage


    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub
    Public Property Ticket() As String
        Get
            Return CType(Session("ExportTicket"), String)
        End Get
        Set(ByVal Value As String)
            Session("ExportTicket") = Value
        End Set
    End Property
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Set page defaults
        TipText = "This page will allow you to export your processed log files.  The resulting file will be compressed and contain daily logs of the date range you specify.  Note that this page may take a very long time to process depending on the amount of data in your site. You are limited to selecting no more than 31 days per export. When you are done, you will have the opportunity to download your file."
        Me.Title = "Export Logs"
        BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)

        ' The checks below run only on the first request. Any failure in them is swallowed,
        ' including a saved log format that matches no LogType item, so the page still renders and
        ' LogType keeps its default selection.
        If Not IsPostBack Then
            Try
                Dim cfgSite As RalveLia.Config.ConfigSite = ConfigSite.GetOne(CInt([Global].CurrentUser.siteID))
                Dim settings As RalveLia.Config.ConfigSiteSettings = cfgSite.GetSiteSettings
                ' Both the physical export path and its public URL are needed: the URL is later
                ' joined with the generated file name to make the download link.
                If settings.LogFileExportPathURL = "" Or settings.LogFileExportPath = "" Then
                    ErrorText = "A log file export path and URL must be set for this site.  Please contact your stats administrator."
                End If
                LogType.Items.FindByValue(settings.LogFileFormat).Selected = True
            Catch
            End Try
            FileSavedLabel.Text = ""
        Else
            'nothing
        End If

        ' Ticket lives in session state, so it carries across postbacks and return visits in the
        ' same session. A non-empty value means an export was started and not yet finished or
        ' cancelled. Nothing and "" both mean no export is running.
        If Not Ticket Is Nothing Then
            If Not Ticket = "" Then
                'this page came from an active export
                RefreshPanel.Visible = True
                btnGo.Enabled = False
                calStartDate.Enabled = False
                calEndDate.Enabled = False
                btnCancel.Visible = True
                ' With a pending ticket, every load polls the service, so refreshing the page is
                ' what moves the status display forward.
                CheckStatus()
            Else
                btnGo.Enabled = True
                calStartDate.Enabled = True
                calEndDate.Enabled = True
                RefreshPanel.Visible = False
                btnCancel.Visible = False
            End If
        Else
            btnGo.Enabled = True
            calStartDate.Enabled = True
            calEndDate.Enabled = True
            RefreshPanel.Visible = False
            btnCancel.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Polls the export started by btnGo_Click using the session Ticket. It reads the first result
    ''' row's Status, Done and File columns, so an empty result raises and ends in the catch below.
    ''' </summary>
    Public Sub CheckStatus()
        Try
            btnGo.Enabled = False
            calStartDate.Enabled = False
            calEndDate.Enabled = False

            Dim cfgSite As RalveLia.Config.ConfigSite = ConfigSite.GetOne(CInt([Global].CurrentUser.siteID))
            Dim ds As DataTable
            Dim strQuery As String

            ' The ticket is inserted into the query text as a quoted string argument.
            strQuery = String.Format("select * from export_log_check('{0}')", Ticket)
            ' The configured timeout is multiplied by 60 * 1000 before it is passed, so a
            ' QueryTimeout of 5 becomes 300000.
            ds = ServiceCommunication.ExecuteQuery(cfgSite.GetServer.IP, strQuery, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
            FileSavedLabel.Text = "<table align=center class=datatable border=0 cellpadding=4 cellspacing=0><tr><th class=datatable>" & ds.Rows(0).Item("Status") & " - Please wait...</th></tr><tr><td align=center>This page will refresh itself every 10 seconds.</td></tr></table>"

            ' Once the export reports Done, clearing Ticket makes the next Page_Load take the idle
            ' branch and re-enable the form.
            If ds.Rows(0).Item("Done") = True Then
                btnGo.Enabled = True
                calStartDate.Enabled = True
                calEndDate.Enabled = True
                btnCancel.Visible = False
                'done done
                Ticket = ""
                RefreshPanel.Visible = False
                Dim path As String = ""
                ' A Status beginning with "Error:" is shown alone, with no download link.
                If ds.Rows(0).Item("Status").StartsWith("Error:") Then
                    FileSavedLabel.Text = "<table align=center class=datatable border=0 cellpadding=4 cellspacing=0><tr><th class=datatable>" & ds.Rows(0).Item("Status") & "</th></tr></table>"
                Else
                    path = cfgSite.GetSiteSettings.LogFileExportPathURL
                    If Not path.EndsWith("/") And Not path.EndsWith("\") Then
                        path = path & "/"
                    End If
                    ' When File is null, the link points at the export folder URL itself.
                    If Not IsDBNull(ds.Rows(0).Item("File")) Then
                        path = path & ds.Rows(0).Item("File")
                    Else
                        'For some reason file wasn't generated?
                    End If

                    FileSavedLabel.Text = "<table align=center class=datatable border=0 cellpadding=4 cellspacing=0><tr><th class=datatable>" & ds.Rows(0).Item("Status") & " - You may download your file below.</th></tr><tr><td align=center><a class=datagridLink href=""" & path & """>" & path & "</a></td></tr></table>"
                End If
            End If
        Catch ex As Exception
            ' Any failure lands here, including an unreachable server or a result with no rows.
            ' Ticket is left unchanged, so the next load polls again.
            ErrorText = "The statistics service is down at this time.  In the meantime you may use any of the functions in the Config area.  Please contact support for assistance."
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same status poll that Page_Load runs when a ticket is pending.
    ''' </summary>
    Private Sub RefreshPanel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        CheckStatus()
    End Sub

    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        ErrorText = ""
        ' Both dates are validated before any service call. The function exits on the first
        ' failure, so only one message is shown.
        If Not IsDate(calStartDate.DateValue) Then
            ErrorText = "You cannot export logs without valid start and end dates."
            Exit Sub
        End If
        If Not IsDate(calEndDate.DateValue) Then
            ErrorText = "You cannot export logs without valid start and end dates."
            Exit Sub
        End If
        'get total range
        Dim start, stop_Renamed As DateTime
        Dim iDays As Integer
        start = CDate(calStartDate.DateValue)
        stop_Renamed = CDate(calEndDate.DateValue)
        ' DateDiff counts day boundaries crossed. Jan 1 to Feb 1 gives 31 and is accepted, while
        ' Jan 1 to Feb 2 gives 32 and is rejected.
        iDays = DateDiff(DateInterval.Day, start, stop_Renamed)
        ' The limit is checked in both directions, so a reversed range within 31 days passes this
        ' check and is sent to the service as entered.
        If iDays > 31 Or iDays < -31 Then
            ErrorText = "You may only choose to export a maximum of 31 days of log files. Please select a proper date range."
            Exit Sub
        End If

        Try
            Dim cfgSite As RalveLia.Config.ConfigSite = ConfigSite.GetOne(CInt([Global].CurrentUser.siteID))
            Dim settings As RalveLia.Config.ConfigSiteSettings = cfgSite.GetSiteSettings
            ' The settings are checked again here because the first-load check only shows a
            ' message and does not block the button.
            If settings.LogFileExportPathURL = "" Or settings.LogFileExportPath = "" Then
                ErrorText = "A log file export path and URL must be set for this site.  Please contact your stats administrator."
                Exit Sub
            End If

            Dim sds As DataTable
            Dim strQuery As String

            ' The arguments are the site ID, the start and end dates formatted by DateTimeHelper,
            ' and the selected LogType value. LogType.SelectedItem must not be Nothing, or the
            ' catch reports the service as down.
            strQuery = String.Format("select * from export_log({0}, '{1}', '{2}', '{3}')", cfgSite.ID, EvbeDex.Common.DateTimeHelper.ToString(CDate(calStartDate.DateValue)), EvbeDex.Common.DateTimeHelper.ToString(CDate(calEndDate.DateValue)), LogType.SelectedItem.Value)

            sds = ServiceCommunication.ExecuteQuery(cfgSite.GetServer.IP, strQuery, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)

            ' The returned ticket is the only handle to the running export. Storing it in session
            ' is what makes later loads call CheckStatus.
            Ticket = CStr(sds.Rows(0).Item("Ticket"))

            FileSavedLabel.Text = "<table align=center class=datatable border=0 cellpadding=4 cellspacing=0><tr><th class=datatable>Starting Process - Please wait...</th></tr><tr><td align=center>This page will refresh itself every 10 seconds.</td></tr></table>"
            RefreshPanel.Visible = True
            btnGo.Enabled = False
            calStartDate.Enabled = False
            calEndDate.Enabled = False
            ' The form is locked while the export runs. This handler also disables LogType.
            LogType.Enabled = False

        Catch ex As Exception
            ErrorText = "The statistics service is down at this time.  In the meantime you may use any of the functions in the Config area.  Please contact support for assistance."
        End Try

    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Dim cfgSite As RalveLia.Config.ConfigSite = ConfigSite.GetOne(CInt([Global].CurrentUser.siteID))
        Dim ds As DataTable
        Dim strQuery As String

        ' The abort targets whatever ticket is in session. The abort query is built before the
        ' try, and the site lookup is outside it.
        strQuery = String.Format("select * from export_log_abort('{0}')", Ticket)

        Try
            ds = ServiceCommunication.ExecuteQuery(cfgSite.GetServer.IP, strQuery, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
        Catch ex As Exception
            ErrorText = "The statistics service is down at this time.  In the meantime you may use any of the functions in the Config area.  Please contact support for assistance."
            ' When the abort call fails, the function returns before clearing Ticket, so the page
            ' still treats the export as active.
            Exit Sub
        End Try
        'clean up
        ErrorText = ""
        btnGo.Enabled = True
        calStartDate.Enabled = True
        calEndDate.Enabled = True
        ' Clearing Ticket returns the page to its idle state on the next load. Nothing from the
        ' abort result is inspected.
        Ticket = ""
        RefreshPanel.Visible = False
        FileSavedLabel.Text = ""
    End Sub
End Class

End Namespace
