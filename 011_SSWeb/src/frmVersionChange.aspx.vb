' Runs a three-step administration page that deploys a service version to chosen servers. Step one
' lists the version folders found under the updates path, step two shows a grid of servers with
' the version and build date each one reports, and step three sends the deployment. Server status
' comes from ThreadOps.GetStatus, which queries each server from ConfigServer.GetAll on its own
' thread and gathers the answers in a shared hashtable. The resulting table is cached under one
' key with a five-minute sliding expiry. The Go handler sends a version_update query with the
' chosen version to each server ID posted in CheckedServers.
Imports Nevron.GraphicsCore
Imports System.Runtime.CompilerServices
Imports System.Web.UI.HtmlControls
Imports RalveLia.Config
Imports SSWeb.Utility
Imports System.Threading
Imports System.IO
Imports System.Data.Common

Namespace SSWeb
Public Class frmVersionChange
    Inherits CustomPage

    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents NoDeployText As System.Web.UI.WebControls.Label
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel2 As System.Web.UI.WebControls.Panel
    Protected WithEvents VersionList As System.Web.UI.WebControls.ListBox
    Protected WithEvents SelectGrid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents hyper1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents ServiceVersion1 As System.Web.UI.WebControls.Label
    Protected WithEvents ServiceVersion2 As System.Web.UI.WebControls.Label
    Protected WithEvents BackButton As System.Web.UI.WebControls.LinkButton
    Protected WithEvents GoButton As System.Web.UI.WebControls.LinkButton
    Protected WithEvents NextButton As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Panel3 As System.Web.UI.WebControls.Panel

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

    Private Const TipText_Default As String = "Please select the version you wish to deploy.  Bear in mind that it is generally unwise to deploy an older version of the software due to data irregularity issues.  After choosing a version to deploy on this screen, you will be given the opportunity to select the target servers."
    Private Const TipText_Next As String = "Please select the servers to which you want to deploy the software.  If you wish to select a different version, click the [back] button."
    Private Const TipText_Deploy As String = "The service version you have selected is being deployed."

    Private Const ErrorText_NoServiceVersions As String = "No service versions are currently installed."
    Private Const Errortext_Select As String = "You must select a server to deploy to or click the back button."

    ''' <summary>
    ''' The key is fixed, not per user or session, so every request through this page shares one
    ''' status table in the application cache.
    ''' </summary>
    Private FullTableKey As String = "VersionInfo-FullTable"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Me.Title = "Deploy Service"
        Me.DomainTitle = "Administration Area"
        BuildAdminMenu(WinXpMenu, Me)

        ' Only the first request builds the version list; on postbacks the button handlers decide
        ' which panels show.
        If Not Page.IsPostBack Then
            TipText = TipText_Default

            Panel1.Visible = True
            Panel2.Visible = False
            BackButton.Visible = False
            GoButton.Visible = False
            Panel3.Visible = False

            PopulateVersions()
        End If
    End Sub

    Private Sub PopulateVersions()
        'Determine deployable versions based on contents of the updates folder
        'Folders should have versioned names, like:
        '4.0.918.1
        'We will order the list and provide the option to deploy

        Dim di As New DirectoryInfo(Utility.WebSiteConstants.PhysicalUpdatesPathNS)
        Dim dirs() As DirectoryInfo
        Dim ver As Version

        VersionList.Items.Clear()

        If Not di.Exists Then
            VersionList.Visible = False
            ErrorText = ErrorText_NoServiceVersions
            NoDeployText.Visible = True
            NextButton.Visible = False
            Exit Sub
        End If

        dirs = di.GetDirectories("*.*.*.*")
        If dirs.Length = 0 Then
            VersionList.Visible = False
            ErrorText = ErrorText_NoServiceVersions
            NoDeployText.Visible = True
            NextButton.Visible = False
            Exit Sub
        End If

        Dim versions(dirs.Length - 1) As Version
        Dim i As Integer

        For i = 0 To dirs.Length - 1
            versions(i) = New Version(dirs(i).Name)
        Next

        Array.Sort(versions)
        Array.Reverse(versions)

        NoDeployText.Visible = False
        VersionList.Visible = True
        For Each ver In versions
            ' ToString(4) prints all four parts, and this text is what GoButton_Click later passes
            ' to version_update.
            VersionList.Items.Add(ver.ToString(4))
        Next
        ' Selecting the first item picks the newest version and guarantees NextButton_Click finds
        ' a selected item.
        VersionList.SelectedIndex = 0
        NextButton.Visible = True

    End Sub

    'Full Table is a data table containing all the stats database statuses
    Private Property FullTable() As DataTable
        Get
            Dim objTempData As Object

            ' The cache is read once into a local, so an expiry between the check and the cast
            ' cannot turn the result into Nothing.
            objTempData = Cache(FullTableKey)
            If objTempData Is Nothing Then
                Return UpdateFullTable()
            Else
                Return CType(objTempData, DataTable)
            End If
        End Get
        Set(ByVal Value As DataTable)
            ' Absolute expiry is off (Date.MaxValue) and a five-minute sliding window applies, so
            ' the entry stays alive as long as it is read at least every five minutes.
            Cache.Insert(FullTableKey, Value, Nothing, Date.MaxValue, New TimeSpan(0, 5, 0), System.Web.Caching.CacheItemPriority.High, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' Polls every server synchronously, which can take about 65 seconds, then caches the table
    ''' with the same settings as the property setter.
    ''' </summary>
    Private Function UpdateFullTable() As DataTable
        Cache.Remove(FullTableKey)

        Dim Servers() As RalveLia.Config.ConfigServer
        Dim ret As DataTable

        Servers = RalveLia.Config.ConfigServer.GetAll
        ret = ThreadOps.GetStatus(Servers)

        Cache.Insert(FullTableKey, ret, Nothing, Date.MaxValue, New TimeSpan(0, 5, 0), System.Web.Caching.CacheItemPriority.High, Nothing)
        Return ret
    End Function

    ''' <summary>
    ''' ThreadStart passes no arguments, so each worker gets its server ID and IP through its thread
    ''' name and reports back through the shared results hashtable, keyed by integer server ID.
    ''' </summary>
    Private Class ThreadOps
        Private Shared first As Boolean = True
        Protected Shared results As New Hashtable
        Private Shared ReadOnly statusLock As New Object

        Public Shared Function GetStatus(ByVal arr() As RalveLia.Config.ConfigServer) As DataTable
            Dim ServerResults As DataTable = New DataTable("data")
            Dim Server As RalveLia.Config.ConfigServer
            Dim row As DataRow

            ' New - Create a DataTable with four columns: serverid, servername, version number and last build date.  
            ServerResults.Columns.Add("ServerID", GetType(Integer))
            ServerResults.Columns.Add("ServerName")
            ServerResults.Columns.Add("Version", GetType(Version))
            ServerResults.Columns.Add("BuildDate", GetType(Date))

            'We will collect version info from each server via a thread
            SyncLock statusLock
            ' Inside statusLock only one poll at a time owns results; a second request waits here
            ' instead of replacing the hashtable while the first request's workers are still
            ' writing to it.
            results = New Hashtable
            Dim threads As ArrayList = New ArrayList

            Dim th As Thread
            Dim ts As ThreadStart
            For Each Server In arr
                ts = New ThreadStart(AddressOf DoWork)
                th = New Thread(ts)
                ' The name has the form "id|ip", which DoWork splits back apart.
                th.Name = Server.ID & "|" & ConfigServer.GetOne(Server.ID).IP
                threads.Add(th)
                th.Start()
            Next

            Dim th2 As Thread
            Dim aborted As Boolean = False
            Dim cont As Boolean
            Dim waitdate As Date

            ' Wait until all are done

            waitdate = Date.Now.AddSeconds(65.0)
            ' Checks every 50 ms for up to 65 seconds. Each pass stops at the first thread still
            ' alive. When none is alive, aborted becomes True, which means the wait ended early
            ' rather than that any thread was aborted.
            While Date.Now.Ticks < waitdate.Ticks
                cont = True
                For Each th2 In threads
                    If th2.IsAlive Then
                        cont = False
                        Thread.Sleep(50)
                        Exit For
                    End If
                Next
                If cont = True Then
                    aborted = True
                    Exit While
                End If
            End While

            ' If any alive after a minute or so, abort the threads
            If Not aborted Then
                ' This runs only when the deadline passed with some worker still alive; those
                ' workers are aborted so the poll can finish.
                For Each th2 In threads
                    Try
                        th2.Abort()
                    Catch
                        'Don't care here
                    End Try
                Next
            End If

            'Create a row for each server, populate it with the results in the results hashtable

            first = True

            ' Builds one row per server in input order, whether or not its worker produced a
            ' result.
            For Each Server In arr
                Dim deployedPct As String = "0"
                Dim ht As Hashtable

                row = ServerResults.NewRow
                row("ServerID") = Server.ID
                row("ServerName") = Server.Name

                ' A server has no entry when its worker was aborted or its Add failed, so both
                ' columns become DBNull.
                If results(Server.ID) Is Nothing Then
                    deployedPct = "nothing"
                    row("Version") = DBNull.Value
                    row("BuildDate") = DBNull.Value
                Else
                    ht = DirectCast(results(Server.ID), Hashtable)
                    ' After a failed query the entry holds only Status, so Version and BuildDate
                    ' fall to DBNull. The Status text is not copied into the table.
                    If ht("Version") Is Nothing Then
                        row("Version") = DBNull.Value
                    Else
                        row("Version") = ht("Version")
                    End If

                    If ht("BuildDate") Is Nothing Then
                        row("BuildDate") = DBNull.Value
                    Else
                        row("BuildDate") = ht("BuildDate")
                    End If
                End If


                ServerResults.Rows.Add(row)
            Next

            Return ServerResults
            End SyncLock
        End Function

        ''' <summary>
        ''' Runs on a worker thread. It queries version_info on one server and records the first
        ''' row's Version and BuildDate together with a status string.
        ''' </summary>
        Protected Shared Sub DoWork()
            Dim ServerID As String
            Dim ServerIP As String
            Dim Arr() As String
            Dim status As String
            Dim stext As String
            Dim dtl As DataTable
            Dim sql As String
            Dim res As Hashtable
            Dim e As Exception
            Dim dr As DataRow

            ' Splitting into at most two parts keeps any later "|" inside the IP part.
            Arr = Thread.CurrentThread.Name.Split("|".ToCharArray(), 2)
            ServerID = Arr(0)
            ServerIP = Arr(1)

            If first And ServerID <> "2" Then
                first = False
                stext = String.Empty
            End If

            res = New Hashtable
            status = "Running"

            Try
                sql = "select * from version_info"
                ' QueryTimeout is scaled by 60*1000, so a setting of 2 gives 120000.
                dtl = ServiceCommunication.ExecuteQuery(ServerIP, sql, Utility.WebSiteConstants.QueryTimeout * 60 * 1000)

                ' New - Get the Version number and Last Build date for the current server.
                dr = dtl.Rows(0)
                ' Only the first row is read; an empty result throws and is handled in the catch
                ' below.
                res.Add("Version", dr("Version"))
                res.Add("BuildDate", dr("BuildDate"))
                dr = Nothing
            Catch ex As Exception
                e = ex
                'Use Not Running in place of Zero when server cannot be reached
                If e.Message.ToLower.IndexOf("actively refused") > -1 Or e.Message.ToLower.IndexOf("did not properly respond after a period of time") > -1 Then
                    status = "<font color=red>Not running</font>"
                Else
                    status = "<font color=red><span title = """ + e.Message + """>Not available</span></font>"
                End If
            End Try
            res.Add("Status", status)
            Try
                ' Several workers add to results at once, so the Add is locked on SyncRoot; the
                ' empty Catch drops failures such as a duplicate ID.
                SyncLock results.SyncRoot
                    results.Add(Convert.ToInt32(ServerID), res)
                End SyncLock
            Catch
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Moves to step two and binds the grid to FullTable, which comes from the cache if it was used
    ''' in the last five minutes and otherwise polls every server first.
    ''' </summary>
    Private Sub NextButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextButton.Click
        TipText = TipText_Next

        Panel1.Visible = False
        Panel2.Visible = True
        BackButton.Visible = True
        GoButton.Visible = True
        Panel3.Visible = False

        ServiceVersion1.Text = "Version selected: " & VersionList.SelectedItem.Text
        ServiceVersion2.Text = "Version selected: " & VersionList.SelectedItem.Text

        SelectGrid.DataSource = FullTable
        SelectGrid.DataBind()
    End Sub

    Private Sub GoButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GoButton.Click
        ' Holds comma-separated server IDs; for example "3,7" gives two deployments.
        Dim sServerIDs As String = Request("CheckedServers")
        Dim arr() As String = sServerIDs.Split(",".ToCharArray)

        ' With nothing checked, the page stays on step two and shows the error.
        If sServerIDs.Length = 0 Then
            ErrorText = Errortext_Select
            Exit Sub
        End If

        ErrorText = ""

        Panel1.Visible = False
        Panel2.Visible = False
        BackButton.Visible = False
        GoButton.Visible = False
        Panel3.Visible = True

        TipText = TipText_Deploy

        ' Each server is deployed on its own. A bad ID or a failed query is logged, and the loop
        ' moves on to the next ID.
        For Each sID As String In arr
            Try
                Dim sSQL As String = String.Format("select * from version_update('{0}')", VersionList.SelectedItem.Text)
                Dim mcServer As RalveLia.Config.ConfigServer = RalveLia.Config.ConfigServer.GetOne(Integer.Parse(sID))
                ServiceCommunication.ExecuteQuery(mcServer.IP, sSQL, Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
            Catch ex As Exception
                Utility.Log.Trace(ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns to step one and rebuilds the list from disk, which resets the selection to the
    ''' newest version.
    ''' </summary>
    Private Sub BackButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BackButton.Click
        TipText = TipText_Default

        Panel1.Visible = True
        Panel2.Visible = False
        BackButton.Visible = False
        GoButton.Visible = False
        Panel3.Visible = False

        PopulateVersions()
    End Sub
End Class
End Namespace
