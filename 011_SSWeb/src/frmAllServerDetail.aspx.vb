' Admin page that lists every configured server with its memory figures and service status,
' gathered from all servers in parallel. Page_Load sets up the menu, sets the default sort on the
' first request and calls PopulateServers on every request. PopulateServers gets the server list,
' asks GetStatus for a status table, sorts it by SortString and binds it to the grid. GetStatus
' reuses a table cached for two minutes if there is one; otherwise it starts one StatusGetter
' thread per server, waits for them, and merges their results into rows. Refresh removes the cache
' entry, and sorting switches between ascending and descending.
Imports System.Web.UI.WebControls

Namespace SSWeb
Public Class frmAllServerDetail
	Inherits CustomPage

    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents btnRefresh As System.Web.UI.WebControls.LinkButton
    Protected WithEvents dgResults As System.Web.UI.WebControls.DataGrid

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' PopulateServers runs on every load, so on a postback from sorting or refresh the grid is
    ''' bound here with the old state and then bound again by the event handler.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Title = "Server Status"
        Me.DomainTitle = "Administration Area"
        MENU_Functions.BuildAdminMenu(Me.WinXpMenu, Me)
        ' SortString is set only on the first request; on later requests its value comes back from
        ' ViewState.
        If Not Page.IsPostBack Then
            Me.SortString = "Name"
            Me.TipText = "Here you will see the status of of the RalveLia Service(s), as well as general service health information."
            Me.ErrorText = ""
        End If

        Call PopulateServers()

    End Sub
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)

        Call PopulateServers()

    End Sub
    ''' <summary>
    ''' The footer count comes from the configured server array, not from the table. With no servers
    ''' it reads "0 row(s)", even though GetStatus adds one blank row.
    ''' </summary>
    Private Sub PopulateServers()

        Dim servers() As RalveLia.Config.ConfigServer = RalveLia.Config.ConfigServer.GetAll
        Dim MachineCount As Integer = servers.Length


        Dim data As DataTable = GetStatus(servers)
        Dim view As New DataView(data)
        ' The sort value is a column name, optionally followed by " desc", for example "IDSort
        ' desc".
        view.Sort = Me.SortString
        dgResults.DataSource = view
        dgResults.Columns(0).FooterText = MachineCount & " row(s)"

        dgResults.DataBind()
    End Sub

    Private Function MakeDataTableFromArray(ByVal arr() As RalveLia.Config.ConfigServer) As DataTable
        Dim dTable As New DataTable("data")
        Dim dRow As DataRow

        dTable.Columns.Add("Name")
        dTable.Columns.Add("ID")
        dTable.Columns.Add("IDsort") 'sortable column
        dTable.Columns.Add("IP")

        For Each ws As RalveLia.Config.ConfigServer In arr
            dRow = dTable.NewRow
            dRow("Name") = ws.Name
            dRow("ID") = ws.ID
            ' IDs are padded to ten digits because the column holds text. Padding makes text order
            ' match numeric order: 42 becomes "0000000042" and sorts before "0000000100". An ID
            ' that is not numeric makes Convert.ToInt32 throw.
            dRow("IDsort") = Convert.ToInt32(ws.ID).ToString("0000000000")
            dRow("IP") = ws.IP
            dTable.Rows.Add(dRow)
        Next

        Return dTable
    End Function

    ''' <summary>
    ''' Repeated clicks on one column switch the order. With "IP" stored, the next click stores "IP
    ''' desc"; since "IP desc" no longer equals "IP", the click after that stores "IP" again.
    ''' </summary>
    Private Sub DataGrid_Sort(ByVal Source As Object, ByVal e As DataGridSortCommandEventArgs) Handles dgResults.SortCommand
        If Me.SortString = e.SortExpression Then
            Me.SortString = e.SortExpression & " desc"
        Else
            Me.SortString = e.SortExpression
        End If
        Call PopulateServers()
    End Sub

    Private Sub btnAddServer_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Response.Redirect("frmAddEditServer.aspx")
    End Sub

    Private Sub dgResults_DeleteButtonClicked(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgResults.ItemCommand

    End Sub
    ''' <summary>
    ''' The command name is compared case-insensitively, and the command argument goes into the
    ''' delete page's query string as the server ID.
    ''' </summary>
    Public Sub btnDGDelete_Click(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        If e.CommandName.ToLower = "delete" Then
            Response.Redirect("frmDeleteServer.aspx?ServerID=" & e.CommandArgument)
        End If
    End Sub
    ''' <summary>
    ''' Kept in ViewState so the chosen sort survives postbacks.
    ''' </summary>
    Private Property SortString() As Object
        Get
            Return Me.ViewState("___SortString")
        End Get
        Set(ByVal Value As Object)
            Me.ViewState("___SortString") = Value
        End Set
    End Property

    Private Function GetStatus(ByVal arr() As RalveLia.Config.ConfigServer) As DataTable

        Dim dRow As DataRow
        Dim sg As StatusGetter
        Dim Status As String
        Dim ret As New DataTable("data")

        ' The key is in the application cache, so for two minutes every user gets the same table,
        ' whatever array is passed in.
        If System.Web.HttpContext.Current.Cache("frmAllServerDetails.aspx_ServerStatusList") IsNot Nothing Then Return System.Web.HttpContext.Current.Cache("frmAllServerDetails.aspx_ServerStatusList")

        ret.Columns.Add("Name")
        ret.Columns.Add("ID")
        ret.Columns.Add("IDSort") 'Sortable column
        ret.Columns.Add("IP")
        ret.Columns.Add("Status")
        ret.Columns.Add("HighLowCurrent")
        ret.Columns.Add("HighSort") 'sortable field
        ret.Columns.Add("HighSiteID")
        ret.Columns.Add("HighSiteIDSort")
        ret.Columns.Add("HighSiteName")
        ret.Columns.Add("RunningQueries")

        Dim workers() As StatusGetter
        ' With an empty array the upper bound is -1, which makes an empty array, so no threads
        ' start.
        ReDim workers(arr.Length - 1)
        Dim ws As RalveLia.Config.ConfigServer
        For index As Integer = 0 To arr.Length - 1
            ws = arr(index)

            Dim sg1 As New StatusGetter
            sg1.ServiceKey = ws.ServiceKey
            sg1.serverID = ws.ID
            sg1.serverIP = ws.IP
            ' Each thread runs DoWork on its own StatusGetter. It writes only that instance's
            ' results field, so the workers share no state.
            sg1.thd = New Threading.Thread(AddressOf sg1.DoWork)
            ' Background threads do not keep the process alive when it shuts down.
            sg1.thd.IsBackground = True
            sg1.thd.Name = "AllServerDetail_" & ws.ID.ToString
            sg1.thd.Start()
            workers(index) = sg1
        Next

        Dim results As Hashtable
        ' Wait for all threads to complete
        For Each sg In workers
            ' Each Join waits up to 65 seconds in turn. That is longer than the 60-second query
            ' timeout in DoWork, so a query that times out normally still records its result.
            ' Several hung threads add their waits together.
            sg.thd.Join(65000)
        Next
        For Each sg In workers
            ' Threads still alive are aborted. Their results stay Nothing, and the row later shows
            ' as Timed Out.
            If sg.thd.IsAlive Then sg.thd.Abort()
        Next

        results = New Hashtable
        Dim item As StatusGetter
        For Each item In workers
            If item.results IsNot Nothing Then
                results(item.serverID) = item.results
            Else
                results(item.serverID) = Nothing
            End If
        Next
        workers = Nothing
        Dim siteResult As Hashtable
        'create our final data table from the retreived data...combining all the info
        For Each ws In arr
            Status = "0"
            dRow = ret.NewRow
            dRow("Name") = ws.Name
            dRow("ID") = ws.ID
            dRow("IDSort") = Convert.ToInt32(ws.ID).ToString("0000000000")
            dRow("IP") = ws.IP


            ' Nothing means the worker never reached its final assignment. The sort columns get
            ' "0", so these rows sort as the lowest.
            If results(ws.ID) Is Nothing Then
                Status = "nothing"
                dRow("Status") = "<font color=red>Timed Out</font>"
                dRow("HighLowCurrent") = "? / ? / ?"
                dRow("HighSort") = "0"
                dRow("HighSiteID") = "N/A"
                dRow("HighSiteIDSort") = "0"

                dRow("HighSiteName") = "N/A"
                dRow("RunningQueries") = "N/A"
            Else

                siteResult = DirectCast(results(ws.ID), Hashtable)
                ' "Running" is left only when DoWork finished with no error, pause or
                ' authorization message. Every red HTML status goes to the Else branch and is
                ' shown as-is.
                If siteResult("Status") = "Running" Then
                    Status = "running"
                    dRow("Status") = siteResult("Status")
                    Dim highLong, LowLong, currentLong As Double
                    highLong = Convert.ToDouble(siteResult("High"))
                    LowLong = Convert.ToDouble(siteResult("Low"))
                    currentLong = Convert.ToDouble(siteResult("Current"))
                    ' Byte counts are divided by 1024 twice to get megabytes; a high of 3221225472
                    ' shows as "3,072". The order shown is high, current, low.
                    dRow("HighLowCurrent") = String.Format("{0:N0} / {1:N0} / {2:N0}", highLong / 1024 / 1024, currentLong / 1024 / 1024, LowLong / 1024 / 1024)
                    ' Fifteen-digit padding lets the text column sort in numeric order of the high
                    ' byte value.
                    dRow("HighSort") = Convert.ToInt64(highLong).ToString("000000000000000")
                    dRow("HighSiteID") = siteResult("HighSiteID")
                    dRow("HighSiteIDSort") = Convert.ToInt32(siteResult("HighSiteID")).ToString("0000000000")
                    dRow("HighSiteName") = siteResult("HighSiteName")
                    Try
                        dRow("RunningQueries") = siteResult("RunningQueries")
                    Catch
                        dRow("RunningQueries") = siteResult("---")
                    End Try
                Else
                    Status = "custom: " & siteResult("Status")
                    dRow("Status") = siteResult("Status")
                    dRow("HighLowCurrent") = "? / ? / ?"
                    dRow("HighSort") = "0"
                    dRow("HighSiteID") = "N/A"
                    dRow("HighSiteIDSort") = "0"
                    dRow("HighSiteName") = "N/A"

                    dRow("RunningQueries") = "N/A"
                End If
            End If

            ret.Rows.Add(dRow)
        Next

        ' A blank row is added so the bound grid has at least one item when no servers are
        ' configured.
        If ret.Rows.Count = 0 Then
            ret.Rows.Add(ret.NewRow)
        End If

        ' Absolute expiry two minutes from now; TimeSpan.Zero means no sliding expiry, so reads do
        ' not extend its life.
        System.Web.HttpContext.Current.Cache.Insert("frmAllServerDetails.aspx_ServerStatusList", ret, Nothing, DateTime.Now.AddMinutes(2), TimeSpan.Zero)

        Return ret
    End Function

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        ' Removing the entry makes the next GetStatus call query every server again, instead of
        ' using the two-minute cached table.
        Cache.Remove("frmAllServerDetails.aspx_ServerStatusList")
        Call PopulateServers()
    End Sub

    Private Sub dgResults_ItemCreated(sender As System.Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResults.ItemCreated

        GridHelper.ItemCreatedHelper(sender, e)

    End Sub

    ''' <summary>
    ''' Threads are named with each row's siteid so that DoWork can find its row through
    ''' CurrentThread.Name.
    ''' </summary>
    Private Class Status
        Protected Shared results As New ArrayList
        Public Shared Function InsertStatus(ByRef dTable As DataTable)
            results.Clear

            Dim workers As New ArrayList

            For Each dRow As DataRow In dTable.Rows
                Dim ts As New System.Threading.ThreadStart(AddressOf DoWork)
                Dim thd As New System.Threading.Thread(ts)
                thd.Name = dRow("siteid")
                workers.Add(thd)
                thd.Start()
            Next

            For Each item As ListItem In results
                For Each dRow As DataRow In dTable.Select("siteid=" & item.Text)
                    dRow("status") = item.Value
                Next
            Next
        End Function

        Protected Shared Sub DoWork()

            Dim thisSiteID As String = System.Threading.Thread.CurrentThread.Name

        End Sub
    End Class

    ''' <summary>
    ''' One instance per server. The caller fills the fields before starting thd, and results is
    ''' assigned only at the end of DoWork, so a thread aborted earlier leaves it Nothing.
    ''' </summary>
    Private Class StatusGetter
        Public thd As System.Threading.Thread
        Public serverID As Integer
        Public serverIP As String
        Public ServiceKey As String = ""
        Public results As Hashtable

        Public Sub DoWork()
            Dim siteResult As New Hashtable
            Dim Status As String = "Running"


            Try
                ' The query runs against the service at serverIP with a 60000 ms timeout. Only the
                ' first row is read; an empty result throws and ends up as "Not available".
                Dim sql As String = "select * from server_memory_usage('" & ServiceKey & "')"
                Dim dTable As DataTable = ServiceCommunication.ExecuteQuery(serverIP, sql, 60000)
                With dTable.Rows(0)
                    siteResult.Add("High", .Item("High"))
                    siteResult.Add("Low", .Item("Low"))
                    siteResult.Add("Current", .Item("Current"))
                    siteResult.Add("HighSiteID", .Item("HighSiteID"))
                    siteResult.Add("HighSiteName", .Item("HighSiteName"))
                    ' A result without this column gets "---" instead of failing the whole server.
                    Try
                        siteResult.Add("RunningQueries", .Item("RunningQueries"))
                    Catch
                        siteResult.Add("RunningQueries", "---")
                    End Try
                    Try
                        If .Item("ValidMRS") = False Then
                            Status = "<font color=red>MRS Not Authorized</font>"
                        End If
                    Catch
                    End Try
                    ' This check runs after the authorization check, so a paused server shows
                    ' "Server Paused" even when the MRS check also failed.
                    Try
                        If CBool(.Item("GatherPaused")) Then Status = "<font color=red>Server Paused</font>"
                    Catch
                    End Try
                End With
            Catch ex As Exception
                ' Refused connections and response timeouts mean "Not running". Any other error
                ' puts its message in a tooltip on "Not available".
                If ex.Message.ToLower.IndexOf("actively refused") > -1 Or ex.Message.ToLower.IndexOf("did not properly respond after a period of time") > -1 Then
                    Status = "<font color=red>Not running</font>"
                Else
                    Status = "<font color=red><span title = """ & ex.Message & """>Not available</span></font>"
                End If
            End Try

            'please keep in mind that this Status key has a double meaning (the status of the ping of the server
            'or the status of the site (running, paused, uninitialized, etc.).
            siteResult.Add("Status", Status)

            ' The table is published in one assignment, only after Status is added, so the caller
            ' sees either nothing or a complete result.
            results = siteResult
        End Sub
    End Class

End Class
End Namespace
