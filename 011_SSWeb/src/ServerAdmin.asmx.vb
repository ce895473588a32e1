Imports System.Web.Services
Imports RalveLia
Imports RalveLia.Config
Imports System.ComponentModel
Imports System.Web

Namespace SSWeb
 
    ''' <summary>
    ''' The ServiceFunctions class will hold various functions that can be used by multiple .asmx files.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ServiceFunctions

        ''' <summary>
        ''' Compares the input authString with the SMTAdmin information in the .config
        ''' </summary>
        ''' <param name="authString"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Authenticate(ByVal authString As String) As Boolean

            Dim compareString As String
            Dim GConfig As ConfigSettings = AppConfigFile.Settings

            compareString = GConfig.RalveLiaAdmin & "/" & GConfig.RalveLiaPassword

            If (String.Compare(authString, compareString) = 0) Then
                Return True
            End If

            Return False

        End Function

        ''' <summary>
        ''' This method calls Authenticate and throws an error if the function returns false.
        ''' </summary>
        ''' <param name="authString"></param>
        ''' <remarks></remarks>
        Public Shared Sub AuthenticateWithException(ByVal authString As String)
            If (Authenticate(authString) = False) Then
                Throw New Exception("Not Authorized")
            End If
        End Sub

        ''' <summary>
        ''' Compares the input authString with the SSAdminInformation in the .config
        ''' </summary>
        ''' <param name="UserName"></param>
        ''' <param name="Password"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function Authenticate(ByVal UserName As String, ByVal Password As String) As Boolean

            Dim GConfig As ConfigSettings = AppConfigFile.Settings

            If (UserName.ToLower = GConfig.RalveLiaAdmin.ToLower) Then
                If (Password = GConfig.RalveLiaPassword) Then
                    Return True
                End If
            End If

            Return False

        End Function

        ''' <summary>
        ''' This method calls Authenticate and throws an error if the function returns false.
        ''' </summary>
        ''' <param name="UserName"></param>
        ''' <param name="Password"></param>
        ''' <remarks></remarks>
        Public Shared Sub AuthenticateWithException(ByVal UserName As String, ByVal Password As String)
            If (Authenticate(UserName, Password) = False) Then
                Throw New Exception("Not Authorized")
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Web services for serverated admin related tasks such as adding remote servers, saving global settings, etc.
    ''' </summary>
    ''' <remarks></remarks>
    <Web.Services.WebService(Namespace:="http://www.examplesoft.example/ralvelia/ServerAdmin.asmx")> _
    Public Class ServerAdmin
        Inherits System.Web.Services.WebService


