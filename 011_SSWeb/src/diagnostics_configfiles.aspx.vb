' Runs one shared background check of every server and site configuration and shows its progress
' and findings as an HTML list. Page_Load sets the title and menu, shows the refresh panel while a
' run is under way, and renders the current state through RefreshButton_Click.
' CheckNowButton_Click copies the chosen options into the shared DiagnosticThread and starts it.
' DiagnosticThread.Go runs on its own thread: it checks servers remotely, then the site files, and
' publishes progress through PercentComplete, CurrentSite and Results. Because there is a single
' shared instance, every request to the page sees and drives the same run.
Imports System.Threading
Imports System.Text
Imports RalveLia.Config

Namespace SSWeb
Partial Public Class frmDiagnosticsConfigFiles
    Inherits CustomPage

    ''' <summary>
    ''' Shown only on the first load; postbacks keep whatever tip the page already holds.
    ''' </summary>
    Private Const TipText_Default As String = "When you click on the [Start Check] button, the config files for all sites managed by this MRS will be checked for validity.  This process may take several minutes to complete. "


#Region " Windows Form Designer generated code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    ''' <summary>
    ''' Shared, so one run is held for the whole application and outlives the request that started
    ''' it.
    ''' </summary>
    Public Shared diagThread As New DiagnosticThread()


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        DomainTitle = "Administration Area"
        Title = "Config File Diagnostics"
        MENU_Functions.BuildAdminMenu(WinXpMenu, Me)

        If Not IsPostBack Then
            TipText = TipText_Default
        End If

        ' PercentComplete of 100 means idle, whether the check never ran or has finished, so the
        ' refresh panel only appears during a run.
        If diagThread.PercentComplete <> 100 Then
            RefreshPanel.Visible = True
        Else
            RefreshPanel.Visible = False
        End If
        ' Called directly so every load renders the current results; on a Check Now postback the
        ' click handler runs after Load and overwrites ResultsLabel again.
        RefreshButton_Click(Me, New System.EventArgs())

    End Sub

    Private Sub CheckNowButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckNowButton.Click
        optionsRow.Visible = False
        ' Locks the same object that EnsureStarted locks, so setting the options and starting the
        ' thread happen as one step per request.
        SyncLock diagThread
            ' The options of a check that is already running are left as they are.
            If diagThread.PercentComplete = 100 Then
                ' A running Go reads these flags inside its loops, so they are only replaced while
                ' idle.
                diagThread.DoXml = CheckXML.Checked
                diagThread.DoHistory = CheckSiteHistory.Checked
                diagThread.DoZip = CheckZipFiles.Checked
            End If
            diagThread.EnsureStarted()
        End SyncLock

        Dim sb As New StringBuilder
        ' EnsureStarted has just set PercentComplete to 0 for a new run, so this branch usually
        ' shows a low percentage with little or no site name.
        If diagThread.PercentComplete = 100 Then
            sb.Append("<b>Diagnostic Completed</b><br>")
        Else
            sb.AppendFormat("<b>{0:N0}% Completed - Now checking {1}</b><br>", diagThread.PercentComplete, System.Web.HttpUtility.HtmlEncode(diagThread.CurrentSite))
        End If
        sb.Append("<ol>")
        ' Results is already HTML whose data values were encoded by Enc, so it is inserted
        ' unencoded.
        sb.Append(diagThread.Results)
        sb.Append("</ol>")
        ResultsLabel.Text = sb.ToString()

        RefreshPanel.Visible = True
    End Sub

    Private Sub RefreshButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefreshButton.Click

        Dim sb As New StringBuilder
        If diagThread.PercentComplete = 100 Then
            ' A completed Go always leaves at least one list item, so an empty Results while idle
            ' can only mean no run has happened yet.
            If diagThread.Results.Length = 0 Then 'Never been run
                sb.Append("<b>Diagnostic Not Started</b><br>")
            Else
                sb.Append("<b>Diagnostic Completed</b><br>")
                ' The options are offered again only once a run has finished; CheckNowButton_Click
                ' hides them.
                optionsRow.Visible = True
            End If
        Else
            sb.AppendFormat("<b>{0:N0}% Completed - Now checking {1}</b><br>", diagThread.PercentComplete, System.Web.HttpUtility.HtmlEncode(diagThread.CurrentSite))
        End If
        sb.Append("<ol>")
        sb.Append(diagThread.Results)
        sb.Append("</ol>")
        ResultsLabel.Text = sb.ToString()

    End Sub

    Public Class DiagnosticThread
        ''' <summary>
        ''' Bounds of -1 make empty arrays, so both loops in Go run zero times if GetAll never
        ''' succeeds.
        ''' </summary>
        Private sites(-1) As ConfigSite
        Private servers(-1) As ConfigServer
        Public CurrentSite As String = ""
        ''' <summary>
        ''' 100 doubles as the idle marker read by the page.
        ''' </summary>
        Public PercentComplete As Integer = 100 'Nothing running
        Private thd As Thread = Nothing
        ''' <summary>
        ''' The published buffer; Go replaces it with new copies rather than appending to it, so a
        ''' reader never sees one that is still growing.
        ''' </summary>
        Private sb As New StringBuilder
        Public DoXml As Boolean = False
        Public DoZip As Boolean = False
        Public DoHistory As Boolean = False

        Public ReadOnly Property Results() As String
            Get
                Return sb.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Converts any value to text and HTML-encodes it; a Nothing or DBNull value becomes an
        ''' empty string.
        ''' </summary>
        Private Shared Function Enc(ByVal value As Object) As String
            Return System.Web.HttpUtility.HtmlEncode(Convert.ToString(value))
        End Function

        Public Sub EnsureStarted()
            SyncLock Me
            ' A second call while the thread is alive returns without changing anything.
            If Not thd Is Nothing AndAlso thd.IsAlive Then
                Exit Sub
            End If

            'Start it up in the background
            CurrentSite = ""
            PercentComplete = 0
            ' Clears the previous run's output, so readers see an empty list until the first
            ' publish.
            sb = New StringBuilder
            thd = New Thread(New ThreadStart(AddressOf Go))
            ' A background thread does not keep the process alive at shutdown.
            thd.IsBackground = True
            thd.Priority = ThreadPriority.BelowNormal
            thd.Name = "ConfigFilesDiagnostic"
            thd.Start()
            End SyncLock
        End Sub

        Public Sub Go()
            Dim server As ConfigServer
            Dim site As ConfigSite
            Dim siteSettings As ConfigSiteSettings = Nothing

            Dim rowsComplete As Double = 0
            ' Built privately; a copy is published as each server and site is reached and the whole
            ' once complete, so readers never see it while it grows.
            Dim sb As New StringBuilder

            Try
                ' If either call throws, that array keeps what it held before, which is empty on
                ' the first run.
                sites = ConfigSite.GetAll()
                servers = ConfigServer.GetAll()
                ' Servers take 0-50% of progress and sites take 50-100%.
            Catch ex As Exception
                sb.Append("<li>The file Config\AppSettings.xml is corrupted or contains invalid data.</li>")
            End Try

            For Each server In servers
                rowsComplete += 1
                ' Example with 3 servers: progress reads 17, 33, then 50.
                PercentComplete = CInt((rowsComplete * 50) / servers.Length)
                CurrentSite = "Server: " & server.Name
                ' Publishes a copy taken before this server's checks, so the visible results trail
                ' the work by one item.
                Me.sb = New StringBuilder(sb.ToString())
                ' On shutdown the loop stops early; the site loop also exits at its first site,
                ' and the run is still marked complete.
                If [Global].IsApplicationEnding Then
                    Exit For
                End If
                System.Threading.Thread.Sleep(1)

                If DoHistory Then
                    Try
                        Dim dt As DataTable
                        dt = ServiceCommunication.ExecuteQuery(server.IP, "select * from check_site_history_all", 180000)
                        For Each r As DataRow In dt.Rows
                            ' Any status other than "OK" is reported as a missing or corrupted
                            ' siteconfig.xml.
                            If r.Item("status") <> "OK" Then
                                sb.Append("<li>The siteconfig.xml file is missing or corrupted for site " & Enc(r("siteid")) & " on server " & Enc(server.Name) & " (" & Enc(server.ID) & ").</li>")
                            End If
                        Next
                    Catch ex As Exception
                        sb.Append("<li>Could not perform remote diagnostics on server " & Enc(server.Name) & " (" & Enc(server.ID) & ").</li>")
                    End Try
                End If

                If DoZip Then
                    Try
                        Dim dt As DataTable
                        dt = ServiceCommunication.ExecuteQuery(server.IP, "select * from check_zip_files_all", 180000)
                        For Each r As DataRow In dt.Rows
                            ' Only the ZIPError and Exception statuses are reported; all other
                            ' rows are ignored.
                            If r.Item("status") = "ZIPError" Then
                                sb.Append("<li>The file " & Enc(r("fullpath")) & " is corrupted on server " & Enc(server.Name) & " (" & Enc(server.ID) & ").</li>")
                            ElseIf r.Item("status") = "Exception" Then
                                sb.Append("<li>There was an exception accessing file " & Enc(r("fullpath")) & " on server " & Enc(server.Name) & " (" & Enc(server.ID) & "): " & Enc(r("text")) & "</li>")
                            End If
                        Next
                    Catch ex As Exception
                        sb.Append("<li>Could not perform remote zip file check on server " & Enc(server.Name) & " (" & Enc(server.ID) & ").</li>")
                    End Try
                End If
            Next

            ' Resets the counter so site progress runs from 50 to 100; with DoXml off it jumps
            ' from 50 straight to 100 at the end.
            rowsComplete = 0
            If DoXml Then
                For Each site In sites
                    Dim serverFound As Boolean = False
                    rowsComplete += 1
                    ' Example with 2 sites: progress reads 75, then 100.
                    PercentComplete = CInt(50 + (rowsComplete * 50) / sites.Length)
                    CurrentSite = site.Name
                    Me.sb = New StringBuilder(sb.ToString())

                    If [Global].IsApplicationEnding Then
                        Exit For
                    End If
                    System.Threading.Thread.Sleep(1)
                    Try
                        ' Cleared first so that a failing GetSiteSettings leaves Nothing, and the
                        ' serialization test below skips it.
                        siteSettings = Nothing
                        siteSettings = site.GetSiteSettings

                        ' serverFound ends up True only if some server's ID equals the site's
                        ' ServerID.
                        For Each server In servers
                            If site.ServerID <> server.ID Then
                                serverFound = False
                            Else
                                serverFound = True
                                Exit For
                            End If
                        Next
                        If Not serverFound Then
                            sb.Append("<li>The serverID setting for site ID: " & site.ID & " in the Config\appsettings.xml does not exist in Config\appsettings.xml.</li>")
                        End If

                        If siteSettings.ServerID <> site.ServerID Then
                            sb.Append("<li>The serverID setting for Config\Sites\Site" & site.ID & ".xml does not match that in Config\appsettings.xml.</li>")
                        End If

                        If siteSettings.DomainName <> site.Name Then
                            sb.Append("<li>The DomainName setting for Config\Sites\Site" & site.ID & ".xml does not match that in Config\appsettings.xml.</li>")
                        End If
                    Catch ex As Exception
                        sb.Append("<li>The file Config\Sites\Site" & site.ID & ".xml is corrupted or contains invalid data.</li>")
                    End Try

                    Try
                        ' Test for bad data in XML file
                        Dim siteXml As String
                        If Not siteSettings Is Nothing Then
                            ' The string is discarded; ToString is called only so a conversion
                            ' failure throws and is reported.
                            siteXml = siteSettings.ToString() ' to check state objects in siteSettings converted well to XML
                        End If
                        siteXml = site.ToString()
                    Catch ex As Exception
                        sb.Append("<li>The file Config\Sites\Site" & site.ID & ".xml contains invalid data.</li>")
                    End Try

                    Try
                        Dim siteUsers As ConfigUser() = Nothing
                        'Test getting each user
                        siteUsers = site.GetUsers()
                        If siteUsers.Length = 0 Then
                            sb.Append("<li>The file Config\Sites\Site" & site.ID & ".xml contains no users.  At least one user is required.</li>")
                            ' Skips the owner checks for this site and moves on to the next site.
                            Continue For
                        End If
                        Dim siteOwnerCount As Integer = 0
                        Dim usernames As New ArrayList
                        Dim hasOwner As Boolean = False

                        For Each usr As ConfigUser In siteUsers
                            ' Names are compared in lower case, so duplicates are
                            ' case-insensitive; a duplicate skips the report check but still
                            ' counts toward the owner total.
                            If usernames.Contains(usr.UserName.ToLower) Then
                                sb.Append("<li>The file Config\Sites\Site" & site.ID & ".xml contains duplicate users defined for username " & Enc(usr.UserName) & ".</li>")
                            Else
                                usernames.Add(usr.UserName.ToLower)
                                Dim scheduledReports As ConfigScheduledReport() = CType(usr.ScheduledReports.ToArray(GetType(RalveLia.Config.ConfigScheduledReport)), ConfigScheduledReport())
                                Dim customReports As ConfigReport() = CType(usr.CustomReports.ToArray(GetType(RalveLia.Config.ConfigReport)), ConfigReport())
                                For Each usrreport As ConfigScheduledReport In scheduledReports
                                    Dim matchFound As Boolean = False

                                    ' Only custom scheduled reports are checked, matched by
                                    ' subReportName against the same user's custom reports.
                                    If usrreport.Custom Then
                                        For Each creport As ConfigReport In customReports
                                            If creport.subReportName = usrreport.SubReportName Then
                                                matchFound = True
                                                Exit For
                                            End If
                                        Next
                                        If Not matchFound Then
                                            sb.Append("<li>The file Config\Sites\Site" & site.ID & ".xml contains a scheduled report for user <b>" & Enc(usr.UserName.ToUpper) & "</b> that refers to a non existent custom report.</li>")
                                        End If
                                    End If
                                Next
                            End If
                            If usr.IsSiteOwner Then
                                hasOwner = True
                                siteOwnerCount += 1
                            End If
                        Next
                        ' Exactly one owner is required; for example, two owner users give the
                        ' multiple-owner message.
                        If Not hasOwner Then
                            sb.Append("<li>The file Config\Sites\Site" & site.ID & ".xml contains no user defined as site owner.  A site owner must be defined.</li>")
                        ElseIf siteOwnerCount > 1 Then
                            sb.Append("<li>The file Config\Sites\Site" & site.ID & ".xml contains multiple users defined as site owner.  Only one site owner is allowed.</li>")
                        End If

                    Catch ex As Exception
                        sb.Append("<li>The file Config\Sites\Site" & site.ID & ".xml contains invalid data.</li>")
                    End Try


                Next
            End If

            ' Guarantees a finished run never leaves Results empty, which RefreshButton_Click
            ' depends on.
            If sb.ToString() = "" Then
                sb.Append("<li>No errors found.</li>")
            End If
            ' The final buffer is published before PercentComplete becomes 100, so a reader who
            ' sees 100 also gets the full results.
            Me.sb = sb
            PercentComplete = 100 'Nothing running
            CurrentSite = ""
        End Sub
    End Class
End Class
End Namespace
