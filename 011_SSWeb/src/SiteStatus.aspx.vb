' An ASP.NET page that shows the processing state of one site, chosen by the SiteID query-string
' value, and lets an administrator change that state or open related pages. Every request calls
' SetStatus, which reads the current action, the error list and a site_status row from the site's
' service server, then calls Refresh to set the status label and which action buttons show. On the
' first request, and when the Refresh button is clicked, the page index and sort order kept in
' ViewState are reset and OnGoClick runs. OnGoClick first brings the stored settings up to date
' with the remote service for sites that are moving, re-importing or re-processing, then binds the
' paged, sortable import-history grid.
#Region " Imports "

Imports System.Drawing
Imports System.Web.UI.WebControls
Imports RalveLia.Config
Imports RalveLia.Config.Remoting.Interfaces, RalveLia.Config.Remoting.POCO

#End Region

Namespace SSWeb
Public Class frmSiteStatus
    Inherits CustomPage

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

#Region " Properties "

    ''' <summary>
    ''' Kept in ViewState so the grid page survives postbacks. Before it is first set, ViewState
    ''' returns Nothing, which converts to 0.
    ''' </summary>
    Private Property CurrentPage() As Integer
        Get
            Return ViewState("___PageNum")
        End Get
        Set(ByVal Value As Integer)
            ViewState("___PageNum") = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds a DataGrid sort expression, optionally ending in " desc". OnGoClick appends it
    ''' directly to the ORDER BY clause, and an empty value means the default filename-descending
    ''' order.
    ''' </summary>
    Private Property SortString() As String
        Get
            Return ViewState("___SortName")
        End Get
        Set(ByVal Value As String)
            ViewState("___SortName") = Value
        End Set
    End Property

#End Region

#Region " Constants "

    ''' <summary>
    ''' Shown on the first request and after a Refresh click, when the page state is reset.
    ''' </summary>
    Const TipText_Default As String = "Below is a listing of the log files processed for this site, including the log file name, the time stamp for that log file, and the number of rows processed. There are also various administrative tasks that can be performed for the site.  Please ensure that you have read and understand the help before using this page."

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Load runs before any postback click handler, so messages set by those handlers after the
    ''' reset below still reach the rendered page.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Title = "Site Information"

        SetStatus()

        ' Refresh repeats this check because it shows btnMove2 again for running or paused sites.
        If Licensing.Functionality = FunctionalityKeyType.Professional Then
            btnSendReports.Visible = False
            btnMove2.Visible = False
        End If

        BuildAdminMenu(WinXpMenu, Me)

        Dim m_Site As ConfigSite
        ' The site is loaded only for its name. CType throws if SiteID is missing or not numeric.
        m_Site = ConfigSite.GetOne(CType(Request.QueryString("SiteID"), Integer))

        DomainTitle = m_Site.Name
        ResultSuccess = ""
        ErrorText = ""

        m_Site = Nothing

        ' The dropdown item order (Running=0, Paused=1, Disabled=2) is what OnGoClick relies on
        ' when it sets SelectedIndex.
        If Not IsPostBack Then
            'Set the update status drop down
            NewStatusDropDown.Items.Clear()
            NewStatusDropDown.Items.Add("Running")
            NewStatusDropDown.Items.Add("Paused")
            NewStatusDropDown.Items.Add("Disabled")
            NewStatusDropDown.Items(0).Selected = True

            CurrentPage = 0
            SortString = ""
            TipText = TipText_Default
            OnGoClick()
        End If
    End Sub

    Private Sub PageChanged(ByVal sender As Object, ByVal e As DataGridPageChangedEventArgs) Handles dgResults.PageIndexChanged
        ' Both this handler and dgResults_PageIndexChanged are wired to PageIndexChanged and do
        ' the same work.
        CurrentPage = e.NewPageIndex
        OnGoClick()
    End Sub

    ''' <summary>
    ''' The page size is fixed at 15, so paging is always enabled. Each query failure is handled
    ''' separately: the first two fall back to default text, and a missing or unreachable
    ''' site_status row stops the method before Refresh runs.
    ''' </summary>
    Private Sub SetStatus()
        Dim strSQL As String
        Dim serverIP As String = ""
        Dim dtResult As DataTable
        Dim pg As Integer = 15

        If pg = 0 Then
            dgResults.AllowPaging = False
        Else
            dgResults.AllowPaging = True
            dgResults.PageSize = pg
        End If

        'get service server ip
        Try
            ' Without a server IP none of the queries can run, so the method returns and Refresh
            ' is not called.
            serverIP = GetServerIP(CType(Request.QueryString("SiteID"), Integer))
        Catch exp As Exception
            ErrorText = "Failed to get Server IP"
            Exit Sub
        End Try

        'get current site action
        Try
            ' The timeout is QueryTimeout minutes converted to milliseconds, e.g. 5 gives
            ' 5*60*1000 = 300000. SiteID is cast to Integer before concatenation, so only a number
            ' reaches the SQL text.
            dtResult = ServiceCommunication.ExecuteQuery(serverIP, "select * from site_current_action(" & CType(Request.QueryString("SiteID"), Integer) & ")", SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
            ' A missing row raises an exception, which is caught below; the empty text then
            ' becomes "Idle".
            CurrentAction.Text = dtResult.Rows(0).Item("currentAction").ToString
        Catch exp As Exception
            CurrentAction.Text = ""
        End Try
        If CurrentAction.Text.Length = 0 Then
            CurrentAction.Text = "Idle"
        End If

        'get error list
        Try
            dtResult = ServiceCommunication.ExecuteQuery(serverIP, "select * from ErrorList(" & CType(Request.QueryString("SiteID"), Integer) & ")", SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
            ' Line breaks in the error text become HTML breaks so each error shows as its own
            ' paragraph. Empty or failed results display as "Okay".
            ErrorList.Text = dtResult.Rows(0).Item("errors").ToString.Replace(ControlChars.CrLf, "<br><br>")
        Catch exp As Exception
            ErrorList.Text = ""
        End Try
        If ErrorList.Text.Length = 0 Then
            ErrorList.Text = "Okay"
        End If

        ' The row is only checked for existence; its contents are not read here.
        strSQL = "select * from site_status where siteid = " & CType(Request.QueryString("siteid"), Integer)

        'look for valid site in the service
        Try
            dtResult = ServiceCommunication.ExecuteQuery(serverIP, strSQL, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
            If dtResult.Rows.Count = 0 Then
                ErrorText = "The service could not be contacted to retrieve information about this site.  Please check your help documentation to resolve this issue."
                Exit Sub
            End If
        Catch exp As Exception
            ErrorText = "The service could not be contacted to retrieve information about this site.  Please check your help documentation to resolve this issue."
            Exit Sub
        End Try

        Refresh()

    End Sub

    ''' <summary>
    ''' Shown buttons are decided from the locally stored ConfigSiteSettings, not from the service
    ''' queries. Re-import, re-process and move are hidden first and then shown again only for
    ''' running or paused sites.
    ''' </summary>
    Protected Sub Refresh()
        Dim m_Site As ConfigSiteSettings
        m_Site = ConfigSiteSettings.GetOne(CType(Request.QueryString("siteid"), Integer))

        ' With no settings, all four action buttons are hidden, including Send Reports, which is
        ' otherwise left as set in Page_Load.
        If m_Site Is Nothing Then
            ErrorText = "An error occurred while loading the site settings."
            btnReImport.Visible = False
            btnReProcess.Visible = False
            btnMove2.Visible = False
            btnSendReports.Visible = False
            Exit Sub
        End If
        btnReImport.Visible = False
        btnReProcess.Visible = False
        btnMove2.Visible = False

        ' Any action not listed falls to Case Else and shows as Running. For example, a finished
        ' move stores an empty CurrentAction in OnGoClick, which ends up here.
        Select Case m_Site.CurrentAction.ToLower
            Case "moving"
                UpdateStatusButton.Enabled = False
                lblServiceStatus.Text = "Moving"
            Case "reimporting"
                UpdateStatusButton.Enabled = False
                lblServiceStatus.Text = "Re-Importing"
            Case "reprocessing"
                UpdateStatusButton.Enabled = False
                lblServiceStatus.Text = "Re-Processing Stats"
            Case "reprocessing2"
                UpdateStatusButton.Enabled = False
                lblServiceStatus.Text = "Re-Processing Stats"
            Case "paused"
                UpdateStatusButton.Enabled = True
                lblServiceStatus.Text = "Paused"
                btnReImport.Visible = True
                btnReProcess.Visible = True
                btnMove2.Visible = True
            Case "disabled"
                UpdateStatusButton.Enabled = True
                lblServiceStatus.Text = "Disabled"
            Case Else
                UpdateStatusButton.Enabled = True
                lblServiceStatus.Text = "Running"
                btnReImport.Visible = True
                btnReProcess.Visible = True
                btnMove2.Visible = True
        End Select

        ' Applied after the Select so it overrides the Running and Paused branches that showed
        ' btnMove2.
        If Licensing.Functionality = FunctionalityKeyType.Professional Then
            btnSendReports.Visible = False
            btnMove2.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Clicking the same column toggles the order. For example, SortString "filename" with
    ''' expression "filename" becomes "filename desc". A further click no longer matches exactly, so
    ''' it goes back to "filename". A different column always starts ascending.
    ''' </summary>
    Sub SortEventHandler(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs)
        If SortString = e.SortExpression AndAlso Not SortString.EndsWith(" desc") Then
            SortString = SortString & " desc"
        Else
            SortString = e.SortExpression
        End If
        OnGoClick()
    End Sub

    ''' <summary>
    ''' Exceptions from the lookups are not caught here; both callers catch them and show "Failed to
    ''' get Server IP".
    ''' </summary>
    Private Function GetServerIP(ByVal SiteID As Integer) As String
        Dim m_Server As ConfigServer
        m_Server = ConfigSite.GetOne(SiteID).GetServer()
        Dim ip As String = m_Server.IP

        Return ip
    End Function

    ''' <summary>
    ''' Order matters. Remote state is reconciled and saved first, Refresh then sets buttons from
    ''' the updated settings, and only after that is the history grid queried and bound.
    ''' </summary>
    Private Sub OnGoClick()
        Dim iRowCount As Integer
        Dim strSQL As String
        Dim serverIP As String = ""
        Dim dtResult As DataTable
        Dim pg As Integer = 15

        iRowCount = 0
        If pg = 0 Then
            dgResults.AllowPaging = False
        Else
            ' The page index must be set before DataBind, or the grid would render the wrong page.
            dgResults.CurrentPageIndex = CurrentPage
            dgResults.AllowPaging = True
            dgResults.PageSize = pg
        End If

        Dim m_siteSettings As ConfigSiteSettings = ConfigSiteSettings.GetOne(CType(Request.QueryString("SiteID"), Integer))
        If m_siteSettings Is Nothing Then
            ' Refresh shows the settings error and hides the action buttons.
            Refresh()
            Exit Sub
        End If

        'if site status was moving
        If m_siteSettings.CurrentAction.ToLower = "moving" Then
            ' While a move is in progress, the remote service on the site's current server reports
            ' its progress.
            Dim m_remoteSite As ConfigSite = ConfigSite.GetOne(m_siteSettings.SiteID)
            Dim m_server As ConfigServer = ConfigServer.GetOne(m_siteSettings.ServerID)

            Dim o As ISiteList
            ' Activator.GetObject only builds a remoting proxy on TCP port 50003. The connection
            ' happens at the QueryStatusForSite call, and any failure there is caught and logged
            ' below.
            o = CType(Activator.GetObject( _
                GetType(ISiteList), _
               String.Format("tcp://{0}:50003/SiteList", m_server.IP)), _
                ISiteList)
            Try
                Dim results As QueryStatusReturn = o.QueryStatusForSite(m_server.ServiceKey, m_siteSettings.SiteID)
                ' A reply for a different site is ignored, leaving the stored settings unchanged.
                If results.SiteID = m_siteSettings.SiteID Then
                    SSWeb.Utility.Log.Trace("Site " & m_siteSettings.DomainName & " is moving.  Remote status is " & results.Status & ":" & results.MoveStatus, "Move.log", 1, "", -1)
                    ' An empty remote status means the move has finished. The Move* values become
                    ' the live server, log path and Smarter log path, and the Move* fields are
                    ' cleared. The ConfigSite record is then pointed at the new server and the
                    ' service is told to reload that site.
                    If results.Status = "" Then
                        m_siteSettings.MoveStatus = results.MoveStatus
                        m_siteSettings.CurrentAction = results.Status
                        m_siteSettings.MoveDestIP = ""
                        m_siteSettings.ServerID = m_siteSettings.MoveServerID
                        m_siteSettings.MoveServerID = 0
                        m_siteSettings.SmarterLogPath = m_siteSettings.MoveSmarterLogPath
                        m_siteSettings.MoveSmarterLogPath = ""
                        m_siteSettings.LogFilePath = m_siteSettings.MoveLogFilePath
                        m_siteSettings.MoveLogFilePath = ""
                        m_siteSettings.Save()

                        m_remoteSite.ServerID = m_siteSettings.ServerID
                        m_remoteSite.Save()
                        ServiceCommunication.updateOneSite(m_remoteSite.ID)

                        ErrorText = "This site just finished the move process, so it may take up to 30 minutes for the site to show up in the list"
                    Else
                        ' The move is still running, so only the status and move progress are
                        ' copied.
                        m_siteSettings.CurrentAction = results.Status
                        m_siteSettings.MoveStatus = results.MoveStatus
                        m_siteSettings.Save()
                    End If
                End If
            Catch ex As Exception
                SSWeb.Utility.Log.Trace(ex)
            End Try
        ElseIf m_siteSettings.CurrentAction.ToLower = "reimporting" Or m_siteSettings.CurrentAction.ToLower = "reprocessing" Or m_siteSettings.CurrentAction.ToLower = "reprocessing2" Then
            ' For re-import and re-process, only the remote CurrentAction is copied back. Once it
            ' reports an empty or other status, Refresh re-enables the status button.
            Dim m_remoteSite As ConfigSite = ConfigSite.GetOne(m_siteSettings.SiteID)
            Dim m_server As ConfigServer = ConfigServer.GetOne(m_siteSettings.ServerID)

            Dim o As ISiteList
            o = CType(Activator.GetObject( _
                GetType(ISiteList), _
               String.Format("tcp://{0}:50003/SiteList", m_server.IP)), _
                ISiteList)
            Try
                Dim results As QueryStatusReturn = o.QueryStatusForSite(m_server.ServiceKey, m_siteSettings.SiteID)
                If results.SiteID = m_siteSettings.SiteID Then

                    m_siteSettings.CurrentAction = results.Status
                    m_siteSettings.Save()
                End If
            Catch ex As Exception
                SSWeb.Utility.Log.Trace(ex)
            End Try
        ElseIf m_siteSettings.CurrentAction.ToLower = "disabled" Then
            ' Preselects the dropdown item that matches the stored state.
            NewStatusDropDown.SelectedIndex = 2
        ElseIf m_siteSettings.CurrentAction.ToLower = "paused" Then
            NewStatusDropDown.SelectedIndex = 1
        Else
            NewStatusDropDown.SelectedIndex = 0
        End If

        ' Called after any save above, so the label and buttons reflect the reconciled action.
        Refresh()

        'get service server ip
        serverIP = ""
        Try
            serverIP = GetServerIP(CType(Request.QueryString("SiteID"), Integer))
        Catch exp As Exception
            ErrorText = "Failed to get Server IP"
            Exit Sub
        End Try

        ' The default order puts the highest file name first.
        strSQL = "select * from site_import_history(" & CType(Request.QueryString("SiteID"), Integer) & ") order by filename desc"
        If (SortString <> "") Then
            strSQL = "select * from site_import_history(" & CType(Request.QueryString("SiteID"), Integer) & ") order by " & SortString
        End If

        Try
            dtResult = ServiceCommunication.ExecuteQuery(serverIP, strSQL, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
        Catch exp As Exception
            ErrorText = "The service could not be contacted to retrieve information about this site.  Please check your help documentation to resolve this issue."
            Exit Sub
        End Try
        iRowCount = dtResult.Rows.Count
        ' An empty result gets one blank row so the grid still renders, while the footer reports 0
        ' rows.
        If dtResult.Rows.Count = 0 Then
            dtResult.Rows.Add(dtResult.NewRow)
            iRowCount = 0
        End If

        dgResults.DataSource = dtResult
        ' The footer shows the full row count, not the count on the current page.
        dgResults.Columns(0).FooterText = CType(iRowCount, String) & " row(s)"
        dgResults.DataBind()

        'change color of bad rows
        Dim irow As DataGridItem
        ' A row is flagged when cell 3 exceeds 30% of cells 2 and 3 combined. For example, 60 and
        ' 40 give 4000/101 ≈ 39.6, so it is highlighted. The +1 avoids division by zero when both
        ' are 0. Cells that do not parse as integers, such as those of the placeholder blank row,
        ' throw and are skipped by the empty Catch.
        For Each irow In dgResults.Items
            Try
                If CDbl(100L * Integer.Parse(irow.Cells(3).Text) / (Integer.Parse(irow.Cells(2).Text) + Integer.Parse(irow.Cells(3).Text) + 1)) > 30 Then
                    irow.Cells(3).BackColor = Color.Red
                    irow.Cells(3).ForeColor = Color.White
                    ErrorText = "One or more of your log files has exceeded the threshold for bad rows.  These log files have been highlighted in red below.  You may need to page through the history to find the log file(s) with problems.  Please refer to the help to determine how to solve this problem."
                End If
            Catch exp As Exception
            End Try

        Next irow
    End Sub

    ''' <summary>
    ''' Dispatches grid command buttons by name, without regard to case. Each command passes its
    ''' argument on as the SiteID of the target page.
    ''' </summary>
    Sub btn_Click(ByVal sender As Object, ByVal e As CommandEventArgs)
        Select Case e.CommandName.ToLower
            Case "edit"
                Response.Redirect("frmAddEditSite.aspx?SiteID=" & e.CommandArgument)
            Case "status"
                Response.Redirect("frmSiteStatus.aspx?SiteID=" & e.CommandArgument)
            Case "delete"
                Response.Redirect("frmDeleteSite.aspx?SiteID=" & e.CommandArgument)
            Case Else
                ErrorText = "Invalid command name: " & e.CommandName
        End Select
    End Sub

    Private Sub lstRows_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Resets to the first page, since the old index may not exist after the change.
        CurrentPage = 0
        OnGoClick()
    End Sub

    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        OnGoClick()
    End Sub

    Private Sub btnSendReports_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendReports.Click
        Dim SiteID As Integer
        Dim Result As Boolean = False
        Try
            'Load the site values
            SiteID = CType(Request.QueryString("SiteID"), Integer)
            ' A False result and an exception are reported with different messages.
            Result = ProcessEmailReports.checkReportsSite(SiteID)
            If Not Result Then
                ErrorText = "An error occurred while processing email reports for this site."
            Else
                ResultSuccess = "Email reports have processed."
            End If
        Catch ex As Exception
            ErrorText = "Email request failed.  Please contact support."
        End Try
    End Sub

    Private Sub btnReImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReImport.Click
        ' Passes the raw SiteID query-string value on to the re-import page.
        Response.Redirect("frmReimportSite.aspx?SiteID=" & Request.QueryString("SiteID"))
    End Sub

    Private Sub btnReProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReProcess.Click
        Response.Redirect("frmReprocessSite.aspx?SiteID=" & Request.QueryString("SiteID"))
    End Sub

    Private Sub btnMove2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMove2.Click
        Response.Redirect("frmMoveSite.aspx?SiteID=" & Request.QueryString("SiteID"))
    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("frmSiteManagement.aspx")
    End Sub

    Private Sub UpdateStatusButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdateStatusButton.Click
        ' An empty selection does nothing.
        Select Case NewStatusDropDown.SelectedItem.Text
            Case ""
            Case "Running"
                RunSite()
            Case "Paused"
                PauseSite()
            Case "Disabled"
                DisableSite()
        End Select
    End Sub

    Private Sub DisableSite()
        Try
            ' The exception message is shown directly. SetStatus runs whether or not the change
            ' succeeded, so the display reflects the actual state.
            ConfigSite.Disable(CType(Request.QueryString("siteid"), Integer))
        Catch ex As Exception
            ErrorText = ex.Message
        End Try
        SetStatus()
    End Sub

    Private Sub PauseSite()
        Try
            ' Same pattern as DisableSite: report the exception message, then reload the status.
            ConfigSite.Pause(CType(Request.QueryString("siteid"), Integer))
        Catch ex As Exception
            ErrorText = ex.Message
        End Try
        SetStatus()
    End Sub

    Private Sub RunSite()
        Try
            ' Same pattern as DisableSite: report the exception message, then reload the status.
            ConfigSite.Run(CType(Request.QueryString("siteid"), Integer))
        Catch ex As Exception
            ErrorText = ex.Message
        End Try
        SetStatus()
    End Sub

    ''' <summary>
    ''' Repeats the first-request initialisation from Page_Load, returning to page one with the
    ''' default sort and tip text.
    ''' </summary>
    Private Sub RefreshButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefreshButton.Click
        'Set the update status drop down
        NewStatusDropDown.Items.Clear()
        NewStatusDropDown.Items.Add("Running")
        NewStatusDropDown.Items.Add("Paused")
        NewStatusDropDown.Items.Add("Disabled")
        NewStatusDropDown.Items(0).Selected = True

        CurrentPage = 0
        SortString = ""
        TipText = TipText_Default
        OnGoClick()
    End Sub

    Private Sub dgResults_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgResults.PageIndexChanged
        ' Duplicates PageChanged, which handles the same event.
        CurrentPage = e.NewPageIndex
        OnGoClick()
    End Sub

#End Region

End Class
End Namespace
