' Shows the sites on the single server named by the ServerID query value, with each site's current
' action as its status, and offers actions for that server. Page_Load sets the title from the
' server's name, hides email reports in Professional mode and calls PopulateSites on every
' request. PopulateSites runs two queries through ServiceCommunication against the server's IP.
' The first builds a map from site ID to current action, and the second returns the status rows,
' whose Status fields are filled from that map before binding. Page index, page size and sort
' direction are kept in ViewState or the row-count list, and the restart, re-import, re-process
' and back buttons use the same ServerID.
Imports System.Web.UI.WebControls
Imports RalveLia
Imports ALSARO.WebControls.Navigation
Imports EvbeDex.WebControls

Imports EvbeDex.Licensing

Namespace SSWeb

Public Class frmServerStatus
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents btnBack As System.Web.UI.WebControls.LinkButton
    Protected WithEvents dgResults As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnRestartService As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnRefresh As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnSendReports As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnReProcess As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnReImport As System.Web.UI.WebControls.LinkButton

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Constants"
    Private Const TipText_Default As String = "Below is a listing of sites on this particular server, including Site ID, the Site Name, and the Status of the site. For more information, refer to the help documentation."

    Private Const ErrorText_SiteInfo As String = "The statistics service for this server is down at this time."
    Private Const ErrorText_EmailReports As String = "Email reports failed to process for the server."
    Private Const ErrorText_RestartService As String = "Failed to restart service."

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim configServer As Config.ConfigServer

        Title = "Server Information"
        MENU_Functions.BuildAdminMenu(WinXpMenu, Me)
        ' CInt throws if ServerID is missing or not numeric. The loaded server is used here only
        ' for its name.
        configServer = Config.ConfigServer.GetOne(CInt(Request.QueryString("ServerID")))
        DomainTitle = configServer.Name
        configServer = Nothing


        If Functionality = FunctionalityKeyType.Professional Then
            btnSendReports.Visible = False
        End If

        If Not IsPostBack Then
            CurrentPage = 0
            TipText = TipText_Default
            ErrorText = ""
        End If


        ' This runs on post-backs too, before any event handler, so handlers that also call
        ' PopulateSites bind the grid a second time.
        PopulateSites()
    End Sub

    Private Sub PopulateSites()
        Dim row As DataRow
        Dim dtResultsEvents As DataTable
        Dim dtResultsCurrent As DataTable
        Dim iRows As Integer = 0
        Dim iTotalRows As Integer = 0
        Dim serverID As Integer
        Dim siteHashTable As Hashtable

        siteHashTable = New Hashtable

        serverID = CInt(Request.QueryString("ServerID"))

        ' A list value of 0 shows all rows without paging; any other value becomes the page size.
        iRows = CInt(Me.lstRows.SelectedItem.Value)

        If iRows = 0 Then
            Me.dgResults.AllowPaging = False
        Else
            Me.dgResults.AllowPaging = True
            Me.dgResults.PageSize = iRows
            Me.dgResults.CurrentPageIndex = CurrentPage
        End If

        Try
            ' The timeout is QueryTimeout times 60 * 1000, so a QueryTimeout of 2 gives 120000.
            ' The status query below uses a fixed 60000.
            dtResultsCurrent = ServiceCommunication.ExecuteQuery(Config.ConfigServer.GetOne(serverID).IP, "select * from site_current_action(0)", SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)

            For Each row In dtResultsCurrent.Rows
                ' Rows that repeat a site ID overwrite the earlier entry for that ID.
                siteHashTable(CInt(row("siteID"))) = Config.DataHelper.SafeString(row("currentAction").ToString)

            Next
        Catch ex As Exception
            Me.ErrorText = ErrorText_SiteInfo
            SSWeb.Utility.Log.Trace(ex.Message, "SSLog.log", 1, "", -1)
        End Try

        Try
            dtResultsEvents = ServiceCommunication.ExecuteQuery(Config.ConfigServer.GetOne(serverID).IP, "select * from site_status", 60000)
            ' A blank row keeps the grid rendering when there are no sites, and the footer then
            ' reads "0 row(s)".
            If dtResultsEvents.Rows.Count = 0 Then
                dtResultsEvents.Rows.Add(dtResultsEvents.NewRow)
                iTotalRows = 0
            Else
                iTotalRows = dtResultsEvents.Rows.Count
                For Each row In dtResultsEvents.Rows
                    ' A site with no entry in the map gets Nothing from the Hashtable lookup, and
                    ' the check below turns that, or an empty string, into "Idle".
                    row("Status") = siteHashTable(CInt(row("SiteID")))
                    If row("Status") Is Nothing OrElse row("Status").ToString.Length = 0 Then
                        row("Status") = "Idle"
                    End If
                Next
            End If

            ' SortString is Nothing until a column header has been clicked, so the first view
            ' keeps the order in which the query returned the rows.
            If Not SortString Is Nothing Then
                dtResultsEvents.DefaultView.Sort = SortString
            End If
            dgResults.DataSource = dtResultsEvents
            dgResults.Columns(0).FooterText = CStr(iTotalRows) & " row(s)"
            dgResults.DataBind()
        Catch ex As Exception
            Me.ErrorText = ErrorText_SiteInfo
            SSWeb.Utility.Log.Trace(ex.Message, "SSLog.log", 1, "", -1)
        End Try
    End Sub
    Sub btnDGDelete_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        If e.CommandName.ToLower = "delete" Then
            Response.Redirect("frmDeleteServer.aspx?ServerID=" & e.CommandArgument)
        End If
    End Sub
    ''' <summary>
    ''' The page index returns to 0 because the old index may lie past the last page at the new page
    ''' size.
    ''' </summary>
    Private Sub lstRows_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstRows.SelectedIndexChanged
        Me.CurrentPage = 0
        Me.ErrorText = ""
        PopulateSites()
    End Sub
    Private Property CurrentPage() As Integer
        Get
            ' Before any value has been stored, CType turns Nothing into 0.
            Return CType(ViewState("___PageNum"), Integer)
        End Get
        Set(ByVal Value As Integer)
            ViewState("___PageNum") = Value
        End Set
    End Property
    Private Sub PageChanged(ByVal sender As Object, ByVal e As DataGridPageChangedEventArgs) Handles dgResults.PageIndexChanged
        CurrentPage = e.NewPageIndex
        PopulateSites()
    End Sub
    Private Sub dgResults_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs) Handles dgResults.SortCommand
        ' This depends on PopulateSites having set DataSource earlier in the same request, during
        ' Page_Load.
        Dim mySource As DataTable = CType(dgResults.DataSource, DataTable)
        Dim myDataView As DataView = mySource.DefaultView
        SortString = e.SortExpression
        ' The getter returns the value after the setter's toggle, so the view sorts by either the
        ' plain or the " desc" form.
        myDataView.Sort = SortString
        dgResults.DataSource = myDataView
        dgResults.DataBind()
    End Sub
    Private Property SortString() As String
        Get
            Return CType(ViewState("___SortString"), String)
        End Get
        Set(ByVal Value As String)
            ' Assigning the stored value again adds " desc". With "SiteID" stored, assigning
            ' "SiteID" stores "SiteID desc". The next assignment of "SiteID" no longer matches, so
            ' "SiteID" is stored again.
            If ViewState("___SortString") = Value Then
                ViewState("___SortString") = Value & " desc"
            Else
                ViewState("___SortString") = Value
            End If
        End Set
    End Property
    Private Sub btnReImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReImport.Click
        Response.Redirect("frmReimportServer.aspx?ServerID=" & Request.QueryString("ServerID"))
    End Sub
    Private Sub btnReProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReProcess.Click
        Response.Redirect("frmReprocessServer.aspx?ServerID=" & Request.QueryString("ServerID"))
    End Sub
    Private Sub btnSendReports_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendReports.Click

        Try
            Me.ResultSuccess = "Email reports processing for server."
        Catch ex As Exception
            Me.ErrorText = ErrorText_EmailReports
        End Try
    End Sub
    ''' <summary>
    ''' The post-back alone refreshes the grid, because Page_Load calls PopulateSites on every
    ''' request.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
    End Sub
    Private Sub btnRestartService_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRestartService.Click
        Dim serverIP As String = ""

        Try
            serverIP = Config.ConfigServer.GetOne(CInt(Request.QueryString("ServerID"))).IP
        Catch ex As Exception
            SSWeb.Utility.Log.Trace(ex.Message, "SSLog.log", 1, "", -1)
            ' If the server lookup fails, the handler stops before any restart query is sent, and
            ' the ID in the message is HTML-encoded.
            Me.ErrorText = "Failed to get ip for server id '" & Server.HtmlEncode(Request.QueryString("ServerID")) & "' service."
            Return
        End Try

        Try
            ' The returned table is discarded; only whether the call throws decides success or
            ' failure.
            ServiceCommunication.ExecuteQuery(serverIP, "select * from restart_server", 60000)
        Catch ex As Exception
            SSWeb.Utility.Log.Trace(ex.Message, "SSLog.log", 1, "", -1)
            Me.ErrorText = ErrorText_RestartService
            Return
        End Try

        ' The request thread blocks for 1500 ms before the success text is set.
        System.Threading.Thread.Sleep(1500)
        Me.ResultSuccess = "Service successfully restarted."
    End Sub
    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("frmServerManagement.aspx")
    End Sub
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents lstRows As System.Web.UI.WebControls.DropDownList


End Class

End Namespace
