' Runs two background maintenance loops on shared threads and provides a small XML escaping
' helper. cleanImages deletes chart images older than three hours, once when its thread starts and
' then roughly every hour. emailReports waits briefly, then repeats a cycle: if the licence is
' Enterprise, it builds a table of configured servers, pings each one, runs ProcessEmailReports
' for each responsive server one at a time, records start and end times, and emails a summary; it
' then sleeps for the configured interval. Each class's start must run before its thread does
' anything, and StopThread sets a shared flag that every sleep loop checks after each sleep.
' xmlSafe converts &, < and > to entities and back.
Imports System
Imports System.Threading
Imports System.Text
Imports System.IO
Imports System.Data
Imports SSWeb.Utility
Imports RalveLia.Config

Namespace SSWeb
Public Class BackgroundTasks
    ''' <summary>
    ''' Set by cleanImages.start before the thread is started, and read by cleanUP on that thread.
    ''' </summary>
    Shared strImagesPath As String

    Public Class cleanImages

        ''' <summary>
        ''' Created once, when the class is initialised. A Thread can be started only once, so after
        ''' StopThread ends it, start finds it no longer Unstarted and does nothing.
        ''' </summary>
        Private Shared thClean As New Thread(New ThreadStart(AddressOf doWork))
        ''' <summary>
        ''' Polled after every 10-second sleep in doWork, so a stop request takes effect within
        ''' about 10 seconds.
        ''' </summary>
        Private Shared abortThread As Boolean = False

        Public Shared Sub start()
            If thClean.ThreadState = ThreadState.Unstarted Then

                abortThread = False

                ' This path has no trailing path separator. cleanUP does nothing while the folder does
                ' not exist.
                strImagesPath = WebSiteConstants.PhysicalChartImagesPathNS

                ' Start the cleanImages thread
                thClean.IsBackground = True
                thClean.Name = "imageCleaner"
                thClean.Start()

            End If
        End Sub

        Public Shared Sub StopThread()
            abortThread = True
        End Sub

        ''' <summary>
        ''' Cleans once straight away, then before each further clean sleeps 361 times for 10
        ''' seconds (i runs 0..360 and the loop exits at 361), which is about 3610 seconds or just
        ''' over an hour.
        ''' </summary>
        Private Shared Sub doWork()
            cleanUP()
            While Not abortThread
                Dim i As Integer = 0
                Do



                    Thread.Sleep(10000)
                    If abortThread Then Exit Sub

                    i = i + 1
                Loop Until i > 360
                cleanUP()

            End While
        End Sub

        ''' <summary>
        ''' Deletes *.jpg files whose last write time is more than 180 minutes in the past. For
        ''' example, a file written at 09:00 and checked at 12:01 is 181 minutes old and is deleted;
        ''' at 12:00 it is exactly 180 and is kept. The per-file Try means a file that cannot be
        ''' read or deleted is skipped and the loop moves on to the next one.
        ''' </summary>
        Private Shared Sub cleanUP()
            If Not System.IO.Directory.Exists(strImagesPath) Then Return

            Dim dirImages As DirectoryInfo = New DirectoryInfo(strImagesPath)
            Dim tmpImg As FileInfo
            Dim tmpTimeDifference As TimeSpan
            Dim CurTime As DateTime
            For Each tmpImg In dirImages.GetFiles("*.jpg")
                Try
                    ' Both the current time and LastWriteTime are in local time, so the difference
                    ' is not affected by the time zone.
                    CurTime = DateTime.Now

                    tmpTimeDifference = CurTime.Subtract(tmpImg.LastWriteTime)

                    If tmpTimeDifference.TotalMinutes > 180 Then
                        tmpImg.Delete()
                    End If
                Catch
                End Try
            Next

        End Sub
    End Class

    Public Class emailReports
        Public Shared startTime As DateTime
        Public Shared endTime As DateTime
        ''' <summary>
        ''' Set after all servers have been processed and compared with startTime to detect an
        ''' over-long run.
        ''' </summary>
        Public Shared checkTime As DateTime
        Private Shared thEmail As New Thread(New ThreadStart(AddressOf doWork))
        Public Shared abortThread As Boolean = False
        ''' <summary>
        ''' Incremented around each ProcessEmailReports.Start call. The wait loop in doWork holds
        ''' off while this value is above zero, so at most one report job runs at a time.
        ''' </summary>
        Private Shared intThreadCount As Integer = 0
        ''' <summary>
        ''' Holds one row per configured server with ServerID, StartTime and EndTime. It is cleared
        ''' and rebuilt on every cycle, and because it is public and shared, other code sees the
        ''' most recent cycle's contents.
        ''' </summary>
        Public Shared dtServers As New DataTable()

        Public Shared Sub start()
            Try

                If thEmail.ThreadState = ThreadState.Unstarted Then

                    abortThread = False


                    thEmail.IsBackground = True
                    thEmail.Name = "emailReports"

                    ' The columns are given no DataType, so they default to String. The UTC times
                    ' and the "ERRORED" text are therefore stored as text. They are added only
                    ' inside the Unstarted branch, so they are added exactly once.
                    Dim serverid As New DataColumn()
                    serverid.ColumnName = "ServerID"
                    Dim colStartTime As New DataColumn()
                    colStartTime.ColumnName = "StartTime"
                    Dim colEndTime As New DataColumn()
                    colEndTime.ColumnName = "EndTime"

                    dtServers.Columns.Add(serverid)
                    dtServers.Columns.Add(colStartTime)
                    dtServers.Columns.Add(colEndTime)

                    ' Start the emailReports thread
                    thEmail.Start()

                End If
            Catch ex As Exception
                Log.Trace(ex)
            End Try
        End Sub

        Public Shared Sub StopThread()
            abortThread = True
            Log.Trace("--------------------- Aborting Email Reports Thread ---------------------", "EmailTracing_Kill.log")
        End Sub

        ''' <summary>
        ''' First makes a short startup delay of 5 × 6 sleeps of 10 ms, about 300 ms. The
        ''' surrounding While runs only once because of the Exit While. The main cycle then follows.
        ''' </summary>
        Private Shared Sub doWork()
            Dim i As Integer = 0
            Dim k As Integer = 0
            While Not abortThread
                i = 0
                Do
                    k = 0
                    Do
                        Thread.Sleep(10)
                        If abortThread Then Exit Sub

                        k = k + 1
                    Loop Until k > 5
                    If abortThread Then Exit Sub

                    i = i + 1
                Loop Until i > 4

                Exit While
            End While

            Log.Trace("Starting Email reports Thread", "EmailTracing_Server.log")


            Dim waitMinutes As Integer
            Dim objConfigSettings As ConfigSettings
            While Not abortThread
                Try
                    If abortThread Then Exit While
                    objConfigSettings = AppConfigFile.Settings

                    ' Non-Enterprise licences skip the reports but still wait for the full
                    ' interval below.
                    If Licensing.Functionality = FunctionalityKeyType.Enterprise Then
                        Dim j As Integer = 0
                        Dim tmpPProcessEmailReports As ProcessEmailReports
                        Dim tmpStarted As Boolean
                        Dim tmpPingable As Boolean

                        'clear datatable
                        dtServers.Clear()

                        ' The server list is read again on every cycle, so servers added to or
                        ' removed from the configuration are picked up on the next pass.
                        Dim arrCurrentTempServers As ConfigServer() = AppConfigFile.GetAllServers()
                        Dim drowEmailServers As DataRow
                        For Each objServer As ConfigServer In arrCurrentTempServers
                            drowEmailServers = dtServers.NewRow()
                            drowEmailServers.Item("ServerID") = objServer.ID
                            dtServers.Rows.Add(drowEmailServers)
                        Next

                        Dim tmpOverTime As Boolean = False
                        j = 0

                        startTime = Now

                        If objConfigSettings.EmailReportsSendErrorEmails Then Gen_Functions.sendErrorEmail("Email Reports Started", Now.ToUniversalTime, "")

                        Log.Trace("--------------------- Starting Reports ---------------------", "EmailTracing_Server.log")
                        For Each tmpRow As DataRow In dtServers.Rows

                            Try
                                tmpStarted = False
                                ' A server that does not answer the ping gets "ERRORED - Not
                                ' Started" in StartTime. Its EndTime stays unset, and no report
                                ' job is run for it.
                                tmpPingable = ServiceCommunication.PingServer(CInt(tmpRow("ServerID")))

                                If Not tmpPingable Then
                                    If objConfigSettings.EmailReportsSendErrorEmails Then Gen_Functions.sendErrorEmail("Server Unresponsive", "Server ID: " & tmpRow("ServerID") & " is unresponsive to pings.", "")
                                    tmpRow("StartTime") = "ERRORED - Not Started"
                                    Continue For
                                End If

                                'If numthreads executing < maxthreads, execute thread
                                'else wait, then check for the opening to fire off this job.

                                Do While (intThreadCount > 0)
                                    ' Waits in 20 ms steps until no other job holds the counter.
                                    ' Exit Sub ends the whole thread if a stop is requested while
                                    ' it waits.
                                    Thread.Sleep(20)
                                    If abortThread Then Exit Sub
                                Loop
                                Try
                                    ' The Finally below decrements the counter even when Start
                                    ' throws, so a failed job cannot leave the wait loop blocked.
                                    Interlocked.Increment(intThreadCount)

                                    tmpRow("StartTime") = Now.ToUniversalTime

                                    tmpPProcessEmailReports = New ProcessEmailReports
                                    ' Any exception from Start is swallowed, so tmpStarted stays
                                    ' False and the row's EndTime is then blanked below.
                                    tmpStarted = tmpPProcessEmailReports.Start(CInt(tmpRow("ServerID")))
                                Catch ex As Exception
                                Finally
                                    Interlocked.Decrement(intThreadCount)
                                    ' Written on every attempt, then replaced with an empty string
                                    ' when the job did not report that it started.
                                    tmpRow("EndTime") = Now.ToUniversalTime
                                End Try

                                If Not tmpStarted Then
                                    tmpRow("EndTime") = ""
                                End If

                                ' This line is logged whether or not Start returned True.
                                Log.Trace("  ~~~~~~~~~~~~~~" & "Server ID: " & tmpRow("ServerID") & " started.", "EmailTracing_Server.log")

                            Catch
                            End Try
                        Next

                        ' Declared inside the cycle, so it is reset each time and at most one
                        ' over-time email is sent per cycle.
                        Dim m_bCurrentEmail_SentMail As Boolean = False

                        Try
                            checkTime = Now
                            ' EmailReportsSendInterval is multiplied by 60 to give a limit in
                            ' minutes. For example, an interval of 2 gives 120, so a run from
                            ' 08:00 to 10:10 (130 minutes) triggers the email. This email is sent
                            ' whatever the EmailReportsSendErrorEmails setting is.
                            Dim TimeLimit As Integer = objConfigSettings.EmailReportsSendInterval * 60
                            Dim ReportGenerationTimeMinutes As Integer = CInt(DateDiff(DateInterval.Minute, startTime, checkTime))
                            If ReportGenerationTimeMinutes > TimeLimit And Not m_bCurrentEmail_SentMail Then
                                Gen_Functions.sendErrorEmail("Email Reports Over Time", "Email Reports have been running longer than time specified.", "")
                                m_bCurrentEmail_SentMail = True
                            End If
                            Thread.Sleep(500)
                        Catch err As Exception
                        End Try


                        ' Builds an HTML summary with one line per server from the table filled
                        ' above. Any cell that was never set appears empty.
                        Dim tmpSB As New StringBuilder()
                        For Each reportRow As DataRow In dtServers.Rows
                            tmpSB.AppendFormat("<b>Server ID:</b> {0} &nbsp;&nbsp;<b>Start Time:</b> {1} &nbsp;&nbsp;<b>End Time:</b> {2}<br>", _
                                               reportRow("ServerID"), reportRow("StartTime"), reportRow("EndTime"))
                        Next


                        If objConfigSettings.EmailReportsSendErrorEmails Then Gen_Functions.sendErrorEmail("Email Reports are finished", tmpSB.ToString(), "")
                        Log.Trace("--------------------- Ending Reports ---------------------", "EmailTracing_Server.log")

                    End If


                    ' Each outer pass sleeps 6 × 10 seconds, or 60 seconds, so the total wait is
                    ' interval × 60 minutes. For example, an interval of 1 gives 60 passes, or one
                    ' hour. Exit While in the loop ends the thread when a stop is requested.
                    waitMinutes = objConfigSettings.EmailReportsSendInterval * 60

                    For i = 0 To waitMinutes - 1
                        Dim sleepCount As Integer = 0
                        sleepCount = 0

                        Do
                            Thread.Sleep(10000)
                            If abortThread Then Exit While

                            sleepCount = sleepCount + 1
                        Loop Until sleepCount > 5
                    Next

                Catch ex As Exception
                    ' After logging the exception, the thread pauses for 2 × 6 × 10 seconds, or 2
                    ' minutes, then retries the cycle instead of waiting the full interval.
                    Log.Trace(ex)
                    Dim pauseCount As Integer = 0
                    Do
                        Dim sleepCount As Integer = 0
                        sleepCount = 0
                        Do
                            Thread.Sleep(10000)
                            If abortThread Then Exit While

                            sleepCount = sleepCount + 1
                        Loop Until sleepCount > 5
                        pauseCount = pauseCount + 1
                    Loop Until pauseCount > 1
                End Try
            End While
        End Sub
    End Class

End Class


Public Class xmlSafe
    ''' <summary>
    ''' &amp; is replaced first so that the &amp; in the entities added for &lt; and &gt; is not
    ''' escaped a second time. For example, "a&lt;b&amp;c" becomes "a&amp;lt;b&amp;amp;c". The input
    ''' must not be Nothing, because IndexOf is called on it.
    ''' </summary>
    Public Shared Function toXML(ByVal tmpString As String) As String
        If tmpString.IndexOf("&") > -1 Then
            tmpString = Replace(tmpString, "&", "&amp;")
        End If
        If tmpString.IndexOf("<") > -1 Then
            tmpString = Replace(tmpString, "<", "&lt;")
        End If
        If tmpString.IndexOf(">") > -1 Then
            tmpString = Replace(tmpString, ">", "&gt;")
        End If
        Return tmpString
    End Function

    ''' <summary>
    ''' &amp;amp; is restored last, so text such as "&amp;amp;lt;" becomes "&amp;lt;" rather than
    ''' "&lt;". This reverses toXML exactly.
    ''' </summary>
    Public Shared Function fromXML(ByVal tmpString As String) As String
        If tmpString.IndexOf("&lt;") > -1 Then
            tmpString = Replace(tmpString, "&lt;", "<")
        End If
        If tmpString.IndexOf("&gt;") > -1 Then
            tmpString = Replace(tmpString, "&gt;", ">")
        End If
        If tmpString.IndexOf("&amp;") > -1 Then
            tmpString = Replace(tmpString, "&amp;", "&")
        End If
        Return tmpString
    End Function
End Class
End Namespace
