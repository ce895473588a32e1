' Lets an administrator push one set of settings to every configured site and its users, doing the
' work on a background thread and reporting its progress. UpdateAllDomainSettings checks the
' credentials and every field value, marks the shared status as running, stores the fields in a
' shared array and starts UpdateFunction, which walks all sites and saves each setting.
' GetGlobalUpdateStatus hands back a copy of that shared status so a client can poll progress, and
' ListGlobalUpdateFields describes the field names, types and defaults the update accepts. The
' status, field array and thread are Shared, so every request in the application sees the same
' run, and all access to status goes through a single lock object.
#Region " Imports "
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Threading
Imports RalveLia.Config
#End Region

Namespace SSWeb
    <WebService(Namespace:="http://tempuri.org/SSWeb/svcGlobalUpdate")> _
    Public Class svcGlobalUpdate
        Inherits System.Web.Services.WebService

#Region " Web Services Designer Generated Code "

        Public Sub New()
            MyBase.New()

            'This call is required by the Web Services Designer.
            InitializeComponent()

        End Sub

        'Required by the Web Services Designer
        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Web Services Designer
        'It can be modified using the Web Services Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            components = New System.ComponentModel.Container()
        End Sub

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            'CODEGEN: This procedure is required by the Web Services Designer
            'Do not modify it using the code editor.
            If disposing Then
                If Not components Is Nothing Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

