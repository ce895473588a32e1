' Publishes SOAP web methods that create, update, delete, list, inspect and move site records,
' with each site's owner account, log-source and FTP settings kept in ConfigSite, ConfigUser and
' ConfigSiteSettings objects. Every method marked WebMethod, plus the two Set…LogDetails methods,
' first calls ServiceFunctions.AuthenticateWithException and turns any exception from it into
' ResultCode -403. Failures are reported inside result structures (Result flag, ResultCode,
' Message) rather than thrown. Site creation runs in stages: site record, then owner account
' through addAdminUser, then settings. A failure in a later stage undoes the earlier ones with
' best-effort deletes. Moves go through internalMoveSite or moveSiteConfigOnly, whose
' "OK…"/"ERROR…" strings MoveSite turns into result codes.
Imports System.Web.Services
Imports RalveLia.Config
Imports System.ComponentModel
Imports EvbeDex

Namespace SSWeb
''' <summary>
''' The Namespace value becomes the XML namespace in the generated WSDL and SOAP messages, so
''' clients built against it stop matching if it changes.
''' </summary>
<WebService(Namespace:="http://www.statsvendor.example/stats/SiteAdmin.asmx")> _
Public Class SiteAdmin
    Inherits System.Web.Services.WebService


#Region " Web Services Designer Generated Code "

    ''' <summary>
    ''' Designer constructor; component setup happens in InitializeComponent, and anything added
    ''' must come after that call so the components container exists.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Disposes the designer container only on an explicit Dispose (disposing True), then always
    ''' lets the WebService base release its own resources.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            ' components can still be Nothing if InitializeComponent never ran, so it is checked
            ' before Dispose.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' Runs on both the disposing and the finalizer path, outside the If.
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Shared reply shape for the write operations: Result True always pairs with ResultCode 1
    ''' here. -403 means authentication failed and -409 means the site license limit was reached.
    ''' Other negative codes are local to each method, so the same -1 or -2 can mean different
    ''' failures in different methods and Message tells them apart.
    ''' </summary>
    Public Structure GenericResult
        Public Result As Boolean
        Public ResultCode As Integer
        Public Message As String
    End Structure

    ''' <summary>
    ''' Creates the owner account for a site that must already exist. It checks its inputs in this
    ''' order: user name (-1), password (-2), site ID range (-3), then the site's existence (-4).
    ''' Any exception from ConfigSite.GetOne or cu.Save is not caught here and reaches the caller.
    ''' AddSite and AddSiteWithFTP catch it as -9.
    ''' </summary>
    Private Function addAdminUser(ByVal firstName As String, ByVal lastName As String, ByVal userName As String, ByVal pass As String, ByVal siteID As Integer) As GenericResult
        Dim cu As New ConfigUser
        Dim cs As ConfigSite
        Dim res As New GenericResult

        ' VB string equality treats Nothing as "", so both a missing and an empty user name stop
        ' here; the same holds for the password check.
        If userName = "" Then
            res.Result = False
            res.ResultCode = -1
            res.Message = "Invalid Username"
            Return res
        End If

        ' The password is stored as given in cu.Password; no length or content rule is applied
        ' besides being non-empty.
        If pass = "" Then
            res.Result = False
            res.ResultCode = -2
            res.Message = "Invalid Password"
            Return res
        End If

        ' Codes -3 and -4 carry the same message; only the code shows whether the ID was out of
        ' range or simply unknown.
        If siteID < 1 Then
            res.Result = False
            res.ResultCode = -3
            res.Message = "Invalid Site ID"
            Return res
        End If

        ' AddSite saves its ConfigSite before calling this method, so this lookup is what ties the
        ' new account to that just-saved record.
        cs = ConfigSite.GetOne(siteID)
        If cs Is Nothing Then
            res.Result = False
            res.ResultCode = -4
            res.Message = "Invalid Site ID"
            Return res
        End If

        ' First and last names are not validated and may be empty.
        cu.FirstName = firstName
        cu.LastName = lastName
        cu.UserName = userName
        cu.SiteID = siteID
        cu.Password = pass
        ' The account is always flagged as site owner with security level "Admin"; callers cannot
        ' create a lesser account through this path.
        cu.IsSiteOwner = True
        cu.SecurityLevel = "Admin"
        cu.Save()

        ' Success sets code 1 and an empty message, which callers check through res.Result.
        res.Result = True
        res.ResultCode = 1
        res.Message = String.Empty

        Return res
    End Function

    ''' <summary>
    ''' Switches an existing site to FTP log collection and stores the FTP and proxy connection
    ''' details. It has no WebMethod attribute, so ASMX does not publish it and it is reached only
    ''' from code. Authentication comes first, then proxy type validation, then the site ID check.
    ''' Only the settings load and save sit inside the second Try, whose catch reports -3.
    ''' </summary>
    Public Function SetFTPLogDetails(ByVal Server As String, ByVal Port As Integer, ByVal Username As String, ByVal Password As String, ByVal IntervalHours As Integer, ByVal Directory As String, _
                                   ByVal ProxyType As String, ByVal ProxyAddress As String, ByVal ProxyPort As Integer, ByVal ProxyUserName As String, ByVal ProxyPassword As String, _
                                   ByVal authUserName As String, ByVal authPassword As String, ByVal SiteID As Integer) As GenericResult
        Dim res As New GenericResult

        Try
            ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -403
            res.Message = ex.Message
            Return res
        End Try

        ' A blank ProxyType (after Trim) is accepted, otherwise ToUpper must match one of nine
        ' names. For example "socks5" passes as SOCKS5, "   " passes as blank, and "HTTP" is
        ' rejected with -1. The value is saved below exactly as passed, not uppercased.
        If ProxyType.Trim <> "" AndAlso (ProxyType.ToUpper <> "NONE" And ProxyType.ToUpper <> "SOCKS4" And ProxyType.ToUpper <> "SOCKS5" And ProxyType.ToUpper <> "USER" And ProxyType.ToUpper <> "SITE" And ProxyType.ToUpper <> "PROXY" And ProxyType.ToUpper <> "OPEN" And ProxyType.ToUpper <> "PIPE" And ProxyType.ToUpper <> "HTTPTUNNEL") Then
            res.Result = False
            res.ResultCode = -1
            res.Message = "The Proxy type you have chosen is not supported at this time."
            Return res
        End If
        
        Try
            ' Shares code -1 with the unsupported-proxy case above; the message tells them apart.
            If SiteID < 1 Then
                res.Result = False
                res.ResultCode = -1
                res.Message = "Invalid Site ID."
                Return res
            End If

            Dim css As ConfigSiteSettings
            ' Edits the site's existing settings object in place, so fields not assigned below,
            ' such as LogFilePath and LogMaxDays, keep their stored values.
            css = ConfigSiteSettings.GetOne(SiteID)
            ' Enabled is set before the details, but nothing is persisted until css.Save, so the
            ' fields are stored together.
            css.FtpSettings.Enabled = True
            css.FtpSettings.Server = Server
            css.FtpSettings.Port = Port
            css.FtpSettings.Username = Username
            css.FtpSettings.Password = Password
            css.FtpSettings.Interval = IntervalHours
            css.FtpSettings.Directory = Directory
            css.FtpSettings.ProxyType = ProxyType
            css.FtpSettings.ProxyAddress = ProxyAddress
            css.FtpSettings.ProxyPort = ProxyPort
            css.FtpSettings.ProxyUsername = ProxyUserName
            css.FtpSettings.ProxyPassword = ProxyPassword
            ' Any exception from loading or saving, including a missing settings record, becomes
            ' ResultCode -3 with the exception text appended.
            css.Save()

            res.Result = True
            res.ResultCode = 1
            res.Message = String.Empty
            Return res
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -3
            res.Message = "An error occurred while saving the ftp settings. " + ex.Message
            Return res
        End Try
    End Function

    ''' <summary>
    ''' Moves a site back to local log files by disabling FTP, resetting every FTP field to fixed
    ''' defaults, and then setting the local log directory and retention. Like SetFTPLogDetails it
    ''' has no WebMethod attribute. The FTP reset block matches the one AddSite writes for a new
    ''' site, so the defaults should be changed in both places together.
    ''' </summary>
    Public Function SetLocalLogDetails(ByVal authUserName As String, ByVal authPassword As String, ByVal SiteID As Integer, ByVal LogDirectory As String, ByVal DaysToKeepLogFiles As Integer) As GenericResult
        Dim res As New GenericResult

        Try
            ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -403
            res.Message = ex.Message
            Return res
        End Try

        Try
            If SiteID < 1 Then
                res.Result = False
                res.ResultCode = -1
                res.Message = "Invalid Site ID."
                Return res
            End If

            ' Nothing and "" are both rejected with -2. DaysToKeepLogFiles is not checked and,
            ' unlike in AddSite, -1 is stored as is rather than replaced by the configured
            ' default.
            If LogDirectory = "" Then
                res.Result = False
                res.ResultCode = -2
                res.Message = "Invalid Log File Directory."
                Return res
            End If

            Dim css As ConfigSiteSettings
            css = ConfigSiteSettings.GetOne(SiteID)
            css.FtpSettings.Enabled = False
            css.FtpSettings.Server = String.Empty
            ' Defaults written while FTP is off: port 21, user "Anonymous", interval 24, proxy
            ' port 0, and empty strings for the rest.
            css.FtpSettings.Port = 21
            css.FtpSettings.Username = "Anonymous"
            css.FtpSettings.Password = String.Empty
            css.FtpSettings.Interval = 24
            css.FtpSettings.Directory = String.Empty
            css.FtpSettings.ProxyType = String.Empty
            css.FtpSettings.ProxyAddress = String.Empty
            css.FtpSettings.ProxyPort = 0
            css.FtpSettings.ProxyUsername = String.Empty
            css.FtpSettings.ProxyPassword = String.Empty

            ' LogFilePath and LogMaxDays go into the same settings object, so the single Save
            ' below stores the FTP reset and the new local path together.
            css.LogFilePath = LogDirectory
            css.LogMaxDays = DaysToKeepLogFiles
            css.Save()

            res.Result = True
            res.ResultCode = 1
            res.Message = String.Empty
            Return res
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -3
            res.Message = "An error occurred while saving the ftp settings. " + ex.Message
            Return res
        End Try
    End Function

    ''' <summary>
    ''' Creates a site in three stages: ConfigSite record, owner account, then ConfigSiteSettings
    ''' with FTP disabled. The order is authenticate, resolve a SiteID of 0, check the license
    ''' count, validate (codes -1 to -7), then create. Once the site record is saved, each failure
    ''' path runs the same three best-effort cleanups before returning -8, -9, -10 or -2. On success
    ''' Message reports the saved site ID.
    ''' </summary>
    <WebMethod(Description:="Adds a site to the MRS.")> _
    Public Function AddSite(ByVal authUserName As String, ByVal authPassword As String, _
                          ByVal soUserName As String, ByVal soPassword As String, ByVal soFirstName As String, ByVal soLastName As String, _
                          ByVal ServerID As Integer, ByVal SiteID As Integer, ByVal DomainName As String, _
                          ByVal LogDirectory As String, ByVal LogFormat As String, ByVal LogWildcard As String, ByVal LogDaysBeforeDelete As Integer, _
                          ByVal SmarterLogDirectory As String, ByVal SmarterLogMonthsBeforeDelete As Integer, _
                          ByVal ExportPath As String, ByVal ExportPathURL As String, ByVal TimeZoneID As Integer) As GenericResult
        ' The record is built here but only filled and saved after all validation passes.
        Dim cs As New ConfigSite
        Dim res As New GenericResult

        Try
            ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -403
            res.Message = ex.Message
            Return res
        End Try

        ' A SiteID of 0 asks AppConfigFile for a free ID. Negative IDs are not replaced and are
        ' rejected later with -1.
        If SiteID = 0 Then
            SiteID = AppConfigFile.GetFreeSiteID()
        End If

        'Check license
        If ConfigSite.GetAll.Length >= Licensing.ProductLicense.SiteLicenses And Licensing.ProductLicense.SiteLicenses <> -1 Then
            ' Reached when the number of existing sites is at or above SiteLicenses, unless
            ' SiteLicenses is -1, which turns the limit off. For example, with 5 licenses and 5
            ' sites the call stops with -409 before any input is validated. With -1 any count
            ' passes.
            res.Result = False
            res.ResultCode = -409
            res.Message = String.Format("You have reached the maximum number of sites that your license allows.  Please contact StatsVendor to learn how to increase the number of sites you can run concurrently.")
            Return res
        End If

        ' This outer Try catches anything the inner stages do not, including exceptions from the
        ' lookups and cs.Save. It reports -1 without cleanup, so its message is the only thing
        ' that separates it from the invalid-ID case.
        Try
            If SiteID < 1 Then
                res.Result = False
                res.ResultCode = -1
                res.Message = "Invalid site ID"
                Return res
            End If

            If DomainName = "" Then
                res.Result = False
                res.ResultCode = -2
                res.Message = "Invalid Site Name"
                Return res
            End If

            ' Checks run in this fixed order, so a request with several bad fields reports only
            ' the first: site ID, name, server ID, user name, password, server existence, then
            ' duplicate site.
            If ServerID < 1 Then
                res.Result = False
                res.ResultCode = -3
                res.Message = "Invalid Server ID"
                Return res
            End If

            If soUserName = "" Then
                res.Result = False
                res.ResultCode = -4
                res.Message = "Invalid Username"
                Return res
            End If

            If soPassword = "" Then
                res.Result = False
                res.ResultCode = -5
                res.Message = "Invalid Password"
                Return res
            End If

            ' The server must already be registered; sites are never created against an unknown
            ' server ID.
            If ConfigServer.GetOne(ServerID) Is Nothing Then
                res.Result = False
                res.ResultCode = -6
                res.Message = "Server Does not Exist"
                Return res
            End If

            ' Rejects an ID that is already taken (-7). An ID chosen by GetFreeSiteID is expected
            ' to pass here.
            If ConfigSite.GetOne(SiteID) IsNot Nothing Then
                res.Result = False
                res.ResultCode = -7
                res.Message = "Site already exists"
                Return res
            End If

            ' -1 is a sentinel for "use the configured default"; any other value, including 0 or
            ' other negatives, is stored unchanged.
            If LogDaysBeforeDelete = -1 Then
                LogDaysBeforeDelete = AppConfigFile.Settings.DefaultLogFileDays
            End If

            If SmarterLogMonthsBeforeDelete = -1 Then
                SmarterLogMonthsBeforeDelete = AppConfigFile.Settings.DefaultSmarterLogFileMonths
            End If

            With cs
                .ServerID = ServerID
                .ID = SiteID
                .Name = DomainName
            End With
            ' The site record is saved before the owner account because addAdminUser looks the
            ' site up by ID. From this point every failure must remove the record again.
            cs.Save()

            'Now add the Admin Account
            Try
                ' res is replaced by addAdminUser's result. On failure its code (-1 to -4) is
                ' overwritten with -8, while its message is kept, since it is assigned to itself
                ' below.
                res = addAdminUser(soFirstName, soLastName, soUserName, soPassword, SiteID)
                If res.Result = False Then
                    ' Each cleanup runs in its own Try with an empty Catch, so a failed step does
                    ' not skip the rest or hide the original error. The order is user, then the
                    ' site-side delete DeleteSite issues when DeleteFiles is False, then the site
                    ' record.
                    Try
                        ConfigUser.Delete(SiteID, soUserName)
                    Catch
                    End Try
                    Try
                        ServiceCommunication.ExecuteQueryOnSite(SiteID, "delete from config_sites_no_delete where siteID=" & SiteID)
                    Catch
                    End Try
                    Try
                        ConfigSite.Delete(SiteID)
                    Catch
                    End Try
                    res.Result = False
                    res.ResultCode = -8
                    res.Message = res.Message
                    Return res
                End If
            Catch ex As Exception
                ' The exception path for the account stage removes only the site-side row and the
                ' site record; no user delete is attempted here, and the result is -9.
                Try
                    ServiceCommunication.ExecuteQueryOnSite(SiteID, "delete from config_sites_no_delete where siteID=" & SiteID)
                Catch
                End Try
                Try
                    ConfigSite.Delete(SiteID)
                Catch
                End Try
                res.Result = False
                res.ResultCode = -9
                res.Message = "An error occurred while adding the admin account. " + ex.Message
                Return res
            End Try

            Try
                ' A new settings object gets its server and site IDs from the saved ConfigSite, so
                ' the two records agree on both keys.
                Dim css As New ConfigSiteSettings
                css.ServerID = cs.ServerID
                css.SiteID = cs.ID

                ' Maps input names, without regard to case, onto four stored formats. apacheclf,
                ' iplanetclf and clf become "CLF"; apachencsaex and ncsa become "NCSA"; w3cex
                ' becomes "W3Cex"; iis becomes "IIS". A Nothing LogFormat throws at ToLower and
                ' ends in the -2 catch below, after cleanup.
                Select Case LogFormat.ToLower
                    Case "apacheclf"
                        css.LogFileFormat = "CLF"
                    Case "apachencsaex"
                        css.LogFileFormat = "NCSA"
                    Case "iplanetclf"
                        css.LogFileFormat = "CLF"
                    Case "clf"
                        css.LogFileFormat = "CLF"
                    Case "w3cex"
                        css.LogFileFormat = "W3Cex"
                    Case "ncsa"
                        css.LogFileFormat = "NCSA"
                    Case "iis"
                        css.LogFileFormat = "IIS"
                End Select
                ' An unmatched name leaves LogFileFormat as the new object had it, so this check,
                ' not the Select, decides rejection. For example "W3C" lowercases to "w3c",
                ' matches no Case, and returns -10 after the three cleanups.
                If css.LogFileFormat <> "W3Cex" And css.LogFileFormat <> "NCSA" And css.LogFileFormat <> "IIS" And css.LogFileFormat <> "CLF" Then
                    Try
                        ConfigUser.Delete(SiteID, soUserName)
                    Catch
                    End Try
                    Try
                        ServiceCommunication.ExecuteQueryOnSite(SiteID, "delete from config_sites_no_delete where siteID=" & SiteID)
                    Catch
                    End Try
                    Try
                        ConfigSite.Delete(SiteID)
                    Catch
                    End Try
                    res.Result = False
                    res.ResultCode = -10
                    res.Message = "Invalid log file format."
                    Return res
                End If

                ' Paths and retention values are stored as given; no directory existence or URL
                ' format check happens here.
                With css
                    .DomainName = DomainName
                    .LogFilePath = LogDirectory
                    .LogFileWildcard = LogWildcard
                    .LogMaxDays = LogDaysBeforeDelete
                    .SmarterLogPath = SmarterLogDirectory
                    .SmarterLogMaxMonths = SmarterLogMonthsBeforeDelete

                    .LogFileExportPath = ExportPath
                    .LogFileExportPathURL = ExportPathURL

                    .TimeZoneID = TimeZoneID
                End With

                ' New sites start with FTP off, using the same defaults SetLocalLogDetails writes.
                css.FtpSettings.Enabled = False
                css.FtpSettings.Server = String.Empty
                css.FtpSettings.Port = 21
                css.FtpSettings.Username = "Anonymous"
                css.FtpSettings.Password = String.Empty
                css.FtpSettings.Interval = 24
                css.FtpSettings.Directory = String.Empty
                css.FtpSettings.ProxyType = String.Empty
                css.FtpSettings.ProxyAddress = String.Empty
                css.FtpSettings.ProxyPort = 0
                css.FtpSettings.ProxyUsername = String.Empty
                css.FtpSettings.ProxyPassword = String.Empty

                css.Save()
                res.Result = True
                res.ResultCode = 1
                ' With SiteID 0 on input, this message is where the caller learns the ID that was
                ' assigned, for example "Saved Site 12".
                res.Message = String.Format("Saved Site {0}", css.SiteID)
                Return res
            Catch ex As Exception
                Try
                    ConfigUser.Delete(SiteID, soUserName)
                Catch
                End Try
                Try
                    ServiceCommunication.ExecuteQueryOnSite(SiteID, "delete from config_sites_no_delete where siteID=" & SiteID)
                Catch
                End Try
                Try
                    ConfigSite.Delete(SiteID)
                Catch
                End Try

                ' Uses -2, the same code as an empty domain name, and appends ex.ToString(), so
                ' the message carries the full exception text and stack rather than only
                ' ex.Message.
                res.Result = False
                res.ResultCode = -2
                res.Message = "An error occurred while saving the site settings. " + ex.ToString()
                Return res
            End Try
        Catch ex As Exception
            ' No rollback runs on this path, unlike the inner stages.
            res.Result = False
            res.ResultCode = -1
            res.Message = "An error occurred while saving the site.  " + ex.Message
            Return res
        End Try
    End Function

    ''' <summary>
    ''' Same three-stage creation and cleanup as AddSite, but the site pulls its logs over FTP. A
    ''' SiteID of 0 is not auto-assigned and fails the -1 check. Existing settings returned by
    ''' cs.GetSiteSettings are reused when present. The local log path is blanked and LogMaxDays is
    ''' 0, while the FTP fields come from the parameters. Success returns an empty message instead
    ''' of the saved ID.
    ''' </summary>
    <WebMethod(Description:="Adds a site with ftp logs to the MRS.")> _
    Public Function AddSiteWithFTP(ByVal authUserName As String, ByVal authPassword As String, _
                          ByVal soUserName As String, ByVal soPassword As String, ByVal soFirstName As String, ByVal soLastName As String, _
                          ByVal ServerID As Integer, ByVal SiteID As Integer, ByVal DomainName As String, _
                          ByVal LogFormat As String, ByVal LogWildcard As String, ByVal LogDaysBeforeDelete As Integer, _
                          ByVal SmarterLogDirectory As String, ByVal SmarterLogMonthsBeforeDelete As Integer, _
                          ByVal ExportPath As String, ByVal ExportPathURL As String, ByVal TimeZoneID As Integer, _
                          ByVal Directory As String, ByVal ProxyType As String, ByVal ProxyAddress As String, ByVal ProxyPort As Integer, ByVal ProxyUserName As String, ByVal ProxyPassword As String, _
                          ByVal Server As String, ByVal Port As Integer, ByVal Username As String, ByVal Password As String, ByVal IntervalHours As Integer) As GenericResult
        Dim cs As New ConfigSite
        Dim res As New GenericResult

        Try
            ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -403
            res.Message = ex.Message
            Return res
        End Try

        'Check license
        If ConfigSite.GetAll.Length >= Licensing.ProductLicense.SiteLicenses And Licensing.ProductLicense.SiteLicenses <> -1 Then
            res.Result = False
            res.ResultCode = -409
            res.Message = String.Format("You have reached the maximum number of sites that your license allows.  Please contact StatsVendor to learn how to increase the number of sites you can run concurrently.")
            Return res
        End If

        Try
            ' Because there is no GetFreeSiteID step in this method, 0 is rejected here along with
            ' negatives.
            If SiteID < 1 Then
                res.Result = False
                res.ResultCode = -1
                res.Message = "Invalid site ID"
                Return res
            End If

            If DomainName = "" Then
                res.Result = False
                res.ResultCode = -2
                res.Message = "Invalid Site Name"
                Return res
            End If

            If ServerID < 1 Then
                res.Result = False
                res.ResultCode = -3
                res.Message = "Invalid Server ID"
                Return res
            End If

            If soUserName = "" Then
                res.Result = False
                res.ResultCode = -4
                res.Message = "Invalid Username"
                Return res
            End If

            If soPassword = "" Then
                res.Result = False
                res.ResultCode = -5
                res.Message = "Invalid Password"
                Return res
            End If

            If ConfigServer.GetOne(ServerID) Is Nothing Then
                res.Result = False
                res.ResultCode = -6
                res.Message = "Server Does not Exist"
                Return res
            End If

            If ConfigSite.GetOne(SiteID) IsNot Nothing Then
                res.Result = False
                res.ResultCode = -7
                res.Message = "Site already exists"
                Return res
            End If

            If LogDaysBeforeDelete = -1 Then
                LogDaysBeforeDelete = AppConfigFile.Settings.DefaultLogFileDays
            End If

            If SmarterLogMonthsBeforeDelete = -1 Then
                SmarterLogMonthsBeforeDelete = AppConfigFile.Settings.DefaultSmarterLogFileMonths
            End If

            With cs
                .ServerID = ServerID
                .ID = SiteID
                .Name = DomainName
            End With
            cs.Save()

            'Now add the Admin Account
            Try
                ' Failure handling for the account stage matches AddSite: -8 keeps addAdminUser's
                ' message, and -9 reports an exception.
                res = addAdminUser(soFirstName, soLastName, soUserName, soPassword, SiteID)
                If res.Result = False Then
                    Try
                        ConfigUser.Delete(SiteID, soUserName)
                    Catch
                    End Try
                    Try
                        ServiceCommunication.ExecuteQueryOnSite(SiteID, "delete from config_sites_no_delete where siteID=" & SiteID)
                    Catch
                    End Try
                    Try
                        ConfigSite.Delete(SiteID)
                    Catch
                    End Try
                    res.Result = False
                    res.ResultCode = -8
                    res.Message = res.Message
                    Return res
                End If
            Catch ex As Exception
                Try
                    ServiceCommunication.ExecuteQueryOnSite(SiteID, "delete from config_sites_no_delete where siteID=" & SiteID)
                Catch
                End Try
                Try
                    ConfigSite.Delete(SiteID)
                Catch
                End Try
                res.Result = False
                res.ResultCode = -9
                res.Message = "An error occurred while adding the admin account. " + ex.Message
                Return res
            End Try

            Try
                ' When settings already exist for this site they are reused rather than replaced.
                ' The IDs are still reassigned from cs so they match the saved site.
                Dim css As ConfigSiteSettings = cs.GetSiteSettings()
                If css Is Nothing Then css = New ConfigSiteSettings
                css.ServerID = cs.ServerID
                css.SiteID = cs.ID

                Select Case LogFormat.ToLower
                    Case "apacheclf"
                        css.LogFileFormat = "CLF"
                    Case "apachencsaex"
                        css.LogFileFormat = "NCSA"
                    Case "iplanetclf"
                        css.LogFileFormat = "CLF"
                    Case "clf"
                        css.LogFileFormat = "CLF"
                    Case "w3cex"
                        css.LogFileFormat = "W3Cex"
                    Case "ncsa"
                        css.LogFileFormat = "NCSA"
                    Case "iis"
                        css.LogFileFormat = "IIS"
                End Select
                ' Because css may be a reused object, an unmatched LogFormat passes this check
                ' when the existing settings already hold one of the four formats. For example,
                ' stored "IIS" with input "w3c" keeps "IIS" and continues.
                If css.LogFileFormat <> "W3Cex" And css.LogFileFormat <> "NCSA" And css.LogFileFormat <> "IIS" And css.LogFileFormat <> "CLF" Then
                    Try
                        ConfigUser.Delete(SiteID, soUserName)
                    Catch
                    End Try
                    Try
                        ServiceCommunication.ExecuteQueryOnSite(SiteID, "delete from config_sites_no_delete where siteID=" & SiteID)
                    Catch
                    End Try
                    Try
                        ConfigSite.Delete(SiteID)
                    Catch
                    End Try
                    res.Result = False
                    res.ResultCode = -10
                    res.Message = "Invalid log file format."
                    Return res
                End If

                With css
                    .DomainName = DomainName
                    .LogFilePath = String.Empty       'This is specifically empty because you can't use ftp and a log path
                    .LogFileWildcard = LogWildcard
                    .LogMaxDays = 0 'Since FTP, don't delete anything
                    .SmarterLogPath = SmarterLogDirectory
                    .SmarterLogMaxMonths = SmarterLogMonthsBeforeDelete

                    .LogFileExportPath = ExportPath
                    .LogFileExportPathURL = ExportPathURL

                    .TimeZoneID = TimeZoneID
                End With

                ' The FTP and proxy values are stored without the ProxyType name check that
                ' SetFTPLogDetails applies.
                css.FtpSettings.Enabled = True
                css.FtpSettings.Server = Server
                css.FtpSettings.Port = Port
                css.FtpSettings.Username = Username
                css.FtpSettings.Password = Password
                css.FtpSettings.Interval = IntervalHours
                css.FtpSettings.Directory = Directory
                css.FtpSettings.ProxyType = ProxyType
                css.FtpSettings.ProxyAddress = ProxyAddress
                css.FtpSettings.ProxyPort = ProxyPort
                css.FtpSettings.ProxyUsername = ProxyUserName
                css.FtpSettings.ProxyPassword = ProxyPassword

                css.Save()
                res.Result = True
                res.ResultCode = 1
                res.Message = String.Empty
                Return res
            Catch ex As Exception
                Try
                    ConfigUser.Delete(SiteID, soUserName)
                Catch
                End Try
                Try
                    ServiceCommunication.ExecuteQueryOnSite(SiteID, "delete from config_sites_no_delete where siteID=" & SiteID)
                Catch
                End Try
                Try
                    ConfigSite.Delete(SiteID)
                Catch
                End Try

                ' Same -2 code and full exception text as the matching path in AddSite, after the
                ' same three cleanups.
                res.Result = False
                res.ResultCode = -2
                res.Message = "An error occurred while saving the site settings. " + ex.ToString()
                Return res
            End Try
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -1
            res.Message = "An error occurred while saving the site.  " + ex.Message
            Return res
        End Try
    End Function

    ''' <summary>
    ''' Renames an existing site and overwrites its log, export and time-zone settings; ServerID and
    ''' FTP settings are left untouched. Every validation failure uses -1, so Message is the only
    ''' way to tell an invalid ID, an empty name and a missing site apart. The site record is saved
    ''' before its settings, with a 5 millisecond pause after each save.
    ''' </summary>
    <WebMethod(Description:="Updates a site that exists in the MRS.")> _
    Public Function UpdateSite(ByVal authUserName As String, ByVal authPassword As String, ByVal SiteID As Integer, ByVal DomainName As String, _
                          ByVal LogDirectory As String, ByVal LogFormat As String, ByVal LogWildcard As String, ByVal LogDaysBeforeDelete As Integer, _
                          ByVal SmarterLogDirectory As String, ByVal SmarterLogMonthsBeforeDelete As Integer, ByVal ExportPath As String, ByVal ExportPathURL As String, ByVal TimeZoneID As Integer) As GenericResult
        Dim cs As ConfigSite
        Dim css As ConfigSiteSettings
        Dim res As New GenericResult

        Try
            ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -403
            res.Message = ex.Message
            Return res
        End Try

        ' IDs below 1 are refused before any lookup.
        If SiteID < 1 Then
            res.Result = False
            res.ResultCode = -1
            res.Message = "Invalid Site ID."
            Return res
        End If

        If DomainName = "" Then
            res.Result = False
            res.ResultCode = -1
            res.Message = "Invalid Site Name."
            Return res
        End If

        ' Only the site's existence is checked; the settings record is loaded further down.
        cs = ConfigSite.GetOne(SiteID)
        If cs Is Nothing Then
            res.Result = False
            res.ResultCode = -1
            res.Message = "Site does not exist"
            Return res
        End If

        ' Same -1 default sentinel as AddSite, applied before anything is saved.
        If LogDaysBeforeDelete = -1 Then
            LogDaysBeforeDelete = AppConfigFile.Settings.DefaultLogFileDays
        End If

        If SmarterLogMonthsBeforeDelete = -1 Then
            SmarterLogMonthsBeforeDelete = AppConfigFile.Settings.DefaultSmarterLogFileMonths
        End If

        ' This load sits outside the Try below, so an exception here is not turned into a result
        ' and reaches the caller as a SOAP fault.
        css = ConfigSiteSettings.GetOne(SiteID)

        Try
            ' The name is kept in both cs.Name and css.DomainName, so both records are updated
            ' with the same value.
            cs.Name = DomainName
            cs.Save()

            ' Blocks the request thread for 5 milliseconds between the site save and the settings
            ' save; the save order itself is kept as site first, then settings.
            Threading.Thread.Sleep(5)

            With css
                .DomainName = DomainName
                .LogFilePath = LogDirectory
                ' LogFormat is stored exactly as passed, without the name mapping used when a site
                ' is added. Callers must send the stored spelling, for example "W3Cex" rather than
                ' "w3cex".
                .LogFileFormat = LogFormat
                .LogFileWildcard = LogWildcard
                .LogMaxDays = LogDaysBeforeDelete
                .SmarterLogPath = SmarterLogDirectory
                .SmarterLogMaxMonths = SmarterLogMonthsBeforeDelete
                .LogFileExportPath = ExportPath
                .LogFileExportPathURL = ExportPathURL
                .TimeZoneID = TimeZoneID
            End With
            css.Save()
            Threading.Thread.Sleep(5)

            res.Result = True
            res.ResultCode = 1
            res.Message = String.Empty
            Return res
        Catch ex As Exception
            ' If css.Save fails here, the new name saved to cs a few lines earlier is not rolled
            ' back.
            res.Result = False
            res.ResultCode = -1
            res.Message = "An error occurred while saving the site settings. " + ex.Message
            Return res
        End Try
    End Function

    ''' <summary>
    ''' Removes a site: it first runs one delete statement on the site's host through
    ''' ExecuteQueryOnSite, then deletes the ConfigSite record. SiteID is not range-checked or
    ''' looked up first. If the remote statement throws, ConfigSite.Delete is skipped and -1 is
    ''' returned.
    ''' </summary>
    <WebMethod(Description:="Deletes a site that exists in the MRS.")> _
    Public Function DeleteSite(ByVal authUserName As String, ByVal authPassword As String, ByVal SiteID As Integer, ByVal DeleteFiles As Boolean) As GenericResult
        Dim res As New GenericResult

        Try
            ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -403
            res.Message = ex.Message
            Return res
        End Try

        Try
            ' DeleteFiles picks the table: True deletes from config_sites, False from
            ' config_sites_no_delete. The False form is the same statement the add methods use for
            ' rollback.
            If DeleteFiles Then
                ServiceCommunication.ExecuteQueryOnSite(SiteID, "delete from config_sites where siteID=" & SiteID)
            Else
                ServiceCommunication.ExecuteQueryOnSite(SiteID, "delete from config_sites_no_delete where siteID=" & SiteID)
            End If
            ConfigSite.Delete(SiteID)

            res.Result = True
            res.ResultCode = 1
            res.Message = String.Empty
            Return res
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -1
            res.Message = "An error occurred while deleting the site. " + ex.Message
            Return res
        End Try
    End Function

    ''' <summary>
    ''' Finds the site ID by name and delegates to DeleteSite. The match ignores case and the first
    ''' match in GetAll order wins. For example "Example.COM" matches a site named "example.com".
    ''' </summary>
    <WebMethod(Description:="Deletes a site that exists in the MRS by using the site name.")> _
    Public Function DeleteSiteByName(ByVal authUserName As String, ByVal authPassword As String, ByVal SiteName As String, ByVal DeleteFiles As Boolean) As GenericResult
        Dim res As New GenericResult

        Try
            ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -403
            res.Message = ex.Message
            Return res
        End Try

        ' If no name matches, SiteID stays 0 and is still passed to DeleteSite, which does not
        ' check the range.
        Dim SiteID As Integer = 0
        Dim cs As ConfigSite
        For Each cs In ConfigSite.GetAll
            If cs.Name.ToLower = LCase(SiteName) Then
                SiteID = cs.ID

                Exit For
            End If
        Next
        ' DeleteSite authenticates the same credentials a second time and supplies the result
        ' codes.
        Return DeleteSite(authUserName, authPassword, SiteID, DeleteFiles)
    End Function

    ''' <summary>
    ''' Flat record returned to SOAP clients. ServerID, SiteID and DomainName are always filled. The
    ''' log, export, status and ftp_ fields are filled only when details are requested or by
    ''' GetSite. GetSiteStatus fills only SiteStatus. Unfilled fields keep their defaults (Nothing,
    ''' 0 or False).
    ''' </summary>
    Public Structure SiteInfo
        Public ServerID As Integer
        Public SiteID As Integer
        Public DomainName As String

        'Log settings
        Public LogDirectory As String
        ''' <summary>
        ''' Holds the stored format name, such as "CLF" or "W3Cex", not the input spelling that
        ''' AddSite accepts.
        ''' </summary>
        Public LogFormat As String
        Public LogWildcard As String
        ''' <summary>
        ''' The values returned are the stored ones, so the -1 default sentinel never comes back; it
        ''' has already been replaced or kept as sent.
        ''' </summary>
        Public LogDaysBeforeDelete As Integer

        'Ralvelia log settings
        Public SmarterLogDirectory As String
        Public SmarterLogMonthsBeforeDelete As Integer
        Public ExportPath As String
        Public ExportPathURL As String

        'Miscellaneous settings
        Public TimeZoneID As Integer

        'Status
        Public SiteStatus As String

        'Ftp settings
        Public ftp_Enabled As Boolean
        ''' <summary>
        ''' The ftp_ fields copy FtpSettingsClass one to one, including the FTP and proxy passwords
        ''' as stored.
        ''' </summary>
        Public ftp_Server As String
        Public ftp_port As Integer
        Public ftp_Username As String
        Public ftp_Password As String
        Public ftp_Interval As Integer
        Public ftp_Directory As String

        'Proxy settings
        Public ftp_ProxyType As String
        Public ftp_ProxyAddress As String
        Public ftp_ProxyPort As Integer
        Public ftp_ProxyUsername As String
        Public ftp_ProxyPassword As String
    End Structure

    ''' <summary>
    ''' List reply used by GetAllSites and GetSitesForServer; Sites is only assigned on success.
    ''' </summary>
    Public Structure SiteInfoArrayResult
        Public Result As Boolean
        Public ResultCode As Integer
        Public Message As String
        Public Sites() As SiteInfo
    End Structure

    ''' <summary>
    ''' Single-site reply used by GetSite and GetSiteStatus.
    ''' </summary>
    Public Structure SiteInfoResult
        Public Result As Boolean
        Public ResultCode As Integer
        Public Message As String
        Public Site As SiteInfo
    End Structure

    ''' <summary>
    ''' Lists every site. With IncludeDetails it also loads each site's ConfigSiteSettings and
    ''' copies the log, export, status and FTP fields. One failing site load fails the whole call
    ''' with -1, and no partial list is returned.
    ''' </summary>
    <WebMethod(Description:="Returns all sites listed in the MRS.")> _
    Public Function GetAllSites(ByVal authUserName As String, ByVal authPassword As String, ByVal IncludeDetails As Boolean) As SiteInfoArrayResult
        Dim res As New SiteInfoArrayResult
        Dim sites() As ConfigSite
        Dim cs As ConfigSite
        Dim sdt As SiteInfo
        Dim s As New ArrayList

        Try
            ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -403
            res.Message = ex.Message
            Return res
        End Try

        Try
            sites = ConfigSite.GetAll
            For Each cs In sites
                ' A fresh SiteInfo per site keeps detail fields from the previous loop pass out of
                ' a site whose details are not loaded.
                sdt = New SiteInfo
                If IncludeDetails Then
                    ' One settings load per site, so a detailed listing of N sites makes N extra
                    ' lookups.
                    Dim css As ConfigSiteSettings = ConfigSiteSettings.GetOne(cs.ID)
                    Dim ftpsettings As FtpSettingsClass = css.FtpSettings

                    sdt.ExportPath = css.LogFileExportPath
                    sdt.ExportPathURL = css.LogFileExportPathURL
                    sdt.LogDaysBeforeDelete = css.LogMaxDays
                    sdt.LogDirectory = css.LogFilePath
                    sdt.LogFormat = css.LogFileFormat
                    sdt.LogWildcard = css.LogFileWildcard
                    sdt.SmarterLogDirectory = css.SmarterLogPath
                    sdt.SmarterLogMonthsBeforeDelete = css.SmarterLogMaxMonths
                    sdt.TimeZoneID = css.TimeZoneID

                    ' CurrentAction serves as the status, for example "Moving" while
                    ' internalMoveSite has a move under way, or "" when idle.
                    sdt.SiteStatus = css.CurrentAction

                    sdt.ftp_Enabled = ftpsettings.Enabled
                    sdt.ftp_Server = ftpsettings.Server
                    sdt.ftp_port = ftpsettings.Port
                    sdt.ftp_Username = ftpsettings.Username
                    sdt.ftp_Password = ftpsettings.Password
                    sdt.ftp_Directory = ftpsettings.Directory
                    sdt.ftp_Interval = ftpsettings.Interval
                    sdt.ftp_ProxyAddress = ftpsettings.ProxyAddress
                    sdt.ftp_ProxyPassword = ftpsettings.ProxyPassword
                    sdt.ftp_ProxyPort = ftpsettings.ProxyPort
                    sdt.ftp_ProxyType = ftpsettings.ProxyType
                    sdt.ftp_ProxyUsername = ftpsettings.ProxyUsername
                End If
                sdt.ServerID = cs.ServerID
                sdt.SiteID = cs.ID
                sdt.DomainName = cs.Name

                ' ArrayList.Add boxes a copy of the structure, so reusing sdt on the next pass
                ' does not change entries already added.
                s.Add(sdt)
            Next

            res.Result = True
            res.ResultCode = 1
            res.Message = String.Empty
            ' ToArray(GetType(SiteInfo)) builds a typed SiteInfo array; assigning its Array return
            ' value to Sites relies on the implicit conversion VB allows with Option Strict Off.
            ' With no sites the result is an empty array.
            res.Sites = s.ToArray(GetType(SiteInfo))
            Return res
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -1
            res.Message = "An error occurred while getting the sites. " + ex.Message
            Return res
        End Try
    End Function

    ''' <summary>
    ''' Same per-site copy as GetAllSites, limited to the sites GetAllForServer returns for
    ''' ServerID. The two loops are duplicated and must be changed together. ServerID is not
    ''' validated here.
    ''' </summary>
    <WebMethod(Description:="Returns all site for a Server listed in the MRS.")> _
    Public Function GetSitesForServer(ByVal authUserName As String, ByVal authPassword As String, ByVal ServerID As Integer, ByVal IncludeDetails As Boolean) As SiteInfoArrayResult
        Dim res As New SiteInfoArrayResult
        Dim sites() As ConfigSite
        Dim cs As ConfigSite
        Dim sdt As SiteInfo
        Dim s As New ArrayList

        Try
            ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -403
            res.Message = ex.Message
            Return res
        End Try

        Try
            sites = ConfigSite.GetAllForServer(ServerID)
            For Each cs In sites
                sdt = New SiteInfo
                If IncludeDetails Then
                    Dim css As ConfigSiteSettings = ConfigSiteSettings.GetOne(cs.ID)
                    Dim ftpsettings As FtpSettingsClass = css.FtpSettings

                    sdt.ExportPath = css.LogFileExportPath
                    sdt.ExportPathURL = css.LogFileExportPathURL
                    sdt.LogDaysBeforeDelete = css.LogMaxDays
                    sdt.LogDirectory = css.LogFilePath
                    sdt.LogFormat = css.LogFileFormat
                    sdt.LogWildcard = css.LogFileWildcard
                    sdt.SmarterLogDirectory = css.SmarterLogPath
                    sdt.SmarterLogMonthsBeforeDelete = css.SmarterLogMaxMonths
                    sdt.TimeZoneID = css.TimeZoneID

                    sdt.SiteStatus = css.CurrentAction

                    sdt.ftp_Enabled = ftpsettings.Enabled
                    sdt.ftp_Server = ftpsettings.Server
                    sdt.ftp_port = ftpsettings.Port
                    sdt.ftp_Username = ftpsettings.Username
                    sdt.ftp_Password = ftpsettings.Password
                    sdt.ftp_Directory = ftpsettings.Directory
                    sdt.ftp_Interval = ftpsettings.Interval
                    sdt.ftp_ProxyAddress = ftpsettings.ProxyAddress
                    sdt.ftp_ProxyPassword = ftpsettings.ProxyPassword
                    sdt.ftp_ProxyPort = ftpsettings.ProxyPort
                    sdt.ftp_ProxyType = ftpsettings.ProxyType
                    sdt.ftp_ProxyUsername = ftpsettings.ProxyUsername
                End If
                sdt.ServerID = cs.ServerID
                sdt.SiteID = cs.ID
                sdt.DomainName = cs.Name

                s.Add(sdt)
            Next

            res.Result = True
            res.ResultCode = 1
            res.Message = String.Empty
            res.Sites = s.ToArray(GetType(SiteInfo))
            Return res
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -1
            res.Message = "An error occurred while getting the sites. " + ex.Message
            Return res
        End Try
    End Function

    ''' <summary>
    ''' Returns full details for one site, always including settings and FTP fields. SiteID is not
    ''' checked first. A missing site or settings record surfaces as an exception caught below,
    ''' returning -1, rather than as its own code.
    ''' </summary>
    <WebMethod(Description:="Returns one site listed in the MRS.")> _
    Public Function GetSite(ByVal authUserName As String, ByVal authPassword As String, ByVal SiteID As Integer) As SiteInfoResult
        Dim res As New SiteInfoResult
        Dim cs As ConfigSite
        Dim css As ConfigSiteSettings
        Dim ftpsettings As FtpSettingsClass
        Dim sdt As New SiteInfo

        Try
            ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -403
            res.Message = ex.Message
            Return res
        End Try

        Try
            cs = ConfigSite.GetOne(SiteID)
            ' Settings are read before the site fields are copied, so a failure in either lookup
            ' stops the method before any field is set.
            css = ConfigSiteSettings.GetOne(SiteID)
            ftpsettings = css.FtpSettings

            sdt.ExportPath = css.LogFileExportPath
            sdt.ExportPathURL = css.LogFileExportPathURL
            sdt.LogDaysBeforeDelete = css.LogMaxDays
            sdt.LogDirectory = css.LogFilePath
            sdt.LogFormat = css.LogFileFormat
            sdt.LogWildcard = css.LogFileWildcard
            sdt.SmarterLogDirectory = css.SmarterLogPath
            sdt.SmarterLogMonthsBeforeDelete = css.SmarterLogMaxMonths
            sdt.TimeZoneID = css.TimeZoneID

            sdt.ServerID = cs.ServerID
            sdt.SiteID = cs.ID
            sdt.DomainName = cs.Name

            ' Same status source as the list methods: the settings' CurrentAction.
            sdt.SiteStatus = css.CurrentAction

            sdt.ftp_Enabled = ftpsettings.Enabled
            sdt.ftp_Server = ftpsettings.Server
            sdt.ftp_port = ftpsettings.Port
            sdt.ftp_Username = ftpsettings.Username
            sdt.ftp_Password = ftpsettings.Password
            sdt.ftp_Directory = ftpsettings.Directory
            sdt.ftp_Interval = ftpsettings.Interval
            sdt.ftp_ProxyAddress = ftpsettings.ProxyAddress
            sdt.ftp_ProxyPassword = ftpsettings.ProxyPassword
            sdt.ftp_ProxyPort = ftpsettings.ProxyPort
            sdt.ftp_ProxyType = ftpsettings.ProxyType
            sdt.ftp_ProxyUsername = ftpsettings.ProxyUsername

            res.Result = True
            res.ResultCode = 1
            res.Message = String.Empty
            res.Site = sdt

            Return res
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -1
            res.Message = "An error occurred while getting the site. " + ex.Message
            Return res
        End Try
    End Function

    ''' <summary>
    ''' Reads a site's live status from the server that hosts it. The method looks up the site, then
    ''' its server, then reads the whole site_status table from that server's IP and keeps the
    ''' Status of the first row for this site. Only SiteStatus is set in the returned SiteInfo.
    ''' </summary>
    <WebMethod(Description:="Returns the status for one site listed in the MRS.")> _
    Public Function GetSiteStatus(ByVal authUserName As String, ByVal authPassword As String, ByVal SiteID As Integer) As SiteInfoResult
        Dim res As New SiteInfoResult
        Dim cs As ConfigSite
        Dim srv As ConfigServer
        Dim sdt As New SiteInfo
        Dim dt As DataTable
        Dim rows() As DataRow
        Dim row As DataRow
        Dim status As String

        Try
            ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -403
            res.Message = ex.Message
            Return res
        End Try

        Try
            cs = ConfigSite.GetOne(SiteID)
            ' A missing site leaves cs as Nothing, so cs.ServerID throws and the call ends in the
            ' -1 catch.
            srv = ConfigServer.GetOne(cs.ServerID)
            ' The timeout passed is QueryTimeout multiplied by 60 * 1000; for example a
            ' QueryTimeout of 5 gives 300000.
            dt = ServiceCommunication.ExecuteQuery(srv.IP, "select * from site_status", Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
            If dt IsNot Nothing Then
                ' Filters the table in memory with a quoted expression, for example siteID='12'.
                ' Only the first matching row is read because of the Exit For.
                rows = dt.Select("siteID='" & SiteID & "'")
                For Each row In rows
                    ' CStr on a DBNull Status throws an InvalidCastException, which the catch
                    ' reports as -1.
                    status = CStr(row("Status"))

                    Exit For
                Next
                ' If no row matches, status keeps its initial Nothing and the call still reports
                ' success.
                sdt.SiteStatus = status
            Else
                ' A Nothing table is the only case that returns a failure result while still
                ' attaching a Site, whose SiteStatus is "".
                res.Message = "Cannot retrieve site status."
                res.Result = False
                res.ResultCode = -1
                sdt.SiteStatus = ""
                res.Site = sdt
                Return res
            End If

            res.Message = ""
            res.Result = True
            res.ResultCode = 1
            res.Site = sdt

            Return res
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -1
            res.Message = "An error occurred while getting the site status. " + ex.Message
            Return res
        End Try
    End Function

    ''' <summary>
    ''' Moves a site to another server. CopyFiles True runs the staged remote move in
    ''' internalMoveSite, and False rewrites only configuration through moveSiteConfigOnly. Both
    ''' helpers return a string rather than a result, and the Select below maps its prefix onto a
    ''' result code.
    ''' </summary>
    <WebMethod(Description:="Moves one site from one Server to another Server listed in the MRS.")> _
    Public Function MoveSite(ByVal authUserName As String, ByVal authPassword As String, ByVal SiteID As Integer, ByVal DestServerID As Integer, ByVal DestSmarterLogPath As String, ByVal DestLogFilePath As String, ByVal DestExportPath As String, ByVal DestExportPathURL As String, ByVal CopyFiles As Boolean) As GenericResult
        Dim temp As String
        Dim res As New GenericResult

        Try
            ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -403
            res.Message = ex.Message
            Return res
        End Try

        Try
            If CopyFiles Then
                ' Both helpers catch their own exceptions and return "ERROR: …" instead, so the
                ' Catch below is reached only by failures outside them.
                temp = Me.internalMoveSite(SiteID, DestServerID, DestSmarterLogPath, DestLogFilePath, DestExportPath, DestExportPathURL)
            Else
                temp = Me.moveSiteConfigOnly(SiteID, DestServerID, DestSmarterLogPath, DestLogFilePath, DestExportPath, DestExportPathURL)
            End If

            ' Select Case True takes the first Case whose expression is True. "ERROR: Site does
            ' not exist" gives -3 and "OK: Move initiated" gives 1. A raw remote status, such as a
            ' non-OK reply passed back from a move check, matches neither pattern and gives -2
            ' with that text.
            Select Case True
                Case temp Like "ERROR*"
                    res.Result = False
                    res.ResultCode = -3
                    res.Message = temp
                Case temp Like "OK*"
                    res.Result = True
                    res.ResultCode = 1
                    res.Message = String.Empty
                Case Else
                    res.Result = False
                    res.ResultCode = -2
                    res.Message = temp
            End Select

            Return res
        Catch ex As Exception
            res.Result = False
            res.ResultCode = -1
            res.Message = temp
            Return res
        End Try
    End Function

    ''' <summary>
    ''' Starts a move that copies files, after checks on both servers. It asks the source for the
    ''' size needed, then asks the destination whether its target folder can take that size. It then
    ''' marks the settings "Moving" with the destination details, asks the destination to begin, and
    ''' finally calls updateOneSite. The ServerID of the site and settings is not changed here. The
    ''' method is public and does its own lookups but no authentication.
    ''' </summary>
    Public Function internalMoveSite(ByVal siteID As Integer, ByVal MoveServerID As Integer, ByVal MoveSmarterLogPath As String, ByVal MoveLogFilePath As String, ByVal newLogFileExportPath As String, ByVal newLogFileExportPathURL As String) As String
        Dim s, d As ConfigServer
        Dim dt As DataTable
        ' Stays 0 unless the source check reports OK, and is sent to the destination check as the
        ' required size.
        Dim Required As Long = 0
        Dim result As String

        Try
            ' Each stage writes a numbered trace line to MoveLog.log, so the last step logged
            ' shows where a move stopped.
            Utility.Log.Trace(String.Format("Moving {0} - Step 1", siteID), "MoveLog.log", 1, "", -1)
            Dim cs As ConfigSite = ConfigSite.GetOne(siteID)
            If cs Is Nothing Then
                result = "ERROR: Site does not exist"
                Return result
            End If

            Dim css As ConfigSiteSettings = cs.GetSiteSettings()

            Utility.Log.Trace(String.Format("Moving {0} - Step 2", siteID), "MoveLog.log", 1, "", -1)
            ' A non-empty CurrentAction blocks a new move, and moveSiteConfigOnly applies the same
            ' rule, so one site runs only one action at a time.
            If css.CurrentAction <> "" Then
                result = "ERROR: Site already performing action: " & css.CurrentAction
                Return result
            End If

            ' Both servers are loaded before either is checked; if both are missing, the source
            ' error is the one returned.
            s = ConfigServer.GetOne(cs.ServerID)
            d = ConfigServer.GetOne(MoveServerID)
            If s Is Nothing Then
                result = "ERROR: Source server doesn't exist"
                Return result
            End If
            If d Is Nothing Then
                result = "ERROR: Destination server doesn't exist"
                Return result
            End If

            Utility.Log.Trace(String.Format("Moving {0} - Step 3 - from {1} to {2}", siteID, s.Name, d.Name), "MoveLog.log", 1, "", -1)
            ' The source check is expected to return at least one row with Status and
            ' SizeRequired. Any Status other than "OK" is returned as is, and MoveSite maps it to
            ' -2 unless it starts with "ERROR".
            dt = ServiceCommunication.ExecuteQuery(s.IP, "select * from move_source_check(" & siteID & ")", Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
            If dt.Rows(0)("Status") = "OK" Then
                Required = CLng(dt.Rows(0)("SizeRequired"))
            Else
                result = CStr(dt.Rows(0)("Status"))
                Return result
            End If

            Utility.Log.Trace(String.Format("Moving {0} - Step 4 - Source check ok", siteID), "MoveLog.log", 1, "", -1)
            ' The destination path is MoveSmarterLogPath + separator + "WebLogs" + separator +
            ' siteID, with single quotes doubled for the SQL literal. For example "D:\Data" with
            ' site 12 and 1048576 bytes needed sends move_destination_check('D:\Data\WebLogs\12',
            ' 1048576), and "O'Brien" becomes "O''Brien".
            dt = ServiceCommunication.ExecuteQuery(d.IP, "select * from move_destination_check('" & Replace(MoveSmarterLogPath, "'", "''") & IO.Path.DirectorySeparatorChar & "WebLogs" & IO.Path.DirectorySeparatorChar & siteID.ToString & "', " & Required.ToString & ")", Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
            If dt.Rows(0)("Status") <> "OK" Then
                result = CStr(dt.Rows(0)("Status"))
                Return result
            End If

            Utility.Log.Trace(String.Format("Moving {0} - Step 5 - Dest check ok", siteID), "MoveLog.log", 1, "", -1)
            'BEGIN SERVICECOMMUNICATIONS + SERVICE: If we get to here all appears ready for a move to start.
            css.CurrentAction = "Moving"
            ' The destination server ID and paths are stored in the Move* fields rather than in
            ' ServerID, SmarterLogPath or LogFilePath.
            css.MoveServerID = MoveServerID
            css.MoveSmarterLogPath = MoveSmarterLogPath
            css.MoveLogFilePath = MoveLogFilePath
            Dim index As Integer = MoveSmarterLogPath.IndexOf(":")
            ' The stored destination IP is passed back in the move_begin_moving call below.
            css.MoveDestIP = d.IP
            ' The export path and URL are overwritten at once, before the destination agrees to
            ' begin.
            css.LogFileExportPath = newLogFileExportPath
            css.LogFileExportPathURL = newLogFileExportPathURL
            ' This save marks the site "Moving" and stores the targets before move_begin_moving
            ' runs. If that call returns a non-OK status, CurrentAction is cleared again so step 2
            ' accepts later moves.
            css.Save()

            Utility.Log.Trace(String.Format("Moving {0} - Step 6", siteID), "MoveLog.log", 1, "", -1)
            ' Asks the destination server, not the source, to begin, passing the site ID and its
            ' own IP as stored in MoveDestIP.
            dt = ServiceCommunication.ExecuteQuery(d.IP, String.Format("select * from move_begin_moving({0}, '{1}')", siteID, css.MoveDestIP), Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
            If dt.Rows(0)("Status") <> "OK" Then
                ' Only CurrentAction is cleared on this path; the Move* fields and the new export
                ' paths saved above stay in the settings.
                css.CurrentAction = ""
                css.Save()
                result = CStr(dt.Rows(0)("Status"))
                Return result
            End If

            Utility.Log.Trace(String.Format("Moving {0} - Step 7 - Move Started", siteID), "MoveLog.log", 1, "", -1)
            ' Runs only once the "Moving" state is saved and the destination has accepted the
            ' move.
            ServiceCommunication.updateOneSite(siteID)

            Utility.Log.Trace(String.Format("Moving {0} - Step 8 - Site updated", siteID), "MoveLog.log", 1, "", -1)
            result = "OK: Move initiated"

            Return result
        Catch ex As Exception
            ' The full exception is logged to MoveLog.log, while the returned string carries only
            ' ex.Message behind the "ERROR: " prefix that MoveSite maps to -3.
            Utility.Log.Trace(String.Format("Moving {0} - Exception: {1}", siteID, ex.ToString), "MoveLog.log", 1, "", -1)
            result = "ERROR: " + ex.Message
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Moves a site between servers by configuration alone. It writes the destination ServerID and
    ''' new paths into the settings, saves them, then saves the same ServerID on the site record and
    ''' calls updateOneSite. There are no remote checks and no "Moving" state. Only the destination
    ''' server is checked; the current server is not looked up.
    ''' </summary>
    Private Function moveSiteConfigOnly(ByVal siteID As Integer, ByVal MoveServerID As Integer, ByVal MoveSmarterLogPath As String, ByVal MoveLogFilePath As String, ByVal newLogFileExportPath As String, ByVal newLogFileExportPathURL As String) As String
        Try
            Dim cs As ConfigSite = ConfigSite.GetOne(siteID)
            If cs Is Nothing Then Return "ERROR: Site does not exist"
            Dim css As ConfigSiteSettings = cs.GetSiteSettings()
            ' The same busy rule as internalMoveSite, so a site in the middle of a staged move
            ' cannot also have its configuration moved.
            If css.CurrentAction <> "" Then Return "ERROR: Site already performing action: " & css.CurrentAction
            If ConfigServer.GetOne(MoveServerID) Is Nothing Then Return "ERROR: Destination server doesn't exist"

            ' Unlike internalMoveSite, this writes the live ServerID, SmarterLogPath and
            ' LogFilePath directly.
            css.ServerID = MoveServerID
            css.SmarterLogPath = MoveSmarterLogPath
            css.LogFilePath = MoveLogFilePath
            css.LogFileExportPath = newLogFileExportPath
            css.LogFileExportPathURL = newLogFileExportPathURL
            ' Settings are saved before the site record. If the second save fails, the settings
            ' already point at the new server while the site record does not.
            css.Save()
            cs.ServerID = MoveServerID
            cs.Save()
            ' Runs after both records carry the new server ID.
            ServiceCommunication.updateOneSite(siteID)
            Return "OK: Site configuration moved"
        Catch ex As Exception
            Return "ERROR: " + ex.Message
        End Try
    End Function
End Class
End Namespace
