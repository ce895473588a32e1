Imports System.Data


Namespace SSWeb
''' <summary>
''' Lists every configured server with its installed service version and build date. The table is
''' cached and only rebuilt on a cache miss or an explicit refresh.
''' </summary>
Public Class frmVersionInfo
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

    Private Const TipText_Default As String = "This page shows you the currently installed service on the servers being monitored.  Please bear in mind that this page is cached for performance reasons, and if you wish to see updated data, you must click the [refresh] button."

    Protected WithEvents btnRun As System.Web.UI.WebControls.ImageButton
    Private FullTableKey As String = "VersionInfo-FullTable"

    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Title = "Service Version Info"
        Me.DomainTitle = "Administration Area"
        btnDeploy.Visible = False
        MENU_Functions.BuildAdminMenu(WinXpMenu, Me)

        'Determine the current page information and set up the paging/column information
        If Not IsPostBack Then
            CurrentPage = 0 ' New information, so reset fields/data

            ErrorText = ""
            TipText = TipText_Default
        End If

        ' Display the current page information
        PopulateServers()
    End Sub

    ''' <summary>
    ''' Every read goes back to the cache, so a read after the entry has expired rebuilds the table
    ''' by querying all servers again.
    ''' </summary>
    Private Property FullTable() As DataTable
        Get
            Dim obj As Object = Cache.Item(FullTableKey)
            If obj Is Nothing Then
                ' generate it
                Return UpdateFullTable()
            Else
                Return CType(obj, DataTable)
            End If
        End Get
        Set(ByVal Value As DataTable)
            ' Date.MaxValue means no absolute expiry. The five-minute sliding window restarts on
            ' each access, so the entry lives as long as it is read at least every five minutes.
            ' High priority makes it less likely to be evicted under memory pressure.
            Cache.Insert(FullTableKey, Value, Nothing, Date.MaxValue, New TimeSpan(0, 5, 0), System.Web.Caching.CacheItemPriority.High, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' Blocks until every server answers or about 65 seconds pass, then caches the result under the
    ''' same key and policy as the FullTable setter.
    ''' </summary>
    Private Function UpdateFullTable() As DataTable
        Cache.Remove(FullTableKey)

        Dim servers() As RalveLia.Config.ConfigServer = RalveLia.Config.ConfigServer.GetAll()
        Dim dt As DataTable = ThreadOps.GetStatus(servers)
        Cache.Insert(FullTableKey, dt, Nothing, Date.MaxValue, New TimeSpan(0, 5, 0), System.Web.Caching.CacheItemPriority.High, Nothing)
        Return dt
    End Function

    Private Sub PopulateServers()
        ' Using the current filter (and pages etc) populate this datagrid with the appropriate servers.
        Dim TotalRows As Integer = 0

        ' An empty table gets one blank row so the grid still renders. TotalRows stays 0, so the
        ' footer reads "0 row(s)".
        Dim dt As DataTable = FullTable
        If dt.Rows.Count = 0 Then
            ' I expect this can never be 0 -- at a minimum we need to list the load balancer server (even if it isn't configured yet)
            dt = dt.Clone()
            dt.Rows.Add(dt.NewRow())
        Else
            TotalRows = dt.Rows.Count
        End If

        Dim dv As New DataView(dt)
        If Me.SortString <> "" Then dv.Sort = Me.SortString
        dgResults.DataSource = dv
        dgResults.CurrentPageIndex = CurrentPage
        dgResults.Columns(0).FooterText = TotalRows & " row(s)"
        dgResults.DataBind()
    End Sub
    Protected WithEvents dgResults As System.Web.UI.WebControls.DataGrid

    ''' <summary>
    ''' Page_Load runs PopulateServers before postback events fire, so DataSource already holds a
    ''' DataView of the DataTable here.
    ''' </summary>
    Private Sub dgResults_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgResults.SortCommand
        Dim dt As DataTable = CType(dgResults.DataSource, DataView).Table
        Dim dv As New DataView(dt)
        ' Assigning the same expression twice toggles to descending. For example, "ServerName"
        ' becomes "ServerName desc" on the second click and goes back to ascending on the third,
        ' because "ServerName desc" no longer equals "ServerName".
        Me.SortString = e.SortExpression
        dv.Sort = Me.SortString
        dgResults.DataSource = dv
        dgResults.DataBind()

    End Sub
    Private Property SortString() As String
        Get
            Return CStr(ViewState("___SortString"))
        End Get
        Set(ByVal Value As String)
            ' handle toggling...
            If ViewState("___SortString") = Value Then
                ViewState("___SortString") = Value & " desc"
            Else
                ViewState("___SortString") = Value
            End If
        End Set
    End Property
    Private Sub lstRows_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        CurrentPage = 0
    End Sub
    Private Property CurrentPage() As Integer
        Get
            ' CInt(Nothing) is 0, so a page number never stored reads as the first page.
            Return CInt(ViewState("___PageNum"))
        End Get
        Set(ByVal Value As Integer)
            ViewState("___PageNum") = Value
        End Set
    End Property

    Private Sub PageChanged(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgResults.PageIndexChanged
        CurrentPage = e.NewPageIndex
        PopulateServers()
    End Sub
    ''' <summary>
    ''' Forces a full rebuild whatever the cache's age, which can take up to about 65 seconds.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        Cache.Remove(FullTableKey)
        UpdateFullTable()
        PopulateServers()
    End Sub
    Protected WithEvents btnRefresh As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnDeploy As System.Web.UI.WebControls.LinkButton

    Private Sub btnDeploy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeploy.Click
        Response.Redirect("frmVersionChange.aspx")
    End Sub

    ''' <summary>
    ''' All state is Shared, so it is shared by every request in the application domain.
    ''' </summary>
    Private Class ThreadOps
        ' this entire class must be shared because we are going to do some static var kind of things that will be accessed
        ' in an unsafe way... hence, all synchronization must be global... not specific to one instance of the class

        Private Shared first As Boolean = True

        Protected Shared results As New Hashtable

        Private Shared ReadOnly statusLock As New Object

        ''' <summary>
        ''' Starts one thread per server, waits up to 65 seconds, aborts any still running, then
        ''' builds one row per server in the order of arr. Servers with no stored result get null
        ''' Version and BuildDate.
        ''' </summary>
        Public Shared Function GetStatus(ByVal arr() As RalveLia.Config.ConfigServer) As DataTable
            ' This will gather information about each of the servers in a VERY pseudo efficient way.
            ' it starts a  bunch of threads to go out and gather the information about each server.
            ' The answer set will be a datatable, "sorted" by whatever format I desire.

            SyncLock statusLock
            results = New Hashtable
            Dim data As New DataTable("data")
            data.Columns.Add("ServerID", GetType(Integer))
            data.Columns.Add("ServerName")
            data.Columns.Add("Version", GetType(System.Version))
            data.Columns.Add("BuildDate", GetType(DateTime))

            Dim Server As RalveLia.Config.ConfigServer
            ' run through each server and compile a list of tasks to perform
            ' build a thread for each task... once completed will return a complete hashtable to that result

            Dim threads As New ArrayList


            For Each Server In arr
                Dim ts As New Threading.ThreadStart(AddressOf DoWork)
                Dim t As New Threading.Thread(ts)
                ' ThreadStart takes no argument, so the server ID and IP travel in the thread name
                ' as "ID|IP". DoWork splits this on the first "|".
                t.Name = Server.ID & "|" & RalveLia.Config.ConfigServer.GetOne(Server.ID).IP
                threads.Add(t)

                t.Start()
            Next

            ' wait for all of them to end... or force the ending of all threads at a max of N seconds
            Dim aborted As Boolean = False

            ' The 65-second deadline is longer than the 60000 ms query timeout in DoWork, so a
            ' query that times out normally still records its status before the wait ends.
            Dim at As Date = Date.Now.AddSeconds(65)
            While Date.Now.Ticks < at.Ticks
                Dim done As Boolean = True

                For Each t As Threading.Thread In threads

                    ' One live thread is enough to sleep 50 ms and restart the scan from the first
                    ' thread.
                    If t.IsAlive Then
                        done = False
                        ' attempt to cause GC...
                        Threading.Thread.Sleep(50)
                        Exit For
                    End If

                Next

                If Not done Then
                    Continue While
                End If

                ' all are done
                aborted = True
                ' Reaching this point means every thread finished. Setting aborted to True makes
                ' the abort loop below skip.
                Exit While
            End While

            ' double check optionally...
            If Not aborted Then
                For Each t As Threading.Thread In threads
                    Try
                        ' Only reached when the deadline passed. Exceptions from Abort are
                        ' swallowed so one thread cannot stop the others being aborted.
                        t.Abort()
                    Catch
                    End Try
                Next
            End If

            first = True
            ' when done, build the datatable in sorted format with all of the values
            For Each Server In arr
                Dim resultD As String = "0"
                Dim row As DataRow = data.NewRow()
                row("ServerID") = Server.ID
                row("ServerName") = Server.Name

                ' No entry means the thread never stored a result, for example because it was
                ' aborted first.
                If results(Server.ID) Is Nothing Then
                    ' Server is unaccessible.
                    resultD = "nothing"
                    row("Version") = DBNull.Value
                    row("BuildDate") = DBNull.Value
                Else
                    Dim hash As Hashtable = CType(results(Server.ID), Hashtable)
                    If hash("Version") Is Nothing Then
                        row("Version") = DBNull.Value
                    Else
                        row("Version") = hash("Version")
                    End If
                    If hash("BuildDate") Is Nothing Then
                        row("BuildDate") = DBNull.Value
                    Else
                        row("BuildDate") = hash("BuildDate")
                    End If
                End If

                data.Rows.Add(row)
            Next

            Return data
            End SyncLock
        End Function

        ''' <summary>
        ''' Reads its server ID and IP from its own thread name, set in GetStatus.
        ''' </summary>
        Protected Shared Sub DoWork()

            Dim tid As String = System.Threading.Thread.CurrentThread.Name
            Dim result As Hashtable
            Dim arr() As String = tid.Split(New Char() {"|"c}, 2)
            Dim server As String = arr(0)
            Dim ip As String = arr(1)

            If first And server <> "2" Then
                first = False
                Dim foo As String = "" ' placeholder to trap the debugger. (as GotoLastLine command doesn't work in threaded apps.)
            End If

            result = New Hashtable
            ' UNIQUE to this task - 
            ' note that result should have at a MINIMUM, "STATUS", [FAIL | <SOMETHING>]... all data MUST be returned
            Dim status As String = "Running"

            Try
                ' Just a general test to ensure the service is functional is to query something upon the server
                ' Let's try a query for version info. 
                Dim sql As String = "select * from version_info"
                Dim version As DataTable = ServiceCommunication.ExecuteQuery(ip, sql, 60000)
                ' An empty result makes Rows(0) throw. The catch then stores only a Status, so the
                ' row shows null Version and BuildDate.
                Dim row As DataRow = version.Rows(0)
                result.Add("Version", row("Version"))
                result.Add("BuildDate", row("BuildDate"))
                row = Nothing
            Catch ex As Exception
                ' Connection-refused and timeout messages count as "Not running". Any other error
                ' shows "Not available" with the message as a tooltip.
                If ex.Message.ToLower.IndexOf("actively refused") > -1 Or ex.Message.ToLower.IndexOf("did not properly respond after a period of time") > -1 Then
                    status = "<font color=red>Not running</font>"
                Else
                    status = "<font color=red><span title = """ & ex.Message & """>Not available</span></font>"
                End If
            End Try

            ' add the time since this is the initial, "live" run of this data request
            If False And server = "10" Then
                result.Add("Status", status & "<br><b>(" & DateTime.Now.ToLongTimeString & ")</b>")
            Else
                result.Add("Status", status)
            End If

            ' and store this result in a shared hashtable where the ID is the key.  It will be extracted in the later 
            ' processing stage to build the content.  Must lock on this entire object to ensure thread-safety.
            ' This isn't the tightest of locks, but for now it gets it done.
            Try
                ' Every worker writes to the same shared table, so adds are serialized. A
                ' duplicate server ID makes Add throw; the exception is swallowed and the first
                ' result kept.
                SyncLock results.SyncRoot
                    results.Add(Convert.ToInt32(server), result)
                End SyncLock
            Catch
            End Try
        End Sub


    End Class

End Class
End Namespace