#End Region

        ''' <summary>
        ''' Holds the worker thread of the latest run; it is replaced each time a run is accepted.
        ''' </summary>
        Private Shared thd As System.Threading.Thread
        ''' <summary>
        ''' Read by the worker thread; set from the request just before the thread starts and
        ''' replaced by each accepted run.
        ''' </summary>
        Private Shared fields() As DomainSettingFieldStruct
        ''' <summary>
        ''' Every read and write of status, and the whole check-and-start sequence, is wrapped in
        ''' SyncLock on this object.
        ''' </summary>
        Private Shared statusLocker As Object = "skjghskgj"
        ''' <summary>
        ''' Starts as a default structure, so isRunning is False and the first request is accepted;
        ''' after a run it keeps that run's final message and counts until the next run resets them.
        ''' </summary>
        Private Shared status As GlobalUpdateStatusResult = Nothing

        ''' <summary>
        ''' Returns as soon as the worker is started, so Result True only means the run was
        ''' accepted; the outcome must be polled with GetGlobalUpdateStatus. ResultCode -1 means a
        ''' failed login or a run already in progress, -2 a rejected field value.
        ''' </summary>
        <WebMethod(Description:="Changes the specified domain's name and/or path")> _
        Public Function UpdateAllDomainSettings(ByVal AuthUserName As String, ByVal AuthPassword As String _
                                     , ByVal fields() As DomainSettingFieldStruct _
                                     ) As GenericResult
            ' Holding the lock from the busy check to the thread start keeps two concurrent
            ' requests from both seeing isRunning False and both starting a worker.
            SyncLock statusLocker
                ' Nothing on a structure gives all default members (False, 0, Nothing), so each
                ' member is set before use.
                Dim ret As GenericResult = Nothing
                ret.Message = ""
                ret.ResultCode = 0
                ret.Result = True
                ' Or evaluates both comparisons; the request is refused unless both the user name
                ' and the password equal the configured values.
                If Not AppConfigFile.Settings.RalveLiaAdmin = AuthUserName Or Not AppConfigFile.Settings.RalveLiaPassword = AuthPassword Then
                    ret.ResultCode = -1
                    ret.Message = "Failed to log in."
                    ret.Result = False
                    Return ret
                End If
                ' Stays True from the moment a run is accepted until the worker finishes or
                ' catches an exception.
                If status.isRunning Then
                    ret.ResultCode = -1
                    ret.Message = "Process already running.  Please wait for it to complete"
                    ret.Result = False
                    Return ret
                End If
                ' Each integer and boolean field is checked before anything is written, so one bad
                ' value rejects the whole request with no site touched.
                For Each f As DomainSettingFieldStruct In fields
                    ' Names are trimmed and uppercased, so " showCharts " matches SHOWCHARTS; a
                    ' name not listed here passes without a check and the worker ignores it too.
                    Select Case f.name.Trim.ToUpper
                        ' Convert.ToInt32 of Nothing gives 0, so a missing value is rejected; text
                        ' that is not an integer throws FormatException, which leaves the method
                        ' (SyncLock still releases the lock) before any run starts. Example: "1"
                        ' fails since 1 < 2 and it is not -1, while "-1" and "2" pass.
                        Case "SMARTERLOGMAXMONTHS"
                            'check the value
                            If Convert.ToInt32(f.val) < 2 And Not Convert.ToInt32(f.val) = -1 Then
                                ret.ResultCode = -2
                                ret.Message = "SmarterLogMaxMonths cannot be less than 2 unless it is -1 (unlimited)"
                                ret.Result = False
                                Return ret
                            End If
                        ' Example: "7" is rejected, "8" or "-1" are accepted.
                        Case "LOGMAXDAYS"
                            'check the value
                            If Convert.ToInt32(f.val) < 8 And Not Convert.ToInt32(f.val) = -1 Then
                                ret.ResultCode = -2
                                ret.Message = "LogMaxDays cannot be less than 8 unless it is -1 (unlimited)"
                                ret.Result = False
                                Return ret
                            End If
                        ' The range is inclusive: "1" and "10" pass, "0" and "11" are rejected.
                        Case "ACCURACYTHRESHOLD"
                            'check the value
                            If Convert.ToInt32(f.val) < 1 Or Convert.ToInt32(f.val) > 10 Then
                                ret.ResultCode = -2
                                ret.Message = "AccuracyThreshold must be between 1 and 10"
                                ret.Result = False
                                Return ret
                            End If
                        ' Example: "0" is rejected, "1" is accepted; there is no upper limit.
                        Case "DEFAULTROWCOUNT"
                            'check the value
                            If Convert.ToInt32(f.val) < 1 Then
                                ret.ResultCode = -2
                                ret.Message = "DefaultRowCount must be greater than 0"
                                ret.Result = False
                                Return ret
                            End If
                        Case "DEFAULTREPORTRANGEDAYS"
                            'check the value
                            If Convert.ToInt32(f.val) < 1 Then
                                ret.ResultCode = -2
                                ret.Message = "DefaultReportRangeDays must be greater than 0"
                                ret.Result = False
                                Return ret
                            End If
                        ' A Nothing value is let through here, and Convert.ToBoolean of Nothing
                        ' gives False, so a missing value turns the setting off for every user.
                        Case "SHOWCHARTS", "RESOLVEIPS", "AUTOGENREPORTS"
                            'check the value
                            Dim b As Boolean
                            If f.val IsNot Nothing AndAlso Not Boolean.TryParse(f.val, b) Then
                                ret.ResultCode = -2
                                ret.Message = f.name.Trim & " must be true or false"
                                ret.Result = False
                                Return ret
                            End If
                    End Select
                Next
                ' Setting status inside the lock before the thread starts means a poll or a second
                ' request arriving right after this call already sees the run as in progress.
                status.finishedCount = 0
                status.isRunning = True
                status.Message = "Starting update process"
                status.Result = True
                status.ResultCode = 0
                status.totalUpdateCount = 0
                ' The class name is needed because the parameter of the same name hides the shared
                ' field.
                svcGlobalUpdate.fields = fields
                thd = New System.Threading.Thread(AddressOf UpdateFunction)
                ' A background thread does not keep the process alive, so if the application stops
                ' mid-run the remaining sites are left unchanged.
                thd.IsBackground = True
                thd.Start()
                Return ret
            End SyncLock
        End Function

        ''' <summary>
        ''' Runs on the worker thread and reads its input from the shared fields array. The lock is
        ''' taken only around status updates, so status polls can be answered while settings are
        ''' being saved.
        ''' </summary>
        Private Sub UpdateFunction()
            SyncLock statusLocker
                status.finishedCount = 0
                status.isRunning = True
                status.Message = "Starting update process"
                status.Result = True
                status.ResultCode = 0
                status.totalUpdateCount = 0
            End SyncLock
            Dim curDomainName As String = ""
            Try
                ' The number of sites returned becomes the total shown in progress messages.
                Dim sites() As RalveLia.Config.ConfigSite = RalveLia.Config.ConfigSite.GetAll
                SyncLock statusLocker
                    status.totalUpdateCount = sites.Length
                End SyncLock
                For Each site As RalveLia.Config.ConfigSite In sites
                    ' Declared outside the Try so the Catch can name the site being processed; it
                    ' stays empty if GetAll itself throws.
                    curDomainName = site.Name & " " & site.ID
                    SyncLock statusLocker
                        ' Incremented before the site is written, so the count includes the site
                        ' in progress: with 5 sites, "3/5" shows while the third is updated, and
                        ' after the loop finishedCount equals totalUpdateCount.
                        status.finishedCount += 1
                        status.Message = "Now updating " & curDomainName & ".  " & status.finishedCount & "/" & status.totalUpdateCount
                    End SyncLock
                    ' Site-level fields load, change and save the site's settings once per field,
                    ' so three such fields mean three loads and three saves for each site;
                    ' user-level fields loop over every user of the site and save each one.
                    For Each f As DomainSettingFieldStruct In fields
                        Select Case f.name.Trim.ToUpper
                            ' The same lower limit as in the web method is applied again before
                            ' the value is written.
                            Case "SMARTERLOGMAXMONTHS"
                                'check the value
                                If Convert.ToInt32(f.val) >= 2 Or Convert.ToInt32(f.val) = -1 Then
                                    Dim settings As RalveLia.Config.ConfigSiteSettings = site.GetSiteSettings
                                    settings.SmarterLogMaxMonths = Convert.ToInt32(f.val)
                                    settings.Save()
                                End If
                            Case "LOGMAXDAYS"
                                'check the value
                                If Convert.ToInt32(f.val) >= 8 Or Convert.ToInt32(f.val) = -1 Then
                                    Dim settings As RalveLia.Config.ConfigSiteSettings = site.GetSiteSettings
                                    settings.LogMaxDays = Convert.ToInt32(f.val)
                                    settings.Save()
                                End If
                            Case "ACCURACYTHRESHOLD"
                                'check the value
                                If Convert.ToInt32(f.val) >= 1 Or Convert.ToInt32(f.val) <= 10 Then
                                    Dim settings As RalveLia.Config.ConfigSiteSettings = site.GetSiteSettings
                                    settings.AccuracyThreshold = Convert.ToInt32(f.val)
                                    settings.Save()
                                End If
                            ' Each user's own value is replaced by the requested one, on every
                            ' site.
                            Case "DEFAULTROWCOUNT"
                                'check the value
                                If Convert.ToInt32(f.val) >= 1 Then
                                    For Each u As RalveLia.Config.ConfigUser In site.GetUsers
                                        u.DefaultRowCount = Convert.ToInt32(f.val)
                                        u.Save()
                                    Next
                                End If
                            Case "DEFAULTREPORTRANGEDAYS"
                                'check the value
                                If Convert.ToInt32(f.val) >= 1 Then
                                    For Each u As RalveLia.Config.ConfigUser In site.GetUsers
                                        u.DefaultReportRangeDays = Convert.ToInt32(f.val)
                                        u.Save()
                                    Next
                                End If
                            ' Convert.ToBoolean accepts "true" or "false" in any case. Any other
                            ' text was refused by the web method before the run started.
                            Case "SHOWCHARTS"
                                For Each u As RalveLia.Config.ConfigUser In site.GetUsers
                                    u.ShowCharts = Convert.ToBoolean(f.val)
                                    u.Save()
                                Next
                            Case "RESOLVEIPS"
                                For Each u As RalveLia.Config.ConfigUser In site.GetUsers
                                    u.ResolveIPs = Convert.ToBoolean(f.val)
                                    u.Save()
                                Next
                            Case "AUTOGENREPORTS"
                                For Each u As RalveLia.Config.ConfigUser In site.GetUsers
                                    u.AutoGenReports = Convert.ToBoolean(f.val)
                                    u.Save()
                                Next
                        End Select
                    Next
                Next
                ' Reached only when every site finished without an exception; finishedCount is
                ' left at the total.
                SyncLock statusLocker
                    status.isRunning = False
                    status.Message = "Completed"
                    status.Result = True
                    status.ResultCode = 0
                End SyncLock
            Catch ex As Exception
                ' Any exception ends the whole run: sites and users saved before it keep their new
                ' values and later ones are not touched. The message carries the full exception
                ' text after the site name and ID.
                SyncLock statusLocker
                    status.isRunning = False
                    status.Message = "Exception during update: Site " & curDomainName & " - " & ex.ToString
                    status.Result = False
                    status.ResultCode = -1
                End SyncLock
            End Try
        End Sub

        ''' <summary>
        ''' On a failed login the caller gets zero counts and isRunning False rather than the real
        ''' status.
        ''' </summary>
        <WebMethod(Description:="Changes the specified domain's name and/or path")> _
        Public Function GetGlobalUpdateStatus(ByVal AuthUserName As String, ByVal AuthPassword As String _
                         ) As GlobalUpdateStatusResult
            SyncLock statusLocker
                Dim ret As GlobalUpdateStatusResult = Nothing
                ret.Message = ""
                ret.ResultCode = 0
                ret.Result = True
                ret.isRunning = False
                ret.totalUpdateCount = 0
                ret.finishedCount = 0
                If Not AppConfigFile.Settings.RalveLiaAdmin = AuthUserName Or Not AppConfigFile.Settings.RalveLiaPassword = AuthPassword Then
                    ret.ResultCode = -1
                    ret.Message = "Failed to log in."
                    ret.Result = False
                    Return ret
                End If
                ' GlobalUpdateStatusResult is a structure, so this returns a copy taken while the
                ' lock is held, and its counts, flag and message agree with each other.
                Return status
            End SyncLock
        End Function

        ''' <summary>
        ''' Reads no shared state, so no lock is taken. On a failed login fields is an empty array
        ''' rather than Nothing.
        ''' </summary>
        <WebMethod(Description:="Gets a list of all fields that can be globally configured")> _
        Public Function ListGlobalUpdateFields(ByVal AuthUserName As String, ByVal AuthPassword As String _
                         ) As GlobalUpdateFieldListResult
            Dim ret As GlobalUpdateFieldListResult = Nothing
            ret.fields = New GlobalUpdateFieldInfoResult() {}
            ret.Message = ""
            ret.ResultCode = 0
            ret.Result = True
            Dim out As New ArrayList
            If Not AppConfigFile.Settings.RalveLiaAdmin = AuthUserName Or Not AppConfigFile.Settings.RalveLiaPassword = AuthPassword Then
                ret.ResultCode = -1
                ret.Message = "Failed to log in."
                ret.Result = False
                Return ret
            End If

            ' x is reused for every entry; because it is a structure, out.Add boxes a copy, so the
            ' later With blocks do not change entries already added.
            Dim x As New GlobalUpdateFieldInfoResult
            With x
                ' Uppercased, each name here matches a Case label checked by
                ' UpdateAllDomainSettings and applied by UpdateFunction.
                .name = "SmarterLogMaxMonths"
                .type = "integer"
                .description = "Maximum months to keep SmarterLog Files.  -1 means never delete the files.  Be careful when setting this to anything besides -1."
                .defaultValue = "-1"
            End With
            out.Add(x)

            With x
                .name = "LogMaxDays"
                .type = "integer"
                .description = "Maximum days to keep original log files.  -1 means never delete the files.  Be careful when setting this to anything besides -1.  Not advisable to set below 8 days."
                .defaultValue = "-1"
            End With
            out.Add(x)

            With x
                .name = "AccuracyThreshold"
                .type = "integer"
                .description = "Number from 1 to 10 that represents accuracy for user-agent based reports.  10=highest accuracy.  1=fastest speed"
                .defaultValue = "7"
            End With
            out.Add(x)

            With x
                .name = "DefaultRowCount"
                .type = "integer"
                .description = "Default number of rows to return on reports"
                .defaultValue = "10"
            End With
            out.Add(x)

            With x
                .name = "DefaultReportRangeDays"
                .type = "integer"
                .description = "Default number of days to report on.  This will override every user's setting, so warn your users first."
                .defaultValue = "7"
            End With
            out.Add(x)

            With x
                .name = "ShowCharts"
                .type = "boolean"
                .description = "Whether to show charts in reports or not.  This will override every user's setting, so warn your users first."
                .defaultValue = "true"
            End With
            out.Add(x)

            With x
                .name = "ResolveIPs"
                .type = "boolean"
                .description = "Whether to resolve IPs in reports or not.  This will override every user's setting, so warn your users first."
                .defaultValue = "false"
            End With
            out.Add(x)

            With x
                .name = "AutoGenReports"
                .type = "boolean"
                .description = "Whether to automatically generate reports without requiring a click on [generate reports].  This will override every user's setting, so warn your users first."
                .defaultValue = "false"
            End With
            out.Add(x)

            ' ToArray with the element type builds a typed array in the order the entries were
            ' added, which is what lets DirectCast succeed.
            ret.fields = DirectCast(out.ToArray(x.GetType), GlobalUpdateFieldInfoResult())
            Return ret
        End Function


        ''' <summary>
        ''' One requested change: name is matched after trimming and ignoring case, and val is
        ''' parsed as an integer or a boolean depending on the field.
        ''' </summary>
        Public Structure DomainSettingFieldStruct
            Public name As String
            Public val As String
            ''' <summary>
            ''' Lets a caller fill both members in one call.
            ''' </summary>
            Public Sub SetValues(ByVal name As String, ByVal val As String)
                Me.name = name
                Me.val = val
            End Sub
        End Structure
        ''' <summary>
        ''' Result and ResultCode agree: True with 0 on success, False with -1 or -2 on refusal, and
        ''' Message explains a refusal.
        ''' </summary>
        Public Structure GenericResult
            Public Result As Boolean
            Public ResultCode As Integer
            Public Message As String
        End Structure
        ''' <summary>
        ''' Shared progress record: totalUpdateCount is the number of sites, finishedCount the
        ''' number started so far, and Result False with ResultCode -1 after an exception.
        ''' </summary>
        Public Structure GlobalUpdateStatusResult
            Public Result As Boolean
            Public ResultCode As Integer
            Public Message As String
            Public isRunning As Boolean
            Public totalUpdateCount As Integer
            Public finishedCount As Integer
        End Structure
        ''' <summary>
        ''' type is "integer" or "boolean" and defaultValue is that value written as text.
        ''' </summary>
        Public Structure GlobalUpdateFieldInfoResult
            Public name As String
            Public description As String
            Public type As String
            Public defaultValue As String
        End Structure
        Public Structure GlobalUpdateFieldListResult
            Public Result As Boolean
            Public ResultCode As Integer
            Public Message As String
            Public fields() As GlobalUpdateFieldInfoResult
        End Structure
        ''' <summary>
        ''' Pairs a result code and message with one field's name and value.
        ''' </summary>
        Public Structure GlobalUpdateFieldResult
            Public Result As Boolean
            Public ResultCode As Integer
            Public Message As String
            Public name As String
            Public val As String
        End Structure
    End Class
End Namespace
