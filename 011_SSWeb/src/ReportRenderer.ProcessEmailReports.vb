' Runs scheduled email reports, and supplies unique suffixes for chart image files. GetImageEnding
' returns an underscore plus a GUID and, once its shared counter reaches 1000, sweeps the chart
' image folder for files older than 30 minutes. ProcessEmailReports walks sites, then their users,
' then each user's scheduled reports. It picks daily, weekly or monthly ones by Frequency, renders
' and mails them through ReportRenderer.generateEmailReport, stamps each sent report's Day, saves
' the user and pings the server before moving on. Start covers every site on a server with
' duplicate-send guards; checkReportsSite covers one site without them, and openSitesTest only
' walks the same data with pauses.
Imports System.Collections.Generic
Imports System.Web.UI
Imports EvbeDex.WebControls
Imports EvbeDex.Licensing
Imports System.Threading
Imports RalveLia.Config


Namespace SSWeb


    Partial Public Class ReportRenderer

        ' Shared stuff made thread-safe


        Public Shared Function GetImageEnding() As String
            ' Counts calls across all requests; once it reaches 1000, every call checks whether
            ' the folder sweep below should run.
            FileCounter += 1

            If FileCounter >= 1000 Then
                ' Double-checked locking: only one caller sweeps at a time, and the count is read
                ' again inside the lock before scanning.
                SyncLock FileCounterLocker
                    If FileCounter >= 1000 Then
                        ' Age is judged by last write time, so a file written 29 minutes ago
                        ' survives and one written 30 or more minutes ago is deleted.
                        Dim dir As New IO.DirectoryInfo(SSWeb.Utility.WebSiteConstants.PhysicalChartImagesPath)
                        For Each file As IO.FileInfo In dir.GetFiles
                            ' A failure on any single file is swallowed so the sweep carries on
                            ' with the rest of the folder.
                            Try
                                Dim sp As TimeSpan = DateTime.Now.Subtract(file.LastWriteTime)
                                If sp.TotalMinutes >= 30 Then
                                    file.Delete()
                                End If
                            Catch
                            End Try
                        Next
                    End If
                End SyncLock
            End If

            ' The suffix does not come from the counter; a fresh GUID in its default hyphenated
            ' form gives "_" followed by 36 characters, unique per call.
            Return "_" & Guid.NewGuid.ToString
        End Function

    End Class

    ''' <summary>
    ''' Email report scheduler; its checks run synchronously on the calling thread and sleep between
    ''' steps to pace the work.
    ''' </summary>
    Public Class ProcessEmailReports

        Public errors As SortedList

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns True when every site was processed, even if some sites logged errors. Returns
        ''' False when the server stops answering pings or an error escapes the per-site handlers.
        ''' </summary>
        Public Function Start(ByVal serverID As Integer) As Boolean
            Return checkReportsServer(serverID)
        End Function

        Private Function checkReportsServer(ByVal serverID As Integer) As Boolean

            ' Settings are read once per run and supply the pause length and whether error emails
            ' are sent.
            Dim settings As ConfigSettings = AppConfigFile.Settings

            Try
                Dim tzList As New TimeZoneList
                ' Each site is handled inside its own Try, so one site's failure is logged and the
                ' loop continues with the next site.
                For Each Site As ConfigSite In ConfigSite.GetAllForServer(serverID)

                    Try

                        Dim SiteID As Integer = Site.ID
                        Dim SiteSettings As ConfigSiteSettings = ConfigSiteSettings.GetOne(SiteID)
                        ' Offset in minutes added to UTC to get site-local time, e.g. -300 turns
                        ' 14:00 UTC into 09:00.
                        Dim timeZone As Integer = TimeZoneList.GetOne(SiteSettings.TimeZoneID).MinuteOffset

                        Dim SiteDayOfWeek As String
                        Dim SiteDayOfMonthIsLastDay As Integer
                        ' SiteTime is UTC shifted by the site offset. SiteTimeAt12AM is UTC
                        ' midnight plus 120 minutes, i.e. 02:00 on the UTC date, with no offset
                        ' applied.
                        Dim SiteTime As Date = DateTime.Now.ToUniversalTime.AddMinutes(timeZone)
                        ' Reports are processed only when SiteTime is later than this. With offset
                        ' -300 at 06:00 UTC, SiteTime is 01:00 and the site is skipped; at 08:00
                        ' UTC it is 03:00 and passes.
                        Dim SiteTimeAt12AM As Date = DateTime.Now.ToUniversalTime.Date.AddMinutes(120)
                        Dim timeDiff As Integer = DateDiff(DateInterval.Hour, SiteTimeAt12AM, SiteTime)


                        '********************************************************************************************
                        'Begin Email Report Section
                        '********************************************************************************************
                        If SiteTime > SiteTimeAt12AM Then
                            ' Errors from loading users, saving them or pinging land in the catch
                            ' below, which logs the site and moves on to the next one.
                            Try

                                For Each user As ConfigUser In ConfigUser.GetAllForSite(Site.ID)

                                    'If the user is done with their reports then move on....
                                    For Each sr As ConfigScheduledReport In user.ScheduledReports

                                        ' When the background task has asked to abort, remaining
                                        ' reports are skipped without sending, but the user is
                                        ' still saved and the server still pinged.
                                        If Not BackgroundTasks.emailReports.abortThread Then

                                            Dim frequency As Integer = sr.Frequency
                                            ' Day holds when this report last went out, in
                                            ' site-local time. Comparing its date with today's
                                            ' site-local date stops a second send on the same
                                            ' local day.
                                            Dim dayday As Date = sr.Day
                                            ' These day values come from the UTC clock, not site
                                            ' time, so the weekly and monthly checks follow the
                                            ' UTC calendar.
                                            SiteDayOfMonthIsLastDay = System.DateTime.DaysInMonth(DateTime.Now.ToUniversalTime.Year, DateTime.Now.ToUniversalTime.Month)
                                            ' Assigning the DayOfWeek enum to a String stores its
                                            ' numeric value, so Monday becomes "1" for the weekly
                                            ' check.
                                            SiteDayOfWeek = DateTime.Now.ToUniversalTime.DayOfWeek

                                            ' A failure on one report is logged and optionally
                                            ' emailed, then the loop moves on to that user's next
                                            ' report.
                                            Try
                                                ' Frequency picks the schedule: 1 is daily, 7 weekly
                                                ' and 30 monthly; any other value only pauses.
                                                Select Case frequency
                                                    Case 1 'Daily
                                                        If Not dayday.Date = DateTime.Now.ToUniversalTime.AddMinutes(timeZone).Date Then

                                                            'Daily Report!!

                                                            Dim report As New ConfigReport()
                                                            ' The new ConfigReport is replaced at once by the
                                                            ' looked-up report. If the lookup yields Nothing,
                                                            ' reading subReportName throws and the catch below
                                                            ' records it.
                                                            report = ConfigReport.GetReport(sr.SubReportName, sr.Custom, user)

                                                            Dim weekDayReportSubject As String = Site.Name & " - [Daily] " & report.subReportName

                                                            ' The daily range starts and ends on yesterday's UTC
                                                            ' date, so it covers one full prior day. The 1 after
                                                            ' the row count matches the frequency.
                                                            Dim tmpErrors As String = ReportRenderer.generateEmailReport(serverID, report, user, DateAdd(DateInterval.Day, -1, DateTime.Now.ToUniversalTime.Date), DateAdd(DateInterval.Day, -1, DateTime.Now.ToUniversalTime.Date), user.SiteID, user.DefaultRowCount, 1, sr.ShowCharts, weekDayReportSubject)

                                                            ' The date check above reads this stamp on the next
                                                            ' run. It is only persisted when user.Save runs
                                                            ' after all of this user's reports.
                                                            sr.Day = DateTime.Now.ToUniversalTime.AddMinutes(timeZone)

                                                            If report IsNot Nothing Then
                                                                report = Nothing
                                                            End If

                                                        End If
                                                    Case 7

                                                        ' Weekly reports go out only when the UTC day is
                                                        ' Monday, and still at most once per site-local
                                                        ' date.
                                                        If SiteDayOfWeek = "1" Then 'Weekly

                                                            If Not dayday.Date = DateTime.Now.ToUniversalTime.AddMinutes(timeZone).Date Then

                                                                'Weekly Report!!
                                                                Dim report As New ConfigReport()
                                                                report = ConfigReport.GetReport(sr.SubReportName, sr.Custom, user)

                                                                Dim weekDayReportSubject As String = Site.Name & " - [Weekly] " & report.subReportName

                                                                ' The range runs from seven days ago through
                                                                ' yesterday, so on a Monday it covers the previous
                                                                ' Monday to Sunday.
                                                                Dim tmpErrors As String = ReportRenderer.generateEmailReport(serverID, report, user, DateAdd(DateInterval.Day, -7, DateTime.Now.ToUniversalTime.Date), DateAdd(DateInterval.Day, -1, DateTime.Now.ToUniversalTime.Date), user.SiteID, user.DefaultRowCount, 7, sr.ShowCharts, weekDayReportSubject)

                                                                sr.Day = DateTime.Now.ToUniversalTime.AddMinutes(timeZone)

                                                                If report IsNot Nothing Then
                                                                    report = Nothing
                                                                End If
                                                            End If

                                                        End If

                                                    Case 30
                                                        ' Monthly reports fire only on the first day of the
                                                        ' UTC month.
                                                        If DateTime.Now.ToUniversalTime.Day = 1 Then
                                                            If Not dayday.Date = DateTime.Now.ToUniversalTime.AddMinutes(timeZone).Date Then

                                                                'Monthly Report!!

                                                                Dim report As New ConfigReport()
                                                                report = ConfigReport.GetReport(sr.SubReportName, sr.Custom, user)

                                                                Dim monthlyReportSubject As String = Site.Name & " - [Monthly] " & report.subReportName

                                                                ' Going back one month from the 1st gives the 1st of
                                                                ' the previous month, and the end is yesterday, so
                                                                ' the range is exactly the previous calendar month.
                                                                Dim tmpErrors As String = ReportRenderer.generateEmailReport(serverID, report, user, DateAdd(DateInterval.Month, -1, DateTime.Now.ToUniversalTime.Date), DateAdd(DateInterval.Day, -1, DateTime.Now.ToUniversalTime.Date), user.SiteID, user.DefaultRowCount, 30, sr.ShowCharts, monthlyReportSubject)

                                                                sr.Day = DateTime.Now.ToUniversalTime.AddMinutes(timeZone)

                                                                If report IsNot Nothing Then
                                                                    report = Nothing
                                                                End If
                                                            End If
                                                        End If
                                                    Case Else
                                                        ' Unknown frequencies just pause for the configured
                                                        ' time, which slows the loop rather than failing it.
                                                        Threading.Thread.Sleep(settings.EmailReportsSleepTime)
                                                End Select

                                            Catch ex As Exception
                                                ' The log entry names the site and user. fullerrMsg
                                                ' adds the inner exception's text when there is one,
                                                ' and the logged line wraps it in the same prefix
                                                ' again.
                                                Dim errMsg() As String = {"SiteID: ", Site.ID.ToString(), " Username: ", user.UserName, " ERROR: ", ex.ToString()}
                                                Dim fullerrMsg As String = String.Concat(errMsg)
                                                If ex.InnerException IsNot Nothing Then fullerrMsg &= ex.InnerException.ToString()
                                                Dim Errmsg2() As String = {"SiteID: ", Site.ID.ToString(), " Username: ", user.UserName, " ERROR: ", fullerrMsg}


                                                Utility.Log.Trace(String.Concat(Errmsg2), "EmailReportExceptions.log", 1, "", -1)

                                                ' Error emails for single reports depend only on
                                                ' EmailReportsSendErrorEmails, while the catches
                                                ' further down also require a ProblemEmailAddress.
                                                If settings.EmailReportsSendErrorEmails Then Gen_Functions.sendErrorEmail("Email Report Error - " & Site.ID.ToString(), fullerrMsg, String.Concat({Site.ID.ToString(), " - ", user.UserName, " - ", sr.SubReportName}))
                                            End Try

                                        End If

                                    Next

                                    ' Pauses between users; saving the user afterwards writes back
                                    ' the Day stamps set above.
                                    Threading.Thread.Sleep(settings.EmailReportsSleepTime)

                                    user.Save()
                                    Threading.Thread.Sleep(5)

                                    ' A failed ping ends the whole run with False, leaving the
                                    ' remaining users and sites for the next call.
                                    Dim success As Boolean = ServiceCommunication.PingServer(serverID)

                                    'If the web server becomes unresponsive tell the admin.
                                    If success = False Then
                                        If settings.EmailReportsSendErrorEmails Then Gen_Functions.sendErrorEmail("Server Unresponsive", "Server ID: " & serverID & " is unresponsive to pings.", "")
                                        Return False
                                    End If
                                Next
                            Catch ex As Exception
                                ' Logs the failure and optionally emails it, then falls through to
                                ' the next site.
                                Utility.Log.Trace("EXCEPTION: SiteID: " & Site.ID.ToString() & " ERROR: " & ex.ToString(), "EmailReportExceptions.log", 1, "", -1)
                                If settings.EmailReportsSendErrorEmails And Not settings.ProblemEmailAddress = "" Then
                                    Gen_Functions.sendErrorEmail("Email Report Error - " & Site.ID.ToString(), ex.ToString, Site.ID.ToString())
                                End If

                            End Try
                        End If

                        'End Email Report Section
                        '********************************************************************************************

                        Threading.Thread.Sleep(5)

                    Catch ex As Exception
                        Utility.Log.Trace("EXCEPTION: SiteID: " & Site.ID.ToString() & " ERROR: " & ex.ToString(), "EmailReportExceptions.log", 1, "", -1)
                        If settings.EmailReportsSendErrorEmails And Not settings.ProblemEmailAddress = "" Then
                            Gen_Functions.sendErrorEmail("Email Report Error - " & Site.ID.ToString(), ex.Message, Site.ID.ToString())
                        End If

                    End Try
                Next
            Catch ex As Exception
                ' Only failures outside the per-site handlers, such as loading the site list,
                ' reach here and make Start return False.
                Utility.Log.Trace("ERROR: " & ex.ToString(), "EmailReportExceptions.log", 1, "", -1)
                If settings.EmailReportsSendErrorEmails And Not settings.ProblemEmailAddress = "" Then
                    Gen_Functions.sendErrorEmail("Email Report Error", ex.Message, "")
                End If
                Return False
            End Try
            Return True
        End Function


        ''' <summary>
        ''' Sends one site's reports on demand, taking the server from the site record. Returns
        ''' False if the site can't be loaded, the server fails a ping or an error escapes;
        ''' exceptions are logged but produce no error emails.
        ''' </summary>
        Public Shared Function checkReportsSite(ByVal siteID As Integer) As Boolean
            Dim tzList As New TimeZoneList
            Dim serverID As Integer
            Dim settings As ConfigSettings = AppConfigFile.Settings
            Dim site As ConfigSite

            Try
                site = ConfigSite.GetOne(siteID)
                serverID = site.ServerID
            Catch ex As Exception
                Return False
            End Try

            Try

                Dim SiteSettings As ConfigSiteSettings = ConfigSiteSettings.GetOne(siteID)
                Dim timeZone As Integer = TimeZoneList.GetOne(SiteSettings.TimeZoneID).MinuteOffset

                Dim SiteDayOfWeek As String
                Dim SiteDayOfMonthIsLastDay As Integer
                Dim SiteTime As Date = DateTime.Now.ToUniversalTime.AddMinutes(timeZone)
                ' Same gate as in checkReportsServer: site-local time must be later than 02:00 on
                ' the UTC date.
                Dim SiteTimeAt12AM As Date = DateTime.Now.ToUniversalTime.Date.AddMinutes(120)
                Dim timeDiff As Integer = DateDiff(DateInterval.Hour, SiteTimeAt12AM, SiteTime)


                '********************************************************************************************
                'Begin Email Report Section
                '********************************************************************************************
                If SiteTime > SiteTimeAt12AM Then
                    Try

                        For Each user As ConfigUser In ConfigUser.GetAllForSite(site.ID)

                            'If the user is done with their reports then move on....
                            For Each sr As ConfigScheduledReport In user.ScheduledReports

                                If Not BackgroundTasks.emailReports.abortThread Then

                                    Dim frequency As Integer = sr.Frequency
                                    Dim dayday As Date = sr.Day
                                    SiteDayOfMonthIsLastDay = System.DateTime.DaysInMonth(DateTime.Now.ToUniversalTime.Year, DateTime.Now.ToUniversalTime.Month)
                                    SiteDayOfWeek = DateTime.Now.ToUniversalTime.DayOfWeek

                                    Try
                                        ' There is no last-sent date, weekday or first-of-month
                                        ' check here, so each daily, weekly and monthly report is
                                        ' sent every time this runs. Day is still stamped.
                                        Select Case frequency
                                            Case 1 'Daily

                                                'Daily Report!!

                                                Dim report As New ConfigReport()
                                                report = ConfigReport.GetReport(sr.SubReportName, sr.Custom, user)

                                                Dim weekDayReportSubject As String = site.Name & " - [Daily] " & report.subReportName

                                                Dim tmpErrors As String = ReportRenderer.generateEmailReport(serverID, report, user, DateAdd(DateInterval.Day, -1, DateTime.Now.ToUniversalTime.Date), DateAdd(DateInterval.Day, -1, DateTime.Now.ToUniversalTime.Date), user.SiteID, user.DefaultRowCount, 1, sr.ShowCharts, weekDayReportSubject)

                                                sr.Day = DateTime.Now.ToUniversalTime.AddMinutes(timeZone)


                                            Case 7 'Weekly

                                                'Weekly Report!!
                                                Dim report As New ConfigReport()
                                                report = ConfigReport.GetReport(sr.SubReportName, sr.Custom, user)

                                                Dim weekDayReportSubject As String = site.Name & " - [Weekly] " & report.subReportName

                                                Dim tmpErrors As String = ReportRenderer.generateEmailReport(serverID, report, user, DateAdd(DateInterval.Day, -7, DateTime.Now.ToUniversalTime.Date), DateAdd(DateInterval.Day, -1, DateTime.Now.ToUniversalTime.Date), user.SiteID, user.DefaultRowCount, 7, sr.ShowCharts, weekDayReportSubject)

                                                sr.Day = DateTime.Now.ToUniversalTime.AddMinutes(timeZone)

                                            Case 30
                                                'Monthly Report!!

                                                Dim report As New ConfigReport()
                                                report = ConfigReport.GetReport(sr.SubReportName, sr.Custom, user)

                                                Dim monthlyReportSubject As String = site.Name & " - [Monthly] " & report.subReportName

                                                Dim tmpErrors As String = ReportRenderer.generateEmailReport(serverID, report, user, DateAdd(DateInterval.Month, -1, DateTime.Now.ToUniversalTime.Date), DateAdd(DateInterval.Day, -1, DateTime.Now.ToUniversalTime.Date), user.SiteID, user.DefaultRowCount, 30, sr.ShowCharts, monthlyReportSubject)

                                                sr.Day = DateTime.Now.ToUniversalTime.AddMinutes(timeZone)
                                            Case Else
                                                Threading.Thread.Sleep(settings.EmailReportsSleepTime)
                                        End Select

                                    Catch ex As Exception
                                        ' Per-report failures are only logged, and the loop
                                        ' continues with the next report.
                                        Dim errMsg() As String = {"SiteID: ", site.ID.ToString(), " Username: ", user.UserName, " ERROR: ", ex.ToString()}
                                        Utility.Log.Trace(String.Concat(errMsg), "EmailReportExceptions.log", 1, "", -1)
                                    End Try

                                End If

                            Next

                            Threading.Thread.Sleep(5)

                            ' Saving persists the Day stamps so later runs of either method see
                            ' them.
                            user.Save()
                            Threading.Thread.Sleep(5)

                            Dim success As Boolean = ServiceCommunication.PingServer(serverID)

                            'If the web server becomes unresponsive tell the admin.
                            If success = False Then
                                If settings.EmailReportsSendErrorEmails Then Gen_Functions.sendErrorEmail("Server Unresponsive", "Server ID: " & serverID & " is unresponsive to pings.", "")
                                Return False
                            End If
                        Next
                    Catch ex As Exception
                        ' A failure outside a single report ends this site's run with False.
                        Utility.Log.Trace("EXCEPTION: SiteID: " & site.ID.ToString() & " ERROR: " & ex.ToString(), "EmailReportExceptions.log", 1, "", -1)
                        Return False
                    End Try
                End If

                Threading.Thread.Sleep(5)

                ' End Email Report Section
                '********************************************************************************************
            Catch ex As Exception
                Utility.Log.Trace("EXCEPTION: SiteID: " & site.ID.ToString() & " ERROR: " & ex.ToString(), "EmailReportExceptions.log", 1, "", -1)
                Return False
            End Try
            Return True
        End Function

    End Class


    ''' <summary>
    ''' Walks every site, user and scheduled report only to pause 25 ms at each report and each
    ''' user, so its running time grows with their counts. It returns the UTC time at the end.
    ''' </summary>
    Public Class openSitesTest
        Public Shared Function openSites() As Date
            Dim servernum As Integer
            Dim siteid As Integer

            For Each site As ConfigSite In AppConfigFile.GetAllSites

                siteid = site.ID
                servernum = site.ServerID

                ' This lookup sits outside the Try, so a failure here escapes openSites.
                Dim SiteSettings As ConfigSiteSettings = ConfigSiteSettings.GetOne(siteid)

                ' Errors while reading a site's users are swallowed, and the walk goes on to the
                ' next site.
                Try
                    For Each user As ConfigUser In ConfigUser.GetAllForSite(site.ID)
                        For Each sr As ConfigScheduledReport In user.ScheduledReports

                            System.Threading.Thread.Sleep(25)

                        Next

                        System.Threading.Thread.Sleep(25)

                    Next

                Catch ex As Exception

                End Try

            Next

            Return Now.ToUniversalTime

        End Function

    End Class

End Namespace
