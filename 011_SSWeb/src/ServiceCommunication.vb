' Pushes site configuration from this web application to remote servers over .NET Remoting TCP on
' port 50003, and runs remote queries and tasks for callers. A background thread, started once
' with StartThread and stopped through a shared flag, waits 15 seconds and then every 15 minutes
' calls reTransmit. For each configured server, reTransmit checks the server's health, pulls the
' status of all its sites, writes that status into the local site settings, and then sends the
' full site list along with the default settings. The remaining shared methods wrap one remote
' call each in the same pattern: build a proxy, start the call asynchronously, poll it every 5 ms
' against a time limit, and log any failure before replacing it with one generic exception. The
' site-based variants first resolve a site ID to its server's IP, and ExecuteQueryWithCache keeps
' results in the ASP.NET cache for five minutes.
Imports RalveLia.Config.Remoting.Interfaces, RalveLia.Config.Remoting.POCO
Imports System.Threading
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Text

Namespace SSWeb
Public Class ServiceCommunication
    ''' <summary>
    ''' The single worker thread for the whole process, created with the class and running doWork.
    ''' Because a thread object can be started only once, this field limits the class to one worker
    ''' lifetime.
    ''' </summary>
    Private Shared thd As New Threading.Thread(AddressOf doWork)
    ''' <summary>
    ''' Shared stop signal, read by doWork about once a second and between servers' rounds. It is
    ''' set by StopThread and cleared only just before the thread is first started.
    ''' </summary>
    Private Shared abortThread As Boolean = False

    Public Shared Sub StartThread()
        ' The thread can be started only once, so any call after the first start does nothing.
        ' That includes a call after StopThread has ended the thread, so the worker cannot be
        ' restarted within the same process.
        If (thd.ThreadState = Threading.ThreadState.Unstarted) Then
            abortThread = False
            ' A background thread does not keep the process alive when the host shuts down.
            thd.IsBackground = True
            thd.Name = "ServiceCommunication"
            thd.Start()
        End If
    End Sub

    ''' <summary>
    ''' Only requests a stop. The worker notices at its next one-second check, so a reTransmit pass
    ''' that is already running finishes before the thread exits.
    ''' </summary>
    Public Shared Sub StopThread()
        abortThread = True
    End Sub

    ''' <summary>
    ''' Worker loop. It waits in one-second sleeps so a stop request is honoured within about a
    ''' second, runs reTransmit, and then waits 15 minutes measured from the end of that pass, not
    ''' from its start.
    ''' </summary>
    Private Shared Sub doWork()
        Dim ts As TimeSpan
        Dim lastCheck As DateTime = DateTime.Now

        'wait for 15 seconds before we start transmitting
        Do
            If abortThread Then Exit Sub
            Threading.Thread.Sleep(1000)
            ts = DateTime.Now.Subtract(lastCheck)
        Loop Until ts.Seconds >= 15

        'now check every 15 minutes forever
        Dim ex As Exception
        While Not (abortThread)
            Try
                ' Failures that escape reTransmit are logged and swallowed so that one bad pass
                ' never ends the thread, and the next pass still runs 15 minutes later.
                reTransmit()
            Catch ex
                Utility.Log.Trace(ex)
            End Try

            ' The clock restarts after the pass, so a pass that takes 4 minutes puts the start of
            ' the next pass about 19 minutes after the start of this one.
            lastCheck = DateTime.Now
            Do
                If abortThread Then Exit Sub
                Threading.Thread.Sleep(1000)
                ts = DateTime.Now.Subtract(lastCheck)
            Loop Until ts.Minutes >= 15
        End While
    End Sub

    ''' <summary>
    ''' One synchronisation pass over every configured server. Each server is handled in its own Try
    ''' block, so a failure on one server is logged and emailed and the loop moves on to the next.
    ''' Within a server, each site is also handled in its own Try block, so one bad site does not
    ''' stop the status update for the others.
    ''' </summary>
    Private Shared Sub reTransmit()
        Dim servers() As RalveLia.Config.ConfigServer
        Dim siteList As ISiteList
        Dim queryStatus() As QueryStatusReturn
        Dim ex As Exception

        servers = RalveLia.Config.ConfigServer.GetAll()
        ' The defaults string is built once per pass and sent to every server. If building it
        ' failed, it begins with "ERROR: " and is sent that way.
        Dim siteDefaults As String = GetDefaultSettings()

        dim detailString as string
        dim fullUpdateCall as iasyncresult
        dim queryStatusCall as iasyncresult
        dim timeStarted as datetime
        dim timeQuery as datetime
        dim del as RemoteAsyncQueryStatusForAllSites
        dim del2 as RemoteAsyncFullSiteUpdate
        dim site_query_status as QueryStatusReturn
        dim ConfigSite As RalveLia.Config.ConfigSite
        dim ConfigSiteSettings as RalveLia.Config.ConfigSiteSettings
        dim iex as exception
        dim curTime as datetime
        dim timeSpan as timespan
        dim errStr as string
		
		For Each Server As RalveLia.Config.ConfigServer In servers
            Try
                Utility.Log.Trace("Sending site list to " & Server.Name, "ServiceCommunication.log", 1, "", -1)
                ' Activator.GetObject only creates a proxy; no connection is made until the first
                ' remote method call below.
                siteList = CType(Activator.GetObject(GetType(ISiteList), String.Format("tcp://{0}:50003/SiteList", Server.IP)), ISiteList)
                try
                    ' The health check sends its own emails for a paused server or one that cannot
                    ' be contacted. Anything that escapes it, such as a failed server lookup, is
                    ' ignored here so the status pull still runs.
                    getServerStatus(server.id)
                Catch ex
                
                End Try
                
                'possible timeout issues so... we'll try and fix that here
                del = new RemoteAsyncQueryStatusForAllSites(AddressOf siteList.QueryStatusForAllSites)
                ' Asynchronous invocation lets this thread enforce its own 5-minute limit instead
                ' of blocking indefinitely inside the remote call.
                queryStatusCall = del.BeginInvoke(Server.ServiceKey, Nothing, Nothing)
                timeQuery = DateTime.Now
                
                ' Polls every 5 ms. On reaching 5 minutes it throws, which abandons the rest of
                ' this server, including the full site update, and goes to the email handler at
                ' the bottom of the loop.
                do while (not queryStatusCall.IsCompleted())
                    system.Threading.Thread.Sleep(5)
                    
                    'bail on this thread if it's taking too long
                    curTime = DateTime.Now
                    timeSpan = curTime.Subtract(timeQuery)
                    if (timeSpan.Minutes >= 5) then
                        throw new Exception("5 Minute timeout reached getting site status from " & server.Name & " (" & server.IP & ")")
                    end if
                loop
                
                ' EndInvoke returns the remote array or rethrows any exception the remote call
                ' raised, such as an authorization failure.
                queryStatus = del.EndInvoke(queryStatusCall)

                ' Each local site of this server is matched against the remote status by SiteID. A
                ' site with no matching entry keeps its local settings unchanged.
                For Each ConfigSite In Server.GetSites()
                    Try
                        ConfigSiteSettings = ConfigSite.GetSiteSettings

                        ' Sites that are moving are handled separately. The Continue For at the
                        ' end of this block keeps them out of the general status copy below.
                        If ConfigSiteSettings.CurrentAction.ToLower() = "moving" Then
                            Utility.Log.Trace("Site " & ConfigSiteSettings.DomainName & " is moving.  Checking status", "Move.log", 1, "", -1)
                            'site is moving, make sure it is moving
                            For Each site_query_status In queryStatus
                                If site_query_status.SiteID = ConfigSiteSettings.SiteID Then
                                    Utility.Log.Trace("Site " & ConfigSiteSettings.DomainName & " is moving.  Remote status is " & site_query_status.Status & ":" & site_query_status.MoveStatus, "Move.log", 1, "", -1)

                                    ' An empty remote status for a moving site is treated as a
                                    ' finished move. The destination server ID and log paths are
                                    ' promoted to the live fields, and the move-only fields are
                                    ' cleared.
                                    If site_query_status.Status = "" Then
                                        ConfigSiteSettings.MoveStatus = site_query_status.MoveStatus
                                        ConfigSiteSettings.CurrentAction = site_query_status.Status
                                        ConfigSiteSettings.MoveDestIP = ""
                                        ConfigSiteSettings.ServerID = ConfigSiteSettings.MoveServerID
                                        ConfigSiteSettings.MoveServerID = 0
                                        ConfigSiteSettings.SmarterLogPath = ConfigSiteSettings.MoveSmarterLogPath
                                        ConfigSiteSettings.MoveSmarterLogPath = ""
                                        ConfigSiteSettings.LogFilePath = ConfigSiteSettings.MoveLogFilePath
                                        ConfigSiteSettings.MoveLogFilePath = ""
                                        ' The settings are saved before the site record, and both
                                        ' are saved before updateOneSite. That method reloads the
                                        ' site from storage, so it finds the new ServerID and
                                        ' sends the site to the destination server rather than the
                                        ' old one.
                                        ConfigSiteSettings.Save()

                                        ConfigSite.ServerID = ConfigSiteSettings.ServerID
                                        ConfigSite.Save()
                                        updateOneSite(ConfigSite.ID)
                                    Else
                                        ' A status that is not empty means the move is still in
                                        ' progress. Only the status fields are refreshed, and the
                                        ' site stays marked with the remote status until a later
                                        ' pass sees an empty one.
                                        ConfigSiteSettings.CurrentAction = site_query_status.Status
                                        ConfigSiteSettings.MoveStatus = site_query_status.MoveStatus
                                        ConfigSiteSettings.Save()
                                    End If
                                    Exit For
                                End If
                            Next
                            Continue For
                        End If

                        ' The remote status is copied only for sites that are active: the action
                        ' must not be empty, "disabled" or "paused", compared case-insensitively.
                        ' Sites in those three states keep their local action even if the server
                        ' reports something else.
                        If ConfigSiteSettings.CurrentAction.ToLower() <> "" _
                        And ConfigSiteSettings.CurrentAction.ToLower <> "disabled" And ConfigSiteSettings.CurrentAction.ToLower() <> "paused" Then
                            'update the status
                            For Each site_query_status In queryStatus
                                If (site_query_status.SiteID = ConfigSiteSettings.SiteID) Then
                                    ConfigSiteSettings.CurrentAction = site_query_status.Status
                                    ConfigSiteSettings.MoveStatus=site_query_status.MoveStatus
                                    ConfigSiteSettings.Save()
                                    Exit For
                                End If
                            Next
                        End If
                    Catch iex
                        ' A failing site is logged with its server and ID, and the loop continues
                        ' with the next site.
                        utility.Log.Trace("Exception caught** Server " & server.name & " -  Site " & configSite.ID & " - " & iex.ToString(), "SSLog.log", 1, "", -1)
                    End Try
                Next

                ' The site list is rebuilt after the status updates above, so the settings sent to
                ' the server include any statuses and moves just saved.
                detailString = GetSiteList(Server)
                
                del2 = new RemoteAsyncFullSiteUpdate(AddressOf siteList.FullSiteUpdate)
                ' The same 5-minute polling pattern as the status query. A timeout or remote error
                ' lands in the per-server handler below.
                fullUpdateCall = del2.BeginInvoke(Server.ServiceKey, siteDefaults, detailString, Nothing, Nothing)
                timeStarted = DateTime.Now
                
                do while (not fullUpdateCall.IsCompleted())
                    system.Threading.Thread.Sleep(5)
                    curTime = DateTime.Now
                    timeSpan = curTime.Subtract(timeStarted)
                    if (timeSpan.Minutes >= 5) then
                        throw new Exception("5 Minute timeout reached sending sites to " & server.Name & " (" & server.IP & ")")
                    end if
                loop

                del2.EndInvoke(fullUpdateCall)

            Catch ex
                ' Every per-server failure is logged and reported by email. The email text adds a
                ' pointer to the server status page only when the exception message is exactly
                ' "not authorized", compared case-insensitively.
                utility.Log.Trace("Exception caught** Server " & server.name & " - " & ex.ToString(), "SSLog.log", 1, "", -1)
                errStr = "RalveLia: Server " & Server.Name & " could not be contacted. This occurred while updating the site list."
                if (ex.message.ToLower() = "not authorized") then
                    errStr += "  It could be due to an MRS Not Authorized exception, which can be diagnosed on the server status page."
                else
                    errStr += "  Error was: " & ex.message
                end if
                Gen_Functions.sendErrorEmail("RalveLia: Server could not be contacted", errStr)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Checks one server and reports problems only by email; it returns nothing. A server whose
    ''' query returns several rows can produce one "paused" email per row with GatherPaused set.
    ''' </summary>
    Public Shared Sub getServerStatus(ByVal serverID As Integer)

        'This will call the server to see if ralvelia is running
        'and whether gathering is paused

        Dim dt As DataTable
        Dim dr As DataRow
        Dim server As RalveLia.Config.ConfigServer
        Dim strMsg As String
        Dim strSQL As String
        Dim ex As Exception
        Dim SSCfg as RalveLia.Config.ConfigSettings = RalveLia.Config.AppConfigFile.Settings

        ' The lookup sits outside the Try block, so an unknown server ID raises to the caller
        ' instead of sending an email.
        server = RalveLia.Config.ConfigServer.GetOne(serverID)

        strSQL = "select * from server_memory_usage(" & "'" & server.ServiceKey & "')"
        Try
            ' The 15-second limit keeps this check short compared with the 5-minute limits in
            ' reTransmit.
            dt = ExecuteQuery(server.IP, strSQL, 15000)

            For Each dr In dt.Rows
                ' CBool throws for a value it cannot convert, and that exception is handled by the
                ' Catch below like a failed contact.
                If CBool(dr("GatherPaused")) Then
                    strMsg = "RalveLia problem notification: Server " & server.Name & " is paused. If you know are aware of this please ignore this email."
                    Gen_Functions.sendErrorEmail("RalveLia: Server is Paused", strMsg)

                End If

            Next
        Catch ex
            ' Any failure reaches this point, including the generic exception ExecuteQuery throws
            ' for timeouts and remote errors, so it is always reported as "could not be
            ' contacted".
            strMsg = "RalveLia problem notification: Server " & server.Name & " could not be contacted. If you are aware of this please ignore this email."
            Gen_Functions.sendErrorEmail("RalveLia: Server could not be contacted", strMsg)

        End Try

    End Sub

    ''' <summary>
    ''' Returns "not authorized" when the remote call failed with that message, compared
    ''' case-insensitively. It returns an empty string both on success and on any other failure,
    ''' which is only logged.
    ''' </summary>
    Public Shared Function updateOneSite(ByVal SiteID As Integer) As String
    ' This Function passes the site information back to the server that the site is
    ' running on.

        Dim siteList As ISiteList
        Dim siteDefaults As String = GetDefaultSettings()
        Dim ConfigSite As RalveLia.Config.ConfigSite = RalveLia.Config.ConfigSite.GetOne(SiteID)
        ' The "OK: " prefix matches the format GetSiteList uses, but this string carries a single
        ' site's settings.
        Dim siteDetails As String = "OK: " & ConfigSite.GetSiteSettings.ToString
        ' The lookups above sit outside the Try block, so a missing site or server raises to the
        ' caller instead of being logged.
        Dim Server As RalveLia.Config.ConfigServer = RalveLia.Config.ConfigServer.GetOne(ConfigSite.ServerID)

		Utility.Log.Trace("Updating site " & siteID & " on " & server.Name, "ServiceCommunication.log", 1, "", -1)
		
        Try
            'doesn't wait for transmit of all sites communication to return
            siteList = CType(Activator.GetObject(GetType(ISiteList), String.Format("tcp://{0}:50003/SiteList", Server.IP)), ISiteList)


            Dim del As RemoteAsyncDelegateSiteUpdate
            Dim reTransmit As IAsyncResult

            del = new RemoteAsyncDelegateSiteUpdate(AddressOf siteList.SiteUpdate)
            reTransmit = del.BeginInvoke(Server.ServiceKey, siteDefaults, siteDetails, Nothing, Nothing)

            ' This wait ends when the remote call completes or fails, or after 5 minutes, like the
            ' full site update in reTransmit.
            Dim updateStarted As DateTime = DateTime.Now
            Do While Not (reTransmit.IsCompleted)
                System.Threading.Thread.Sleep(5)
                If DateTime.Now.Subtract(updateStarted).TotalMinutes >= 5 Then
                    Throw New Exception("5 Minute timeout reached sending site to " & Server.Name & " (" & Server.IP & ")")
                End If
            Loop
            del.EndInvoke(reTransmit)

        Catch ex As Exception
            utility.Log.Trace(ex)
            
            If( ex.Message.ToLower() = "not authorized" ) then
                return "not authorized"
            end if
        End Try 
        ' Reached after success and after any failure other than "not authorized".
        Return ""
       
    End Function

    ''' <summary>
    ''' Builds the pipe-separated defaults string: "OK: " followed by max months, max megabytes, the
    ''' SMTP server, six comma-joined extension lists, log-file days and log months, with a trailing
    ''' pipe. For example, page extensions ".htm" and ".asp" become ".htm,.asp|".
    ''' </summary>
    Private Shared Function GetDefaultSettings() As String
        Dim strSiteDefaults As String
        Dim sb As StringBuilder
        Dim value As String
        Dim firstOne As Boolean
        Dim ex As Exception
        Dim SSCfg As RalveLia.Config.ConfigSettings = RalveLia.Config.AppConfigFile.Settings

        Try
            sb = New StringBuilder
            sb.Append("OK: ")
            sb.Append(SSCfg.DefaultMaxMonthsHistory.ToString())
            sb.Append("|")
            sb.Append(SSCfg.DefaultMaxSpaceMegs.ToString())
            sb.Append("|")
            ' Commas and pipes inside values are replaced with the exact tokens "@@COMMA@@" and
            ' "@@PIPE", so they cannot be confused with the separators. The receiver has to
            ' reverse these same tokens.
            sb.Append(SSCfg.DefaultSMTPServer.ToString.Replace(",", "@@COMMA@@").Replace("|", "@@PIPE"))
            sb.Append("|")

            firstOne = True
            For Each value In SSCfg.PageExtensions
                ' The flag puts a comma only between items, not before the first one. An empty
                ' list produces nothing, leaving two adjacent pipes.
                If firstOne Then firstOne = False Else sb.Append(",")
                sb.Append(value.Replace(",", "@@COMMA@@").Replace("|", "@@PIPE"))
            Next
            sb.Append("|")

            firstOne = True
            For Each value In SSCfg.DynamicPageExtensions
                If firstOne Then firstOne = False Else sb.Append(",")
                sb.Append(value.Replace(",", "@@COMMA@@").Replace("|", "@@PIPE"))
            Next
            sb.Append("|")

            firstOne = True
            For Each value In SSCfg.DownloadExtensions
                If firstOne Then firstOne = False Else sb.Append(",")
                sb.Append(value.Replace(",", "@@COMMA@@").Replace("|", "@@PIPE"))
            Next
            sb.Append("|")

            firstOne = True
            For Each value In SSCfg.DocumentExtensions
                If firstOne Then firstOne = False Else sb.Append(",")
                sb.Append(value.Replace(",", "@@COMMA@@").Replace("|", "@@PIPE"))
            Next
            sb.Append("|")

            firstOne = True
            For Each value In SSCfg.HackAttemptExtensions
                If firstOne Then firstOne = False Else sb.Append(",")
                sb.Append(value.Replace(",", "@@COMMA@@").Replace("|", "@@PIPE"))
            Next
            sb.Append("|")

            firstOne = True
            For Each value In SSCfg.ImageExtensions
                If firstOne Then firstOne = False Else sb.Append(",")
                sb.Append(value.Replace(",", "@@COMMA@@").Replace("|", "@@PIPE"))
            Next
            sb.Append("|")
            ' These numeric fields are not escaped; only the string fields above are.
            sb.Append(SSCfg.DefaultLogFileDays.ToString)
            sb.Append("|")
            sb.Append(SSCfg.DefaultSmarterLogFileMonths.ToString)
            sb.Append("|")

            strSiteDefaults = sb.ToString()
        Catch ex
            ' Any failure, for example a list setting that is Nothing, replaces the whole string
            ' with "ERROR: " and the message. Callers send this string as it is.
            strSiteDefaults = "ERROR: " & ex.Message
        End Try

        Return strSiteDefaults
    End Function

    ''' <summary>
    ''' Produces "OK: " followed by each site's settings string joined by pipes. Three sites give
    ''' "OK: a|b|c", and a server with no sites gives just "OK: ". Any failure returns "ERROR: " and
    ''' the message instead of raising.
    ''' </summary>
    Private Shared Function GetSiteList(ByVal server As RalveLia.Config.ConfigServer) As String
        Dim sb As New StringBuilder
        Dim ConfigSite As RalveLia.Config.ConfigSite
        Dim listOfSites() As RalveLia.Config.ConfigSite
        Dim iCount As Integer = 0
        Dim ex As Exception

        Try
            listOfSites = server.GetSites()

            sb.Append("OK: ")
            For Each ConfigSite In listOfSites
                ' Sleeps at least 1 ms per site, so building the list takes proportionally longer
                ' for servers with many sites.
                Thread.Sleep(1)
                If iCount > 0 Then sb.Append("|")
                sb.Append(ConfigSite.GetSiteSettings.ToString)
                iCount += 1
            Next
            Return sb.ToString()

        Catch ex
            Return "ERROR: " & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' True only when the version query returns a table within 30 seconds. Every failure, including
    ''' an unknown server ID, gives False instead of an exception.
    ''' </summary>
    Public Shared Function PingServer(ByVal ServerID As Integer) As Boolean
        Dim ofile As DataTable = Nothing
        Dim server As RalveLia.Config.ConfigServer

        Try
            server = RalveLia.Config.ConfigServer.GetOne(ServerID)
            ofile = ExecuteQuery(server.IP, "select * from version_info", 30000)
        Catch
            Return False
        End Try

        ' ExecuteQuery throws rather than returning Nothing, so in practice this returns True
        ' whenever no exception occurred.
        Return Not ofile Is Nothing
    End Function

    ''' <summary>
    ''' Same check as PingServer, but it takes an address directly, so it can test a server that is
    ''' not yet in the configuration.
    ''' </summary>
    Public Shared Function PingServerByIP(ByVal ServerIP As String) As Boolean
        Dim ofile As DataTable = Nothing

        Try
            ofile = ExecuteQuery(ServerIP, "select * from version_info", 30000)
        Catch
            Return False
        End Try

        Return Not ofile Is Nothing
    End Function

    ''' <summary>
    ''' Starts a remote task and returns the string reply unchanged; GetTaskStatus, GetTaskResults
    ''' and AbortTask take a ticket string. Every failure is logged with the host and elapsed time
    ''' and then replaced by one generic exception, so callers cannot tell a timeout from a remote
    ''' error.
    ''' </summary>
    Public Shared Function StartTask(ByVal ServerIPOrName As String, ByVal Query As String, ByVal timeoutMS As Integer) As String
        Dim t As New Utility.Timing()
        Dim taskObj As ITask
        Dim rcsp As IDictionary
        Dim output As String
        Dim taskServer As String = String.Format("tcp://{0}:50003/SSQuery", ServerIPOrName)

        ' Task calls use the same endpoint name as queries, SSQuery, cast to a different
        ' interface.
        taskObj = CType(Activator.GetObject(GetType(ITask), taskServer), ITask)
        rcsp = ChannelServices.GetChannelSinkProperties(taskObj)
        ' The channel timeout is set when the channel sink supports it. A NotSupportedException is
        ' ignored, which leaves only the polling limit below.
        Try : rcsp("timeout") = timeoutMS : Catch ex As NotSupportedException : End Try

        Try
            t.StartTiming()

            'Running asynch delegate
            Dim del As New RemoteAsyncDelegateTask(AddressOf taskObj.StartTask)
            Dim TaskCall As IAsyncResult = del.BeginInvoke(Query, Nothing, Nothing)
            Dim StartTime As DateTime = DateTime.Now()

            ' The loop ends either when the call completes or once the elapsed time passes
            ' timeoutMS.
            Do While (Not TaskCall.IsCompleted) And (DateTime.Now().Subtract(StartTime).TotalMilliseconds <= timeoutMS)
                System.Threading.Thread.Sleep(5)
            Loop

            ' Elapsed time is checked again after the loop, so a call that finishes just after the
            ' limit is still treated as a timeout and its result is discarded.
            If (DateTime.Now().Subtract(StartTime).TotalMilliseconds > timeoutMS) Then Throw New System.Exception("Query timed out")
            output = del.EndInvoke(TaskCall)
            t.StopTiming()

        Catch ex As Exception
            Dim sMessage As String = String.Format("{0}|Failed:{1}|Start {2}", ServerIPOrName, t.TotalMilliseconds, Query)
            utility.Log.Trace(ex.Message & " - " & sMessage, "SSLog.log", 1, "", -1)
            Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")

        End Try

        ' An empty or Nothing reply is treated as a failure, with the same generic message.
        If output Is Nothing OrElse output.Length = 0 Then Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")
        Return output
    End Function

    ''' <summary>
    ''' The multiplication turns QueryTimeout, used here as minutes, into milliseconds; for example,
    ''' 2 becomes 120000. All the two-argument overloads below use the same default.
    ''' </summary>
    Public Shared Function StartTask(ByVal ServerIPOrName As String, ByVal Query As String) As String
        Return StartTask(ServerIPOrName, Query, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
    End Function

    ''' <summary>
    ''' CInt throws for a non-numeric site ID. That error, a missing site and any failure inside
    ''' StartTask are all logged and replaced with the same generic exception.
    ''' </summary>
    Public Shared Function StartTaskOnSite(ByVal SiteID As String, ByVal Query As String) As String
        Dim SS As RalveLia.Config.ConfigSite
        Dim Server As RalveLia.Config.ConfigServer

        Try
            SS = RalveLia.Config.ConfigSite.GetOne(CInt(SiteID))
            Server = SS.GetServer
            Return StartTask(Server.IP, Query, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
        Catch ex As Exception
            Utility.Log.Trace(ex.Message, "SSLog.log", 1, "", -1)
            Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")
        End Try
    End Function

    ''' <summary>
    ''' Identical in pattern to StartTask, but it sends a ticket to the remote GetTaskStatus and
    ''' labels failures "Status" in the log.
    ''' </summary>
    Public Shared Function GetTaskStatus(ByVal ServerIPOrName As String, ByVal Ticket As String, ByVal timeoutMS As Integer) As String
        Dim t As New Utility.Timing()
        Dim taskObj As ITask
        Dim rcsp As IDictionary
        Dim output As String
        Dim taskServer As String = String.Format("tcp://{0}:50003/SSQuery", ServerIPOrName)

        taskObj = CType(Activator.GetObject(GetType(ITask), taskServer), ITask)
        rcsp = ChannelServices.GetChannelSinkProperties(taskObj)
        Try : rcsp("timeout") = timeoutMS : Catch ex As NotSupportedException : End Try

        Try
            t.StartTiming()

            'Running asynch delegate
            Dim del As New RemoteAsyncDelegateTask(AddressOf taskObj.GetTaskStatus)
            Dim StatusCall As IAsyncResult = del.BeginInvoke(Ticket, Nothing, Nothing)
            Dim StartTime As DateTime = DateTime.Now()

            Do While (Not StatusCall.IsCompleted) And (DateTime.Now().Subtract(StartTime).TotalMilliseconds <= timeoutMS)
                System.Threading.Thread.Sleep(5)
            Loop

            If (DateTime.Now().Subtract(StartTime).TotalMilliseconds > timeoutMS) Then Throw New System.Exception("Query timed out")
            output = del.EndInvoke(StatusCall)
            t.StopTiming()

        Catch ex As Exception
            Dim sMessage As String = String.Format("{0}|Failed:{1}|Status {2}", ServerIPOrName, t.TotalMilliseconds, Ticket)
            utility.Log.Trace(ex.Message & " - " & sMessage, "SSLog.log", 1, "", -1)
            Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")
        End Try

        ' An empty status string counts as a failure, the same as an empty StartTask reply.
        If output Is Nothing OrElse output.Length = 0 Then Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")
        Return output
    End Function

    Public Shared Function GetTaskStatus(ByVal ServerIPOrName As String, ByVal Ticket As String) As String
        Return GetTaskStatus(ServerIPOrName, Ticket, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
    End Function

    Public Shared Function GetTaskStatusOnSite(ByVal SiteID As String, ByVal Ticket As String) As String
        Dim SS As RalveLia.Config.ConfigSite
        Dim Server As RalveLia.Config.ConfigServer

        Try
            SS = RalveLia.Config.ConfigSite.GetOne(CInt(SiteID))
            Server = SS.GetServer
            Return GetTaskStatus(Server.IP, Ticket, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
        Catch ex As Exception
            Utility.Log.Trace(ex.Message, "SSLog.log", 1, "", -1)
            Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataSet. Unlike the string calls, an empty DataSet is accepted; only Nothing is
    ''' treated as a failure.
    ''' </summary>
    Public Shared Function GetTaskResults(ByVal ServerIPOrName As String, ByVal Ticket As String, ByVal timeoutMS As Integer) As DataSet
        Dim t As New Utility.Timing()
        Dim taskObj As ITask
        Dim rcsp As IDictionary
        Dim output As DataSet
        Dim taskServer As String = String.Format("tcp://{0}:50003/SSQuery", ServerIPOrName)

        taskObj = CType(Activator.GetObject(GetType(ITask), taskServer), ITask)
        rcsp = ChannelServices.GetChannelSinkProperties(taskObj)
        Try : rcsp("timeout") = timeoutMS : Catch ex As NotSupportedException : End Try

        Try
            t.StartTiming()

            'Running asynch delegate
            Dim del As New RemoteAsyncDelegateTaskResults(AddressOf taskObj.GetTaskResults)
            Dim ResultsCall As IAsyncResult = del.BeginInvoke(Ticket, Nothing, Nothing)
            Dim StartTime As DateTime = DateTime.Now()

            Do While (Not ResultsCall.IsCompleted) And (DateTime.Now().Subtract(StartTime).TotalMilliseconds <= timeoutMS)
                System.Threading.Thread.Sleep(5)
            Loop

            If (DateTime.Now().Subtract(StartTime).TotalMilliseconds > timeoutMS) Then Throw New System.Exception("Query timed out")
            output = del.EndInvoke(ResultsCall)
            t.StopTiming()

        Catch ex As Exception
            Dim sMessage As String = String.Format("{0}|Failed:{1}|Results {2}", ServerIPOrName, t.TotalMilliseconds, Ticket)
            utility.Log.Trace(ex.Message & " - " & sMessage, "SSLog.log", 1, "", -1)
            Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")
        End Try

        If output Is Nothing Then Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")
        Return output
    End Function

    Public Shared Function GetTaskResults(ByVal ServerIPOrName As String, ByVal Ticket As String) As DataSet
        Return GetTaskResults(ServerIPOrName, Ticket, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
    End Function

    Public Shared Function GetTaskResultsOnSite(ByVal SiteID As String, ByVal Ticket As String) As DataSet
        Dim SS As RalveLia.Config.ConfigSite
        Dim Server As RalveLia.Config.ConfigServer

        Try
            SS = RalveLia.Config.ConfigSite.GetOne(CInt(SiteID))
            Server = SS.GetServer
            Return GetTaskResults(Server.IP, Ticket, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
        Catch ex As Exception
            Utility.Log.Trace(ex.Message, "SSLog.log", 1, "", -1)
            Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")
        End Try
    End Function

    ''' <summary>
    ''' Has no return value. Success means the remote abort finished within timeoutMS; any failure,
    ''' including a timeout, raises the generic exception.
    ''' </summary>
    Public Shared Sub AbortTask(ByVal ServerIPOrName As String, ByVal Ticket As String, ByVal timeoutMS As Integer)
        Dim t As New Utility.Timing()
        Dim taskObj As ITask
        Dim rcsp As IDictionary
        Dim taskServer As String = String.Format("tcp://{0}:50003/SSQuery", ServerIPOrName)

        taskObj = CType(Activator.GetObject(GetType(ITask), taskServer), ITask)
        rcsp = ChannelServices.GetChannelSinkProperties(taskObj)
        Try : rcsp("timeout") = timeoutMS : Catch ex As NotSupportedException : End Try

        Try
            t.StartTiming()

            'Running asynch delegate
            Dim del As New RemoteAsyncDelegateTaskAbort(AddressOf taskObj.AbortTask)
            Dim AbortCall As IAsyncResult = del.BeginInvoke(Ticket, Nothing, Nothing)
            Dim StartTime As DateTime = DateTime.Now()

            Do While (Not AbortCall.IsCompleted) And (DateTime.Now().Subtract(StartTime).TotalMilliseconds <= timeoutMS)
                System.Threading.Thread.Sleep(5)
            Loop

            If (DateTime.Now().Subtract(StartTime).TotalMilliseconds > timeoutMS) Then Throw New System.Exception("Query timed out")
            ' EndInvoke is still called so that an exception raised on the remote side reaches the
            ' handler below.
            del.EndInvoke(AbortCall)
            t.StopTiming()

        Catch ex As Exception
            Dim sMessage As String = String.Format("{0}|Failed:{1}|Abort {2}", ServerIPOrName, t.TotalMilliseconds, Ticket)
            utility.Log.Trace(ex.Message & " - " & sMessage, "SSLog.log", 1, "", -1)
            Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")
        End Try
    End Sub

    Public Shared Sub AbortTask(ByVal ServerIPOrName As String, ByVal Ticket As String)
        AbortTask(ServerIPOrName, Ticket, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
    End Sub

    Public Shared Sub AbortTaskOnSite(ByVal SiteID As String, ByVal Ticket As String)
        Dim SS As RalveLia.Config.ConfigSite
        Dim Server As RalveLia.Config.ConfigServer

        Try
            SS = RalveLia.Config.ConfigSite.GetOne(CInt(SiteID))
            Server = SS.GetServer
            AbortTask(Server.IP, Ticket, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
        Catch ex As Exception
            Utility.Log.Trace(ex.Message, "SSLog.log", 1, "", -1)
            Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")
        End Try
    End Sub

    ''' <summary>
    ''' Runs query text on the remote server and returns one DataTable. It is the common path behind
    ''' PingServer, getServerStatus and the cached and site-based query helpers, and it never
    ''' returns Nothing: a missing table raises the generic exception.
    ''' </summary>
    Public Shared Function ExecuteQuery(ByVal ServerIPOrName As String, ByVal Query As String, ByVal timeoutMS As Integer) As System.Data.DataTable
        Dim t As New Utility.Timing()
        Dim queryObj As IQuery
        Dim rcsp As IDictionary
        Dim output As DataTable
        Dim queryServer As String = String.Format("tcp://{0}:50003/SSQuery", ServerIPOrName)
        queryObj = CType(Activator.GetObject(GetType(IQuery), queryServer), IQuery)
        rcsp = ChannelServices.GetChannelSinkProperties(queryObj)
        Try : rcsp("timeout") = timeoutMS : Catch ex As NotSupportedException : End Try

        Try
            t.StartTiming()

            'Running asynch delegate
            Dim del As New RemoteAsyncDelegate(AddressOf queryObj.ExecuteReturnDataTable)
            Dim DBCall As IAsyncResult = del.BeginInvoke(Query, Nothing, Nothing)
            Dim StartTime As DateTime = DateTime.Now()

            Do While (Not DBCall.IsCompleted) And (DateTime.Now().Subtract(StartTime).TotalMilliseconds <= timeoutMS)
                System.Threading.Thread.Sleep(5)
            Loop

            If (DateTime.Now().Subtract(StartTime).TotalMilliseconds > timeoutMS) Then Throw New System.Exception("Query timed out")
            ' EndInvoke rethrows remote errors such as SQL failures. The handler below logs them
            ' together with the full query text.
            output = del.EndInvoke(DBCall)
            t.StopTiming()

        Catch ex As Exception
            Dim sMessage As String = String.Format("{0}|Failed:{1}|{2}", ServerIPOrName, t.TotalMilliseconds, Query)
            utility.Log.Trace(ex.Message & " - " & sMessage, "SSLog.log", 1, "", -1)
            Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")
        End Try

        If output Is Nothing Then Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")
        Return output
    End Function

    ''' <summary>
    ''' Uses the default timeout built from QueryTimeout, in milliseconds, as in the task overloads.
    ''' </summary>
    Public Shared Function ExecuteQuery(ByVal ServerIPOrName As String, ByVal Query As String) As System.Data.DataTable
        Return ExecuteQuery(ServerIPOrName, Query, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
    End Function

    ''' <summary>
    ''' Needs HttpContext.Current, so it can be used only while a web request is being handled. A
    ''' cache miss runs the query and stores the table for five minutes from the time it is
    ''' inserted.
    ''' </summary>
    Public Shared Function ExecuteQueryWithCache(ByVal ServerIPOrName As String, ByVal Query As String) As System.Data.DataTable
        Dim output As DataTable
        ' The key holds the lower-cased server and query text. The same text run against the same
        ' server, even differing only in case, shares one cached table.
        Dim cache As String = "Query: " + ServerIPOrName.ToLower + ": " + Query.ToLower

        output = CType(System.Web.HttpContext.Current.Cache(cache), DataTable)
        If (output Is Nothing) Then
            output = ExecuteQuery(ServerIPOrName, Query, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
            ' Absolute expiry with no sliding window: repeated reads do not extend the five
            ' minutes. Low priority lets the cache evict the entry early under memory pressure.
            System.Web.HttpContext.Current.Cache.Insert(cache, output, Nothing, DateTime.Now.AddMinutes(5), TimeSpan.Zero, System.Web.Caching.CacheItemPriority.Low, Nothing)
        End If

        If (output Is Nothing) Then Return Nothing
        ' A copy is returned so that callers can change their table without changing the cached
        ' one that later callers will read.
        Return output.Copy
    End Function

    ''' <summary>
    ''' Resolves the site to its server's IP and runs an uncached query with the default timeout.
    ''' Any failure becomes the same generic exception after logging.
    ''' </summary>
    Public Shared Function ExecuteQueryOnSite(ByVal SiteID As String, ByVal Query As String) As System.Data.DataTable
        Dim SS As RalveLia.Config.ConfigSite
        Dim Server As RalveLia.Config.ConfigServer

        Try
            SS = RalveLia.Config.ConfigSite.GetOne(CInt(SiteID))
            Server = SS.GetServer
            Return ExecuteQuery(Server.IP, Query, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
        Catch ex As Exception
            Utility.Log.Trace(ex.Message, "SSLog.log", 1, "", -1)
            Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")
        End Try
    End Function

    ''' <summary>
    ''' Like ExecuteQueryOnSite, but it goes through the cache. The cache key uses the server IP, so
    ''' sites on the same server share cached results for the same query text.
    ''' </summary>
    Public Shared Function ExecuteQueryOnSiteWithCache(ByVal SiteID As String, ByVal Query As String) As System.Data.DataTable
        Dim SS As RalveLia.Config.ConfigSite
        Dim Server As RalveLia.Config.ConfigServer

        Try
            SS = RalveLia.Config.ConfigSite.GetOne(CInt(SiteID))
            Server = SS.GetServer
            Return ExecuteQueryWithCache(Server.IP, Query)
        Catch ex As Exception
            Utility.Log.Trace(ex.Message, "SSLog.log", 1, "", -1)
            Throw New Exception("There was a problem retrieving the information from the remote web server. Please contact support.")
        End Try
    End Function

    ''' <summary>
    ''' These delegates match the signatures of the remote interface methods so that BeginInvoke and
    ''' EndInvoke can run those methods asynchronously under the polling limits above.
    ''' </summary>
    Public Delegate Function RemoteAsyncDelegate(ByVal queryText As String) As DataTable
    Public Delegate Sub RemoteAsyncDelegateSiteUpdate(ByVal AuthString As String, ByVal SiteDefaults As String, ByVal SiteDetails As String)
    Public Delegate Function RemoteAsyncDelegateTask(ByVal queryText As String) As String
    Public Delegate Sub RemoteAsyncDelegateTaskAbort(ByVal Ticket As String)
    Public Delegate Function RemoteAsyncDelegateTaskResults(ByVal Ticket As String) As DataSet
    Public Delegate Sub RemoteAsyncFullSiteUpdate(ByVal AuthString As String, ByVal SiteDefaults As String, ByVal SiteDetails As String)
    ''' <summary>
    ''' Used by reTransmit. It returns one status entry per remote site, which is matched to local
    ''' settings by SiteID.
    ''' </summary>
    Public Delegate Function RemoteAsyncQueryStatusForAllSites(ByVal AuthString As String) As QueryStatusReturn()

End Class
End Namespace
