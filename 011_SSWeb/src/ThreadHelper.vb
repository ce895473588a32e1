Imports System.Threading
Namespace SSWeb
Public Class ThreadHelper
    Public timedOut As New ArrayList
    Public errors As New ArrayList
    Public data As DataTable
    ''' <summary>
    ''' Error strings are appended to the caller's list, so the caller sees them after the call.
    ''' </summary>
    Public Shared Function GetInfo(ByRef errors As ArrayList) As DataTable
        Dim helper As New ThreadHelper
        helper.errors = errors
        Return helper.GetTheInfo
    End Function
    Public Shared Function GetInfo() As DataTable
        Dim helper As New ThreadHelper
        Return helper.GetTheInfo
    End Function
    Public Function GetTheInfo() As DataTable

        ' Every column is created as String, so values are kept as text until sGridItem converts
        ' them.
        data = New DataTable("data")
        data.Columns.Add("ServerID")
        data.Columns.Add("ServerName")
        data.Columns.Add("status")
        data.Columns.Add("DefaultSessionTimeout")
        data.Columns.Add("DefaultMaxSessionsTrackedPerSite")
        data.Columns.Add("LogReaderTimeSlice")
        data.Columns.Add("LogReaderThreads")
        data.Columns.Add("Priority")
        data.Columns.Add("WorkerRowsBeforeSleep")
        data.Columns.Add("WorkerSleepTime")
        data.Columns.Add("DebugLevel")

        Dim done As Boolean
        Dim t As Thread
        Dim st As String
        Dim cs As RalveLia.Config.ConfigServer
        Dim allThreads As New ArrayList
        For Each cs In RalveLia.Config.ConfigServer.GetAll
            t = New Thread(AddressOf DoWork)
            ' The thread name carries "ID|Name" into DoWork. The split there is limited to two
            ' parts, so a "|" inside the name stays in the name.
            t.Name = cs.ID & "|" & cs.Name
            t.Start()
            allThreads.Add(t)
        Next

        done = False
        Dim startTime As DateTime = Date.Now
        ' The whole set of servers gets 45 seconds in total, not 45 seconds each. Liveness is
        ' polled every 40 ms.
        Dim maxEndTime As DateTime = startTime.AddSeconds(45)

        While Not done
            If Date.Now > maxEndTime Then 'Taking too long, so it probably hung on a thread
                For Each t In allThreads
                    'Bail if we have to wait too long on the log OR if the timeout is exceeded on a thread - something must be wrong
                    If t.IsAlive Then
                        t.Abort()
                        timedOut.Add(t.Name)
                    End If
                Next
                Exit While
            End If
            done = True 'assume done til we hear otherwise
            For Each t In allThreads
                If t.IsAlive Then
                    done = False
                    System.Threading.Thread.Sleep(40)
                    Exit For 'Not done, so stop checking and keep waiting for more time
                End If
            Next
        End While

        Dim strArr As String()
        For Each st In timedOut
            strArr = st.Split(New Char() {"|"c}, 2)
            SyncLock data.Rows.SyncRoot
                Dim row As DataRow = data.NewRow()
                row("ServerID") = strArr(0)
                row("ServerName") = strArr(1)
                row("status") = "Timed Out"
                data.Rows.Add(row)
            End SyncLock
        Next
        Return data
    End Function
    Protected Sub DoWork()
        Try
            Dim strs As String = Thread.CurrentThread.Name
            ' The ID part must parse as an Integer. If it does not, only the outer handler runs
            ' and no row is added for this server.
            Dim arr As String() = strs.Split(New Char() {"|"c}, 2)

            Dim serverId As Integer = CType(arr(0), Integer)
            Dim serverName As String = arr(1)
            Dim row As DataRow
            SyncLock data.Rows.SyncRoot
                row = data.NewRow()
            End SyncLock
            Try
                row("ServerID") = serverId
                row("ServerName") = serverName
                Dim cs As RalveLia.Config.ConfigServer
                Dim dt As DataTable
                cs = RalveLia.Config.ConfigServer.GetOne(serverId)
                ' QueryTimeout is scaled by 60,000, e.g. a value of 2 gives 120,000.
                dt = SSWeb.ServiceCommunication.ExecuteQuery(cs.IP, "select * from config_server", SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
                Dim col As DataColumn
                For Each col In data.Columns
                    ' These three columns are filled from the thread name and the outcome, not
                    ' from the server's reply.
                    If col.ColumnName.ToLower <> "serverid" AndAlso col.ColumnName.ToLower <> "servername" AndAlso col.ColumnName.ToLower <> "status" Then
                        ' Only the first result row is used. An empty result or a missing column
                        ' throws and becomes an error row.
                        row(col.ColumnName) = dt.Rows(0).Item(col.ColumnName)
                    End If
                Next
                ' "OK" is set last, so a failure anywhere above leaves the failure status instead.
                row("status") = "OK"

            Catch ex As Exception
                SyncLock errors.SyncRoot
                    errors.Add(Thread.CurrentThread.Name & ex.ToString)
                End SyncLock
                row("status") = "Settings failed to be retrieved or saved"
            Finally
                ' Each worker thread adds its own row, so additions to the shared table are
                ' serialized. A thread aborted at the time limit adds none: GetTheInfo adds its
                ' "Timed Out" row.
                SyncLock data.Rows.SyncRoot
                    If (Thread.CurrentThread.ThreadState And ThreadState.AbortRequested) = 0 Then data.Rows.Add(row)
                End SyncLock
            End Try
        Catch ex As Exception
            'Just eat it for now - sloppy - but thread must NEVER blow up
            SyncLock errors.SyncRoot
                'in case it failed we need to mark it for eventual row 
                errors.Add(Thread.CurrentThread.Name & ex.ToString)
            End SyncLock

        End Try

    End Sub
End Class
End Namespace