#Region " Web Services Designer Generated Code "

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
            components = New System.ComponentModel.Container
        End Sub

        'void Dispose(Boolean disposing) executes in two distinct scenarios.
        'If disposing equals true, the method has been called directly
        'or indirectly by a user's code. Managed and unmanaged resources
        'can be disposed.
        'If disposing equals false, the method has been called by the 
        'runtime from inside the finalizer and you should not reference 
        'other objects. Only unmanaged resources can be disposed.
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            'CODEGEN: This method is required by the Web Services Designer
            'Do not modify it using the code editor.
            If disposing Then
                If Not ((components) Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

#End Region

#Region " Web Methods "
#Region " Data Structures "
        ''' <summary>
        ''' The GlobalDefaultsResult struct contains the returned results from GetGlobalDefaults.
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure GlobalDefaultsResult
            ''' <summary>
            ''' Boolean value based on whether or not the service call was successful.
            ''' </summary>
            ''' <remarks></remarks>
            Public Result As Boolean
            ''' <summary>
            ''' An integer value representing the reason for the failure. 1=success, 0=not initiated, negative=failure.
            ''' </summary>
            ''' <remarks></remarks>
            Public ResultCode As Integer
            ''' <summary>
            ''' A string representation of the reason for a failure, or empty string in success.
            ''' </summary>
            ''' <remarks></remarks>
            Public Message As String

            ''' <summary>
            ''' The username needed to access the MRS.
            ''' </summary>
            ''' <remarks></remarks>
            Public RalveLiaAdmin As String
            ''' <summary>
            ''' The password needed to access the MRS.
            ''' </summary>
            ''' <remarks></remarks>
            Public RalveLiaPassword As String
            ''' <summary>
            ''' Default max month history to keep in days.
            ''' </summary>
            ''' <remarks></remarks>
            Public DefaultMaxMonthsHistory As Integer
            ''' <summary>
            ''' Default max space to use when retaining partial days.
            ''' </summary>
            ''' <remarks></remarks>
            Public DefaultMaxSpaceMegs As Integer
            ''' <summary>
            ''' The default SMTP server.
            ''' </summary>
            ''' <remarks></remarks>
            Public DefaultSMTPServer As String
            ''' <summary>
            ''' The default number of rows returned in a custom report.
            ''' </summary>
            ''' <remarks></remarks>
            Public DefaultCustomReportItemLimit As Integer
            ''' <summary>
            ''' The default number of days included in a standard report.
            ''' </summary>
            ''' <remarks></remarks>
            Public DefaultStandardReportDayRange As Integer
            ''' <summary>
            ''' The default number of days included in a custom report.
            ''' </summary>
            ''' <remarks></remarks>
            Public DefaultCustomReportDayRange As Integer
            ''' <summary>
            ''' The default sender address for emailed reposts.
            ''' </summary>
            ''' <remarks></remarks>
            Public FromEmailAddress As String
            ''' <summary>
            ''' The extensions that tell us a page is a page.
            ''' </summary>
            ''' <remarks></remarks>
            Public PageExtensions As ArrayList
            ''' <summary>
            ''' The extensions that tell us a page is dynamic.
            ''' </summary>
            ''' <remarks></remarks>
            Public DynamicPageExtensions As ArrayList
            ''' <summary>
            ''' The extensions that tell us a page is a download.
            ''' </summary>
            ''' <remarks></remarks>
            Public DownloadExtensions As ArrayList
            ''' <summary>
            ''' The extensions that tell us a page is a document.
            ''' </summary>
            ''' <remarks></remarks>
            Public DocumentExtensions As ArrayList
            ''' <summary>
            ''' The extensions used to query for hack attempts.
            ''' </summary>
            ''' <remarks></remarks>
            Public HackAttemptExtensions As ArrayList
            ''' <summary>
            ''' The extensions that tell us a page is an image.
            ''' </summary>
            ''' <remarks></remarks>
            Public ImageExtensions As ArrayList
            ''' <summary>
            ''' The Standard Font Size in pixels.
            ''' </summary>
            ''' <remarks></remarks>
            Public StandardFontSize As Integer
            ''' <summary>
            ''' The default number of days of log files to keep.
            ''' </summary>
            ''' <remarks></remarks>
            Public DefaultLogFileDays As Integer
            ''' <summary>
            ''' The default number of months of statistics to keep.
            ''' </summary>
            ''' <remarks></remarks>
            Public DefaultSmarterLogFileMonths As Integer
            ''' <summary>
            ''' Default number of fields to ask for, per batch, per thread.
            ''' </summary>
            ''' <remarks></remarks>
            Public DefaultNumberOfIPToResolve As Integer
            ''' <summary>
            ''' Default number of miliseconds to try and resolve address.
            ''' </summary>
            ''' <remarks></remarks>
            Public DefaultNumberOfMiliSecondsToTryResolveIP As Integer
            ''' <summary>
            ''' Maximum number of threads to resolve IP addresses.
            ''' </summary>
            ''' <remarks></remarks>
            Public MaxThreadsToResolveAtOnce As Integer
            ''' <summary>
            ''' How long to keep results in cache.
            ''' </summary>
            ''' <remarks></remarks>
            Public DefaultLengthToKeepDNSCache As Integer
            ''' <summary>
            ''' The default time to sleep between checks for email reports that need to be sent.
            ''' </summary>
            ''' <remarks></remarks>
            Public EmailReportsSleepTime As Integer
            ''' <summary>
            ''' The default frequency at which we check to see if a report should be sent.
            ''' </summary>
            ''' <remarks></remarks>
            Public EmailReportsSendInterval As Integer
            ''' <summary>
            ''' Determines whether or not to send problem emails if a report fails to send.
            ''' </summary>
            ''' <remarks></remarks>
            Public EmailReportsSendErrorEmails As Boolean
            ''' <summary>
            ''' Determines whether or not to send an overtime email if a report takes longer than X minutes.
            ''' </summary>
            ''' <remarks></remarks>
            Public EmailReportsSendOverTimeEmail As Boolean
            ''' <summary>
            ''' The time in minutes an emailed report can take before an email is sent to the administrator.
            ''' </summary>
            ''' <remarks></remarks>
            Public EmailReportsTotalTimeToProcess As String
            ''' <summary>
            ''' The default number of emailed reports that can be processed at once.
            ''' </summary>
            ''' <remarks></remarks>
            Public EmailReportsThreadsToRunAtOnce As Integer
            ''' <summary>
            ''' The default maximum number of rows allowed in an emailed report.
            ''' </summary>
            ''' <remarks></remarks>
            Public EmailReportsMaxRowsToReturn As Integer
            ''' <summary>
            ''' The email address for sending problem reports.
            ''' </summary>
            ''' <remarks></remarks>
            Public ProblemEmailAddress As String
            ''' <summary>
            ''' The SMTP Server to send problem emails to.
            ''' </summary>
            ''' <remarks></remarks>
            Public ProblemSMTPServer As String
            ''' <summary>
            ''' The Report Row option values.
            ''' </summary>
            ''' <remarks></remarks>
            Public RowOptionsList As String
            ''' <summary>
            ''' The license key that was installed when the product was installed.
            ''' </summary>
            ''' <remarks></remarks>
            Public LicenseKey As String
            ''' <summary>
            ''' The activation key for this installation.
            ''' </summary>
            ''' <remarks></remarks>
            Public ActivationKey As String
        End Structure

        ''' <summary>
        ''' Information about a remote server for WebMethods to return.
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure ServerInfo
            ''' <summary>
            ''' An integer representing the servers ID.
            ''' </summary>
            ''' <remarks></remarks>
            Public ServerID As Integer
            ''' <summary>
            ''' A string representation of the servers IP.
            ''' </summary>
            ''' <remarks></remarks>
            Public IP As String
            ''' <summary>
            ''' A string representation of the servers name.
            ''' </summary>
            ''' <remarks></remarks>
            Public Name As String
        End Structure

        ''' <summary>
        ''' A generic result with an info array when returning multiple ServerInfo batches.
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure ServerInfoArrayResult
            ''' <summary>
            ''' Boolean value based on whether or not the service call was successful.
            ''' </summary>
            ''' <remarks></remarks>
            Public Result As Boolean
            ''' <summary>
            ''' An integer value representing the reason for the failure. 1=success, 0=not initiated, negative=failure.
            ''' </summary>
            ''' <remarks></remarks>
            Public ResultCode As Integer
            ''' <summary>
            ''' A string representation of the reason for a failure, or empty string in success.
            ''' </summary>
            ''' <remarks></remarks>
            Public Message As String
            ''' <summary>
            ''' A ServerInfo array of remote servers.
            ''' </summary>
            ''' <remarks></remarks>
            Public Servers As ServerInfo()
        End Structure

        ''' <summary>
        ''' A result with an info array of remote servers.
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure ServerInfoResult
            ''' <summary>
            ''' Boolean value based on whether or not the service call was successful.
            ''' </summary>
            ''' <remarks></remarks>
            Public Result As Boolean
            ''' <summary>
            ''' An integer value representing the reason for the failure. 1=success, 0=not initiated, negative=failure.
            ''' </summary>
            ''' <remarks></remarks>
            Public ResultCode As Integer
            ''' <summary>
            ''' A string representation of the reason for a failure, or empty string in success.
            ''' </summary>
            ''' <remarks></remarks>
            Public Message As String
            ''' <summary>
            ''' A ServerInfo array of remote servers.
            ''' </summary>
            ''' <remarks></remarks>
            Public Servers As ServerInfo()
        End Structure

        ''' <summary>
        ''' A generic result.
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure GenericResult
            ''' <summary>
            ''' Boolean value based on whether or not the service call was successful.
            ''' </summary>
            ''' <remarks></remarks>
            Public Result As Boolean
            ''' <summary>
            ''' An integer value representing the reason for the failure. 1=success, 0=not initiated, negative=failure.
            ''' </summary>
            ''' <remarks></remarks>
            Public ResultCode As Integer
            ''' <summary>
            ''' A string representation of the reason for a failure, or empty string in success.
            ''' </summary>
            ''' <remarks></remarks>
            Public Message As String
        End Structure
#End Region


        ''' <summary>
        ''' This WebMethod returns the global application defaults.
        ''' </summary>
        ''' <param name="authUserName"></param>
        ''' <param name="authPassword"></param>
        ''' <returns>A GlobalDefaultsResult has been returned with most configuration values set.</returns>
        ''' <remarks></remarks>
        <WebMethod(Description:="Returns the Global defaults for the MRS.")> Public Function GetGlobalDefaults(ByVal authUserName As String, ByVal authPassword As String) As GlobalDefaultsResult
            'General variables
            Dim result As New GlobalDefaultsResult
            Dim GConfig As ConfigSettings = AppConfigFile.Settings

            'Authentication
            Try
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
            Catch ex As Exception
                'Authentication failed
                result.Result = False
                result.ResultCode = -403
                result.Message = ex.Message
                Return result
            End Try

            'Everything looks good, return the defaults
            With GConfig
                result.ActivationKey = .ActivationKey
                result.DefaultCustomReportDayRange = .DefaultCustomReportDayRange
                result.DefaultCustomReportItemLimit = .DefaultCustomReportItemLimit
                result.DefaultLengthToKeepDNSCache = .DefaultLengthToKeepDNSCache
                result.DefaultLogFileDays = .DefaultLogFileDays
                result.DefaultMaxMonthsHistory = .DefaultMaxMonthsHistory
                result.DefaultMaxSpaceMegs = .DefaultMaxSpaceMegs
                result.DefaultNumberOfIPToResolve = .DefaultNumberOfIPToResolve
                result.DefaultNumberOfMiliSecondsToTryResolveIP = .DefaultNumberOfMiliSecondsToTryResolveIP
                result.DefaultSmarterLogFileMonths = .DefaultSmarterLogFileMonths
                result.DefaultSMTPServer = .DefaultSMTPServer
                result.DefaultStandardReportDayRange = .DefaultStandardReportDayRange
                result.DocumentExtensions = .DocumentExtensions
                result.DownloadExtensions = .DownloadExtensions
                result.DynamicPageExtensions = .DynamicPageExtensions
                result.EmailReportsMaxRowsToReturn = .EmailReportsMaxRowsToReturn
                result.EmailReportsSendErrorEmails = .EmailReportsSendErrorEmails
                result.EmailReportsSendInterval = .EmailReportsSendInterval
                result.EmailReportsSendOverTimeEmail = .EmailReportsSendOverTimeEmail
                result.EmailReportsSleepTime = .EmailReportsSleepTime
                result.EmailReportsThreadsToRunAtOnce = .EmailReportsThreadsToRunAtOnce
                result.EmailReportsTotalTimeToProcess = .EmailReportsTotalTimeToProcess
                result.FromEmailAddress = .FromEmailAddress
                result.HackAttemptExtensions = .HackAttemptExtensions
                result.ImageExtensions = .ImageExtensions
                result.LicenseKey = .LicenseKey
                result.MaxThreadsToResolveAtOnce = .MaxThreadsToResolveAtOnce
                result.PageExtensions = .PageExtensions
                result.ProblemEmailAddress = .ProblemEmailAddress
                result.ProblemSMTPServer = .ProblemSMTPServer
                result.RowOptionsList = .RowOptionsList
                result.RalveLiaAdmin = .RalveLiaAdmin
                result.RalveLiaPassword = .RalveLiaPassword
                result.StandardFontSize = .StandardFontSize
            End With

            'Success
            result.Result = True
            result.ResultCode = 1
            result.Message = String.Empty

            Return result

        End Function

        ''' <summary>
        ''' This WebMethod returns all registered servers on this MRS.
        ''' </summary>
        ''' <param name="authUserName"></param>
        ''' <param name="authPassword"></param>
        ''' <returns>An ArrayResult containing all Servers is returned.</returns>
        ''' <remarks></remarks>
        <WebMethod(Description:="Returns all servers associated with the MRS.")> Public Function GetServers(ByVal authUserName As String, ByVal authPassword As String) As ServerInfoArrayResult
            'General Variables
            Dim result As New ServerInfoArrayResult
            Dim servers As ConfigServer()
            Dim server As ConfigServer
            Dim serverInfoList As New ArrayList

            'Authentication
            Try
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
            Catch ex As Exception
                'Authentication failed
                result.Result = False
                result.ResultCode = -403
                result.Message = ex.Message
                Return result
            End Try

            'Get the servers
            servers = ConfigServer.GetAll()

            If servers.Length > 0 Then
                Dim si As ServerInfo
                For Each server In servers
                    si = New ServerInfo()
                    si.IP = server.IP
                    si.Name = server.Name
                    si.ServerID = server.ID
                    serverInfoList.Add(si)
                Next

                Try
                    result.Servers = CType(serverInfoList.ToArray(GetType(ServerInfo)), ServerInfo())
                    result.Result = True
                    result.ResultCode = 1
                    result.Message = String.Empty
                Catch ex As Exception
                    result.Result = False
                    result.ResultCode = -1
                    result.Message = "An error occurred while getting servers. " & ex.Message
                    Return result
                End Try

                Return result
            Else
                result.Servers = New ServerInfo() {}
                result.Result = True
                result.ResultCode = 1
                result.Message = String.Empty
                Return result
            End If

        End Function

        ''' <summary>
        ''' This WebMethod pings a server to verify that communication is working before saving it.
        ''' </summary>
        ''' <param name="authUserName"></param>
        ''' <param name="authPassword"></param>
        ''' <param name="ServerID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <WebMethod(Description:="Returns results from a ping to a server.")> Public Function PingServer(ByVal authUserName As String, ByVal authPassword As String, ByVal ServerID As Integer) As GenericResult
            'General Variables
            Dim result As New GenericResult
            Dim ifWorked As Boolean

            'Authentication
            Try
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
            Catch ex As Exception
                'Authentication failed
                result.Result = False
                result.ResultCode = -403
                result.Message = ex.Message
                Return result
            End Try

            Try
                ifWorked = ServiceCommunication.PingServer(ServerID)
                If ifWorked = False Then
                    result.Result = False
                    result.ResultCode = -2
                    result.Message = "The server did not respond in a timely manner."
                    Return result
                End If
                result.Result = True
                result.ResultCode = 1
                result.Message = String.Empty
                Return result
            Catch ex As Exception
                result.Result = False
                result.ResultCode = -1
                result.Message = "An error occurred while pinging the server. " & ex.Message
                Return result
            End Try

        End Function

        ''' <summary>
        ''' This WebMethod adds a server to the MRS.
        ''' </summary>
        ''' <param name="authUserName"></param>
        ''' <param name="authPassword"></param>
        ''' <param name="ServerID"></param>
        ''' <param name="ServerIP"></param>
        ''' <param name="ServerName"></param>
        ''' <returns>A GenericResult detailing the success or failure of the operation.</returns>
        ''' <remarks></remarks>
        <WebMethod(Description:="Adds a server to the MRS.")> Public Function AddServer(ByVal authUserName As String, ByVal authPassword As String, ByVal ServerID As Integer, ByVal ServerIP As String, ByVal ServerName As String) As GenericResult
            'General variables
            Dim result As New GenericResult
            Dim newServer As New ConfigServer

            'Authentication
            Try
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
            Catch ex As Exception
                result.Result = False
                result.ResultCode = -403
                result.Message = ex.Message
                Return result
            End Try

            'Are the inputs valid?
            If ConfigServer.ServerIDExists(ServerID) = False Then
                If ConfigServer.ServerIPExists(ServerIP) = False Then
                    Try
                        'Check for spaces in server names
                        If ServerName.IndexOf(" ") > -1 Then
                            result.Result = False
                            result.ResultCode = -1
                            result.Message = "The servers name cannot contain spaces."
                            Return result
                        Else
                            newServer.Name = ServerName
                        End If
                        If Not IsValidIP(ServerIP) Then
                            result.Result = False
                            result.ResultCode = -2
                            result.Message = "The IP was invalid, please enter a valid IP Address."
                            Return result
                        Else
                            newServer.IP = ServerIP
                        End If
                        Try
                            newServer.ID = ServerID
                        Catch ex As Exception
                            result.Result = False
                            result.ResultCode = -3
                            result.Message = "The server ID must be an integer."
                            Return result
                        End Try
                        'Everything appears valid.. add
                        newServer.Save()
                        result.Result = True
                        result.ResultCode = 1
                        result.Message = String.Empty
                        Return result
                    Catch ex As Exception
                        result.Result = False
                        result.ResultCode = -4
                        result.Message = "An error occurred while saving the new server. " & ex.Message
                        Return result
                    End Try
                Else
                    result.Result = False
                    result.ResultCode = -5
                    result.Message = "Server IP already exists on MRS"
                    Return result
                End If
            Else
                result.Result = False
                result.ResultCode = -6
                result.Message = "Server ID already exists on MRS"
                Return result
            End If
        End Function

        ''' <summary>
        ''' This WebMethod deletes a Server from the MRS.
        ''' </summary>
        ''' <param name="authUserName"></param>
        ''' <param name="authPassword"></param>
        ''' <param name="ServerID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <WebMethod(Description:="Deletes a server from the MRS.")> Public Function DeleteServer(ByVal authUserName As String, ByVal authPassword As String, ByVal ServerID As Integer) As GenericResult
            'General variables
            Dim result As New GenericResult

            'Authentication
            Try
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
            Catch ex As Exception
                result.Result = False
                result.ResultCode = -403
                result.Message = ex.Message
                Return result
            End Try

            Try
                ConfigServer.Delete(ServerID)
                result.Result = True
                result.ResultCode = 1
                result.Message = String.Empty
                Return result
            Catch ex As Exception
                result.Result = False
                result.ResultCode = -1
                result.Message = "An error occurred while deleting the server. " & ex.Message
                Return result
            End Try

        End Function

        ''' <summary>
        ''' This WebMethod updates a server on the MRS.
        ''' </summary>
        ''' <param name="authUserName"></param>
        ''' <param name="authPassword"></param>
        ''' <param name="ServerID"></param>
        ''' <param name="ServerIP"></param>
        ''' <param name="ServerName"></param>
        ''' <returns></returns>
        ''' <remarks>A GenericResult detailing success or failure is returned.</remarks> 
        <WebMethod(Description:="Updates a server in the MRS.")> Public Function UpdateServer(ByVal authUserName As String, ByVal authPassword As String, ByVal ServerID As Integer, ByVal ServerIP As String, ByVal ServerName As String) As GenericResult
            'General variables
            Dim result As New GenericResult
            Dim server As ConfigServer

            'Authentication
            Try
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
            Catch ex As Exception
                result.Result = False
                result.ResultCode = -403
                result.Message = ex.Message
                Return result
            End Try

            'Find the Server...
            Try
                server = ConfigServer.GetOne(ServerID)
                If ServerName.IndexOf(" ") > -1 Then
                    result.Result = False
                    result.ResultCode = -1
                    result.Message = "The servers name cannot contain spaces."
                    Return result
                End If
                If Not IsValidIP(ServerIP) Then
                    result.Result = False
                    result.ResultCode = -2
                    result.Message = "The IP was invalid, please enter a valid IP Address."
                    Return result
                End If
                If ServerIP <> server.IP AndAlso ConfigServer.ServerIPExists(ServerIP) Then
                    result.Result = False
                    result.ResultCode = -5
                    result.Message = "Server IP already exists on MRS"
                    Return result
                End If
                server.IP = ServerIP
                server.Name = ServerName
                server.Save()
                result.Result = True
                result.ResultCode = 1
                result.Message = String.Empty
                Return result
            Catch ex As Exception
                result.Result = False
                result.ResultCode = -1
                result.Message = "An error occurred while saving the server. " & ex.Message
                Return result
            End Try

        End Function

        ''' <summary>
        ''' Checks a string to see if its a valid IP address
        ''' </summary>
        ''' <param name="ip"></param>
        ''' <returns>A bool indicating if the IP is valid or not.</returns>
        ''' <remarks></remarks>
        Private Function IsValidIP(ByVal ip As String)
            Dim ipBits As String()
            Dim IsValid As Boolean = True

            ipBits = ip.Split(".")
            If ipBits.Length = 4 Then
                For Each ipBit As String In ipBits
                    Try
                        Dim m As Integer = Convert.ToInt32(ipBit)
                        If m > 255 Or m < 0 Then
                            IsValid = False
                            Exit For
                        End If
                    Catch
                        IsValid = False
                        Exit For
                    End Try
                Next
            Else
                IsValid = False
            End If

            Return IsValid
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Web service for getting information about the currently installed product and current license.
    ''' </summary>
    ''' <remarks></remarks>
    <Web.Services.WebService(Namespace:="http://www.examplesoft.example/ralvelia/ProductInfo.asmx")> _
    Public Class ProductInfo
        Inherits System.Web.Services.WebService


#Region " Web Services Designer Generated Code "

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
            components = New System.ComponentModel.Container
        End Sub

        'void Dispose(Boolean disposing) executes in two distinct scenarios.
        'If disposing equals true, the method has been called directly
        'or indirectly by a user's code. Managed and unmanaged resources
        'can be disposed.
        'If disposing equals false, the method has been called by the 
        'runtime from inside the finalizer and you should not reference 
        'other objects. Only unmanaged resources can be disposed.
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            'CODEGEN: This method is required by the Web Services Designer
            'Do not modify it using the code editor.
            If disposing Then
                If Not ((components) Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

#End Region

#Region " Web Methods "

        '*** Data Structures ***'
        ''' <summary>
        ''' A generic result containing information about the currently installed product.
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure ProductInfoResult
            ''' <summary>
            ''' Boolean value based on whether or not the service call was successful.
            ''' </summary>
            ''' <remarks></remarks>
            Public Result As Boolean
            ''' <summary>
            ''' An integer value representing the reason for the failure. 1=success, 0=not initiated, negative=failure.
            ''' </summary>
            ''' <remarks></remarks>
            Public ResultCode As Integer
            ''' <summary>
            ''' A string representation of the reason for a failure, or empty string in success.
            ''' </summary>
            ''' <remarks></remarks>
            Public Message As String

            ''' <summary>
            ''' The name of the currently installed product
            ''' </summary>
            ''' <remarks></remarks>
            Public ProductName As String
            ''' <summary>
            ''' The version of the currently installed product
            ''' </summary>
            ''' <remarks></remarks>
            Public ProductVersion As String
            ''' <summary>
            ''' The set of features that are available for the currently installed product
            ''' </summary>
            ''' <remarks></remarks>
            Public FeatureSet As String
        End Structure

        ''' <summary>
        ''' The LicenseInfoResult contains information about the currently installed license.
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure LicenseInfoResult
            ''' <summary>
            ''' Boolean value based on whether or not the service call was successful.
            ''' </summary>
            ''' <remarks></remarks>
            Public Result As Boolean
            ''' <summary>
            ''' An integer value representing the reason for the failure. 1=success, 0=not initiated, negative=failure.
            ''' </summary>
            ''' <remarks></remarks>
            Public ResultCode As Integer
            ''' <summary>
            ''' A string representation of the reason for a failure, or empty string in success.
            ''' </summary>
            ''' <remarks></remarks>
            Public Message As String

            ''' <summary>
            ''' The licensekey for the product
            ''' </summary>
            ''' <remarks></remarks>
            Public LicenseKey As String
        End Structure

        ''' <summary>
        ''' A generic result.
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure GenericResult
            ''' <summary>
            ''' Boolean value based on whether or not the service call was successful.
            ''' </summary>
            ''' <remarks></remarks>
            Public Result As Boolean
            ''' <summary>
            ''' An integer value representing the reason for the failure. 1=success, 0=not initiated, negative=failure.
            ''' </summary>
            ''' <remarks></remarks>
            Public ResultCode As Integer
            ''' <summary>
            ''' A string representation of the reason for a failure, or empty string in success.
            ''' </summary>
            ''' <remarks></remarks>
            Public Message As String
        End Structure

        ''' <summary>
        ''' This WebMethod returns information about the ccurrently installed product.
        ''' </summary>
        ''' <param name="authUserName"></param>
        ''' <param name="authPassword"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <WebMethod(Description:="Returns information about the currently installed product.")> Public Function GetProductInfo(ByVal authUserName As String, ByVal authPassword As String) As ProductInfoResult
            'General Variables
            Dim result As New ProductInfoResult

            'Authentication
            Try
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
            Catch ex As Exception
                'Authentication failed
                result.Result = False
                result.ResultCode = -403
                result.Message = ex.Message
                Return result
            End Try

            'Get the attributes
            Try
                result.ProductName = Licensing.ProductLicense.MasterProductName
                result.ProductVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName(False).Version.ToString(3)
                result.FeatureSet = CStr(Licensing.Functionality)
                result.Result = True
                result.ResultCode = 1
                result.Message = String.Empty
                Return result
            Catch ex As Exception
                result.Result = False
                result.ResultCode = -1
                result.Message = "An error occurred while getting the Product information. " & ex.Message
                Return result
            End Try

        End Function

        ''' <summary>
        ''' Returns information about the current license key.
        ''' </summary>
        ''' <param name="authUserName"></param>
        ''' <param name="authPassword"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <WebMethod(Description:="Returns information about the current product license.")> Public Function GetLicenseInfo(ByVal authUserName As String, ByVal authPassword As String) As LicenseInfoResult
            'General variables
            Dim result As New LicenseInfoResult

            'Authentication
            Try
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
            Catch ex As Exception
                'Authentication failed
                result.Result = False
                result.ResultCode = -1
                result.Message = ex.Message
                Return result
            End Try

            'Get the attributes
            Try
                result.Result = True
                result.ResultCode = 1
                result.Message = String.Empty
                result.LicenseKey = Licensing.ProductLicense.LicenseKey
                Return result
            Catch ex As Exception
                result.Result = False
                result.ResultCode = -1
                result.Message = "An error occurred while getting license information. " & ex.Message
                Return result
            End Try

        End Function

        ''' <summary>
        ''' Sets the license key for the MRS.
        ''' </summary>
        ''' <param name="authUserName"></param>
        ''' <param name="authPassword"></param>
        ''' <param name="key"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <WebMethod(Description:="Sets a license key for the MRS.")> Public Function SetLicenseKey(ByVal authUserName As String, ByVal authPassword As String, ByVal key As String) As GenericResult
            'general variables
            Dim result As GenericResult

            'Authentication
            Try
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
            Catch ex As Exception
                'Authentication failed
                result.Result = False
                result.ResultCode = -403
                result.Message = ex.Message
                Return result
            End Try

            If (EvbeDex.Licensing.License.VerifyLicenseKey(key)) Then
                Licensing.CurrentLicenseKey = key
                result.Result = True
                result.ResultCode = 1
                result.Message = String.Empty
                Return result
            Else
                result.Result = False
                result.ResultCode = -1
                result.Message = "License Key could not be verified."
                Return result
            End If

        End Function

        ''' <summary>
        ''' Attempts to activate the current license key.
        ''' </summary>
        ''' <param name="authUserName"></param>
        ''' <param name="authPassword"></param>
        ''' <param name="UserName"></param>
        ''' <param name="Password"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <WebMethod(Description:="Activates the currently license key for the MRS.")> Public Function ActivateLicenseKey(ByVal authUserName As String, ByVal authPassword As String, ByVal UserName As String, ByVal Password As String) As GenericResult
            'general variables
            Dim result As GenericResult
            Dim strResponse As String

            'Authentication
            Try
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword)
            Catch ex As Exception
                'Authentication failed
                result.Result = False
                result.ResultCode = -403
                result.Message = ex.Message
                Return result
            End Try

            Try
                Licensing.ProductLicense.CustomerEmail = UserName
                Licensing.ProductLicense.LicenseKey = Licensing.CurrentLicenseKey
                Licensing.ProductLicense.ProductID = 3
                strResponse = Licensing.ProductLicense.Activate(EvbeDex.Common.Licensing.License.GetActivationUrl(True, Nothing) & "Activation.asmx", Password)
                Licensing.CurrentActivationKey = Licensing.ProductLicense.ActivationString

                If strResponse.Length = 0 Then
                    result.Result = True
                    result.ResultCode = 1
                    result.Message = Licensing.CurrentActivationKey
                    Return result
                Else
                    result.Result = True
                    Select Case strResponse.ToLower
                        Case "email not sent"
                            result.ResultCode = -2
                            result.Message = "A correct email address was not sent to the activation server.  Please verify that you have typed in an email address and that it is the same one used when you ordered the product."
                        Case "customer not found"
                            result.ResultCode = -3
                            result.Message = "A correct email address was not sent to the activation server.  Please verify that you have typed in an email address and that it is the same one used when you ordered the product."
                        Case "bad boy"
                            result.ResultCode = -4
                            result.Message = "The password you specified is invalid for this account.  Please verify that CAPS LOCK is not on."
                        Case "no key matches"
                            result.ResultCode = -5
                            result.Message = "The license key you have entered is invalid.  Please click [cancel] then click [change key] on the licensing screen."
                        Case "no key"
                            result.ResultCode = -6
                            result.Message = "You need to set a license key before activating this product.  Please click [cancel] then click [change key] on the licensing screen."
                        Case "no activations remaining"
                            result.ResultCode = -7
                            result.Message = "You have already activated this product on another machine.  Please send a request to support@examplesoft.example and we will update your account allowing for another activation.  If you need to activate this product now, please set your machine name to what it was before you changed it and try activating again."
                        Case "key disabled"
                            result.ResultCode = -8
                            result.Message = "This license has been disabled.  Please contact Examplesoft at support@examplesoft.example."
                        Case "trial expired"
                            result.ResultCode = -9
                            result.Message = "This trial license has expired.  To obtain a trial extension, or to purchase the product, please contact Examplesoft at sales@examplesoft.example"
                        Case Else
                            result.ResultCode = -10
                            result.Message = "There was a problem with activation.  Please try again in a few minutes."
                    End Select
                    Return result
                End If
            Catch ex As Exception
                result.Result = False
                result.ResultCode = -1
                result.Message = "An error occurred while activating the license key. " & ex.Message
                Return result
            End Try

        End Function
#End Region

    End Class

End Namespace
