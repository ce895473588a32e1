' Lets an administrator view and change the service settings of several servers at once. On a
' first visit btnGo_Click fills two Session tables, the working copy behind the data property and
' the baseline behind OriginalData, and sGrid turns the working copy into HTML rows inside
' lblTable. btnSetAll_Click rebuilds the working copy from the posted per-server fields, lays any
' non-blank top-row values over it and re-renders without saving. btnSave_Click rebuilds it from
' the posted fields and hands it to SaveData, which sends an update to each server whose row
' differs from the baseline. It then redirects with the outcome in the Save query parameter, which
' Page_Load displays.
Imports RalveLia.Config

Namespace SSWeb
Public Class frmAllServiceSettings
    Inherits CustomPage

    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents txtAllDefaultSessionTimeOut As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAllDefaultMaxSessionsTrackedPerSite As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAllLogReaderTimeSlice As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAllLogReaderThreads As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstAllWorkerThreadPriority As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtAllWorkerRowsBeforeSleep As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAllWorkerSleepTime As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAllDebugLevel As System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlTopRow As System.Web.UI.WebControls.Panel
    Protected WithEvents btnSetAll As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnGo As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblTable As System.Web.UI.WebControls.Label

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Title = "Service Settings"
        DomainTitle = "Administration Area"

        MENU_Functions.BuildAdminMenu(Me.WinXpMenu, Me)

        ' wtpList is an instance field, so it starts empty on each request and these five items
        ' are added again every time; the integer values become the item value strings "1" to "5".
        wtpList.Add(New System.Web.UI.WebControls.ListItem("Lowest", 1))
        wtpList.Add(New System.Web.UI.WebControls.ListItem("BelowNormal", 2))
        wtpList.Add(New System.Web.UI.WebControls.ListItem("Normal", 3))
        wtpList.Add(New System.Web.UI.WebControls.ListItem("AboveNormal", 4))
        wtpList.Add(New System.Web.UI.WebControls.ListItem("Highest", 5))

        If Page.IsPostBack = False Then
            Me.TipText = "Here you will be able to change variables that will affect how statistics are processed on a per-server basis. Be aware that changing any of these settings may affect the speed with which statistics are processed as well as the server resources used.  <font class=""tiptextcaution"">Do not change any of these settings until you have read the help topics concerning each setting and its impact.</font>"
        End If

        Me.ErrorText = ""
        ' Shows the outcome that btnSave_Click passes through the Save query parameter; it is
        ' HTML-encoded because it comes back from the request.
        Me.ErrorText = Server.HtmlEncode(Request("Save"))


        If Page.IsPostBack = False Then
            ' First visits and the redirect after a save load fresh settings from the servers,
            ' replacing any edited data held in Session.
            Me.btnGo_Click(Me, New System.EventArgs)
        End If
    End Sub


    ''' <summary>
    ''' Only GetSelectedWTP reads this list in this page.
    ''' </summary>
    Public wtpList As New Collections.ArrayList
    ''' <summary>
    ''' Working copy of the grid, kept in Session so it survives postbacks; btnGo_Click writes the
    ''' same key directly, and btnSetAll_Click and btnSave_Click replace it with tables built from
    ''' the posted form.
    ''' </summary>
    Private Property data() As DataTable
        Get
            Return Session("__serverSettingsData")
        End Get
        Set(ByVal Value As DataTable)
            Session("__serverSettingsData") = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds one row per configured server from that server's config_server table, with ServerID,
    ''' ServerName and a status of OK in front. The column set comes from the first server's result,
    ''' so every column a later server returns must already exist in it.
    ''' </summary>
    Private Function GetInfo() As DataTable
        Dim tbl As New DataTable("data")
        Dim firstTable As Boolean = True
        Dim iCount As Integer = 1

        For Each s As ConfigServer In ConfigServer.GetAll()
            Dim stmp As String

            stmp = "select * from config_server"

            ' The timeout argument is QueryTimeout multiplied by 60 and by 1000; a QueryTimeout of
            ' 2 gives 120000.
            Dim tblLoop As DataTable = ServiceCommunication.ExecuteQuery(s.IP, stmp, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)

            If firstTable = True Then
                firstTable = False

                ' define table
                Dim dcField As DataColumn
                tbl.Columns.Add("ServerID")
                tbl.Columns.Add("ServerName")
                tbl.Columns.Add("status")

                For Each dcField In tblLoop.Columns
                    ' The remote serverid column is skipped because ServerID already exists, and
                    ' DataTable column names clash regardless of case, so adding it again would
                    ' fail.
                    If dcField.ColumnName.ToLower <> "serverid" Then tbl.Columns.Add(dcField.ColumnName)
                Next

            End If
            Dim dr As DataRow = tbl.NewRow
            For Each dcField As DataColumn In tblLoop.Columns
                ' Only the first row of each result is copied; the remote serverid value lands in
                ' ServerID and is then overwritten with s.ID.
                dr(dcField.ColumnName) = tblLoop.Rows(0)(dcField.ColumnName)
            Next

            dr("ServerID") = s.ID
            dr("ServerName") = s.Name
            dr("status") = "OK"

            tbl.Rows.Add(dr)
            iCount += 1
            ' iCount starts at 1 and rises after each row, so the loop stops once nine servers
            ' have been added.
            If iCount = 10 Then Exit For

        Next
        Return tbl
    End Function
    ''' <summary>
    ''' Returns the zero-based position in wtpList of the item whose text matches s, ignoring case,
    ''' so "normal" gives 2. With no match the loop ends with count at the last index, 4 for the
    ''' five items, and it is -1 only if the list is empty.
    ''' </summary>
    Function GetSelectedWTP(ByVal s As String) As Integer

        Dim count As Integer = -1
        For Each li As System.Web.UI.WebControls.ListItem In wtpList
            count += 1
            If li.Text.ToLower = s.ToLower Then Return count
        Next
        Return count
    End Function
    ''' <summary>
    ''' Baseline that SaveData compares against; after btnGo_Click it refers to the same table
    ''' object as data, and it keeps that table when the handlers assign a new table to data.
    ''' </summary>
    Property OriginalData() As DataTable
        Get
            Return Session("__originalServerSettingsData")
        End Get
        Set(ByVal Value As DataTable)
            Session("__originalServerSettingsData") = Value
        End Set
    End Property
    ''' <summary>
    ''' Accepts text that parses as a Double under invariant culture with the Float style: sign,
    ''' decimal point, exponent and surrounding white space are allowed, so "1e3" passes and "1,000"
    ''' fails. Nothing and DBNull convert to an empty string and fail.
    ''' </summary>
    Private Shared Function IsSqlNumber(ByVal value As Object) As Boolean
        Dim number As Double
        Return Double.TryParse(Convert.ToString(value), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number)
    End Function
    ''' <summary>
    ''' Works in two passes: it first collects the rows that differ from their OriginalData row,
    ''' then validates each and sends an update statement to that row's server. Rows whose original
    ''' status is not OK are never sent. Messages for rejected rows are gathered into ErrorText,
    ''' which ends up empty when nothing is rejected.
    ''' </summary>
    Private Sub SaveData(ByVal tblNew As DataTable)

        Dim r As DataRow
        Dim alUpdateList As New ArrayList
        ' *******************************************
        ' Check the data going back
        ' *******************************************
        For Each r In tblNew.Rows
            Dim bNeedToSave As Boolean = False

            ' determine what has changed
            Dim rows() As DataRow = OriginalData.Select("serverid = '" & r("serverid") & "'")

            ' The row is matched on serverid, and the first match is taken as the baseline.
            Dim curr As DataRow = rows(0)
            If curr("status").ToString.ToLower <> "ok" Then
                bNeedToSave = False
            Else
                Dim dc As DataColumn
                For Each dc In r.Table.Columns
                    ' Every column, servername and status included, is compared; the first
                    ' difference marks the row for saving.
                    If curr(dc.ColumnName) <> r(dc.ColumnName) Then
                        bNeedToSave = True
                        Exit For
                    End If
                Next
            End If

            If bNeedToSave = True Then
                alUpdateList.Add(r)
            End If

        Next

        Dim sErrorText As New System.Text.StringBuilder
        For Each r In alUpdateList
            ' The server's address and name come from ConfigServer, not from the posted row.
            Dim s As ConfigServer = ConfigServer.GetOne(CInt(r("serverid")))

            ' All eight values must parse as numbers before any of them goes into the SQL text;
            ' one bad value skips that whole server and adds its name to the message.
            If Not (IsSqlNumber(r("DefaultSessionTimeout")) AndAlso _
                    IsSqlNumber(r("DefaultMaxSessionsTrackedPerSite")) AndAlso _
                    IsSqlNumber(r("LogReaderTimeSlice")) AndAlso _
                    IsSqlNumber(r("LogReaderThreads")) AndAlso _
                    IsSqlNumber(r("Priority")) AndAlso _
                    IsSqlNumber(r("WorkerRowsBeforeSleep")) AndAlso _
                    IsSqlNumber(r("WorkerSleepTime")) AndAlso _
                    IsSqlNumber(r("DebugLevel"))) Then
                sErrorText.AppendFormat("Invalid settings for server {0}. ", s.Name)
                Continue For
            End If

            ' Values are written into the statement as they were posted, so the text that passed
            ' IsSqlNumber is exactly what the server receives.
            Dim sql As New System.Text.StringBuilder
            sql.Append("update config_server set ")

            sql.AppendFormat("DefaultSessionTimeout={0}, ", r("DefaultSessionTimeout"))
            sql.AppendFormat("DefaultMaxSessionsTrackedPerSite={0}, ", r("DefaultMaxSessionsTrackedPerSite"))
            sql.AppendFormat("LogReaderTimeSlice={0}, ", r("LogReaderTimeSlice"))
            sql.AppendFormat("LogReaderThreads={0}, ", r("LogReaderThreads"))
            sql.AppendFormat("Priority={0}, ", r("Priority"))
            sql.AppendFormat("WorkerRowsBeforeSleep={0}, ", r("WorkerRowsBeforeSleep"))
            sql.AppendFormat("WorkerSleepTime={0}, ", r("WorkerSleepTime"))
            sql.AppendFormat("DebugLevel={0} ", r("DebugLevel"))

            ' The where clause matches every row, so the whole config_server table on that server
            ' takes these values.
            sql.Append("where 1=1")

            Dim tbl As DataTable = ServiceCommunication.ExecuteQuery(s.IP, sql.ToString)

        Next


        ' ErrorText carries this message into the redirect made by btnSave_Click.
        Me.ErrorText = sErrorText.ToString

    End Sub
    Sub RunClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.ErrorText = "SetAll"
    End Sub
    Private Sub Submit1_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.ErrorText = "submit1"
    End Sub
    ''' <summary>
    ''' Applies the top-row values to every OK server in the working copy and re-renders; nothing
    ''' reaches the servers until btnSave_Click runs.
    ''' </summary>
    Private Sub btnSetAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetAll.Click
        ' *******************************************
        ' Build New Table
        ' *******************************************
        Dim tbl As New DataTable("tbl")
        ' define table
        tbl.Columns.Add("serverid")
        tbl.Columns.Add("servername")
        tbl.Columns.Add("status")

        tbl.Columns.Add("DefaultSessionTimeout")
        tbl.Columns.Add("DefaultMaxSessionsTrackedPerSite")
        tbl.Columns.Add("LogReaderTimeSlice")
        tbl.Columns.Add("LogReaderThreads")
        tbl.Columns.Add("Priority")
        tbl.Columns.Add("WorkerRowsBeforeSleep")
        tbl.Columns.Add("WorkerSleepTime")
        tbl.Columns.Add("DebugLevel")

        ' Each per-server field is posted under a name such as txt:7:DebugLevel for server 7; the
        ' priority list uses lst:7:Priority.
        Dim sTextControlTemplate As String = "txt:{0}:{1}"

        Dim r As DataRow

        ' Without a working copy in Session the page starts over; Response.Redirect ends the
        ' current request, so the loop is not reached.
        If data Is Nothing Then Response.Redirect("frmAllServiceSettings.aspx")
        For Each r In data.Rows
            Dim dr As DataRow = tbl.NewRow
            dr("serverid") = r("serverid")
            dr("servername") = r("servername")
            dr("status") = r("status")
            ' Only OK rows take posted values, while other rows keep their id, name and status
            ' with empty settings. A failure while reading marks the row ERROR, which keeps it out
            ' of the top-row overlay below.
            If r("status").ToString.ToLower = "ok" Then
                Try

                    dr("DefaultSessionTimeout") = Request(String.Format(sTextControlTemplate, r("serverid"), "DefaultSessionTimeout"))
                    dr("DefaultMaxSessionsTrackedPerSite") = Request(String.Format(sTextControlTemplate, r("serverid"), "DefaultMaxSessionsTrackedPerSite"))
                    dr("LogReaderTimeSlice") = Request(String.Format(sTextControlTemplate, r("serverid"), "LogReaderTimeSlice"))
                    dr("LogReaderThreads") = Request(String.Format(sTextControlTemplate, r("serverid"), "LogReaderThreads"))


                    dr("Priority") = Request(String.Format("lst:{0}:Priority", r("serverid")))

                    dr("WorkerRowsBeforeSleep") = Request(String.Format(sTextControlTemplate, r("serverid"), "WorkerRowsBeforeSleep"))
                    dr("WorkerSleepTime") = Request(String.Format(sTextControlTemplate, r("serverid"), "WorkerSleepTime"))
                    dr("DebugLevel") = Request(String.Format(sTextControlTemplate, r("serverid"), "DebugLevel"))

                Catch ex As Exception
                    dr("status") = "ERROR"
                End Try
            End If
            tbl.Rows.Add(dr)
        Next

        ' *******************************************
        ' Look for changes
        ' *******************************************

        For Each r In tbl.Rows
            If r("status").ToString.ToLower = "ok" Then
                ' A top-row box overrides a server's value only when it is not blank, so a
                ' DebugLevel of 3 in the top row replaces every OK server's DebugLevel, while an
                ' empty box leaves each server's own value. The blank test trims, but the
                ' untrimmed text is what gets stored.
                If txtAllDefaultSessionTimeOut.Text.Trim.ToLower <> "" Then r("DefaultSessionTimeout") = txtAllDefaultSessionTimeOut.Text
                If txtAllDefaultMaxSessionsTrackedPerSite.Text.Trim.ToLower <> "" Then r("DefaultMaxSessionsTrackedPerSite") = txtAllDefaultMaxSessionsTrackedPerSite.Text
                If txtAllLogReaderTimeSlice.Text.Trim.ToLower <> "" Then r("LogReaderTimeSlice") = txtAllLogReaderTimeSlice.Text
                If txtAllLogReaderThreads.Text.Trim.ToLower <> "" Then r("LogReaderThreads") = txtAllLogReaderThreads.Text
                If txtAllWorkerRowsBeforeSleep.Text.Trim.ToLower <> "" Then r("WorkerRowsBeforeSleep") = txtAllWorkerRowsBeforeSleep.Text
                If txtAllWorkerSleepTime.Text.Trim.ToLower <> "" Then r("WorkerSleepTime") = txtAllWorkerSleepTime.Text
                If txtAllDebugLevel.Text.Trim.ToLower <> "" Then r("DebugLevel") = txtAllDebugLevel.Text
                ' Priority takes the list's value rather than its text, and is applied whenever
                ' the selected item's text is not empty.
                If lstAllWorkerThreadPriority.SelectedItem.Text.ToLower <> "" Then r("Priority") = lstAllWorkerThreadPriority.SelectedItem.Value
            End If
        Next
        ' The top row is cleared so the same overlay is not applied again on the next Set All.
        Me.txtAllDefaultSessionTimeOut.Text = ""
        Me.txtAllDefaultMaxSessionsTrackedPerSite.Text = ""
        Me.txtAllLogReaderTimeSlice.Text = ""
        Me.txtAllLogReaderThreads.Text = ""
        Me.txtAllWorkerRowsBeforeSleep.Text = ""
        Me.txtAllWorkerSleepTime.Text = ""
        Me.txtAllDebugLevel.Text = ""
        Me.lstAllWorkerThreadPriority.SelectedIndex = 0

        ' The result becomes the new working copy while OriginalData is left alone, so a later
        ' save still compares against the values loaded from the servers.
        data = tbl
        Me.lblTable.Text = sGrid.Render(data)
    End Sub
    ''' <summary>
    ''' Rebuilds the working copy from the posted per-server fields for every row, whatever its
    ''' status, and saves the rows that changed.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' *******************************************
        ' Build New Table
        ' *******************************************
        Dim tbl As New DataTable("tbl")
        ' define table
        tbl.Columns.Add("serverid")
        tbl.Columns.Add("servername")
        tbl.Columns.Add("status")

        tbl.Columns.Add("DefaultSessionTimeout")
        tbl.Columns.Add("DefaultMaxSessionsTrackedPerSite")
        tbl.Columns.Add("LogReaderTimeSlice")
        tbl.Columns.Add("LogReaderThreads")
        tbl.Columns.Add("Priority")
        tbl.Columns.Add("WorkerRowsBeforeSleep")
        tbl.Columns.Add("WorkerSleepTime")
        tbl.Columns.Add("DebugLevel")

        Dim sTextControlTemplate As String = "txt:{0}:{1}"

        Dim r As DataRow
        If data Is Nothing Then Response.Redirect("frmAllServiceSettings.aspx")
        For Each r In data.Rows
            Dim dr As DataRow = tbl.NewRow
            dr("serverid") = r("serverid")
            dr("servername") = r("servername")
            dr("status") = r("status")

            ' Unlike btnSetAll_Click there is no status check or exception handling here, so every
            ' row takes whatever was posted for its server id.
            dr("DefaultSessionTimeout") = Request(String.Format(sTextControlTemplate, r("serverid"), "DefaultSessionTimeout"))
            dr("DefaultMaxSessionsTrackedPerSite") = Request(String.Format(sTextControlTemplate, r("serverid"), "DefaultMaxSessionsTrackedPerSite"))
            dr("LogReaderTimeSlice") = Request(String.Format(sTextControlTemplate, r("serverid"), "LogReaderTimeSlice"))
            dr("LogReaderThreads") = Request(String.Format(sTextControlTemplate, r("serverid"), "LogReaderThreads"))

            dr("Priority") = Request(String.Format("lst:{0}:Priority", r("serverid")))

            dr("WorkerRowsBeforeSleep") = Request(String.Format(sTextControlTemplate, r("serverid"), "WorkerRowsBeforeSleep"))
            dr("WorkerSleepTime") = Request(String.Format(sTextControlTemplate, r("serverid"), "WorkerSleepTime"))
            dr("DebugLevel") = Request(String.Format(sTextControlTemplate, r("serverid"), "DebugLevel"))
            tbl.Rows.Add(dr)
        Next

        ' execute stuff
        SaveData(tbl)
        data = tbl
        ' The outcome travels in the Save query parameter; the redirected request is not a
        ' postback, so Page_Load shows the message and reloads fresh settings.
        Response.Redirect("frmAllServiceSettings.aspx?Save=" & Server.UrlEncode(Me.ErrorText))
    End Sub
    ''' <summary>
    ''' Loads the current settings into both Session keys; afterwards data and OriginalData are the
    ''' same table object, so the baseline is whatever was loaded here.
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click

        Dim al As New ArrayList
        Session("__serverSettingsData") = ThreadHelper.GetInfo(al)
        Session("__originalServerSettingsData") = Session("__serverSettingsData")
        Me.btnSave.Visible = True

        ' pnlTopRow is hidden under the Professional license level and shown for any other.
        If Licensing.Functionality = FunctionalityKeyType.Professional Then
            Me.pnlTopRow.Visible = False
        Else
            Me.pnlTopRow.Visible = True
        End If

        Me.lblTable.Text = sGrid.Render(data)
    End Sub

End Class
''' <summary>
''' Turns a DataTable into HTML table rows: before each data row comes a one-pixel black separator
''' row spanning 99 columns, followed by the markup sGridItem.Render returns for that row.
''' </summary>
Public Class sGrid
    Public DataTable As DataTable
    Public Sub New(ByVal data As DataTable)
        DataTable = data
    End Sub
    Public Shared Function Render(ByVal data As DataTable) As String
        Return New sGrid(data).ToString
    End Function
    ''' <summary>
    ''' Needs DataTable to be set; the parameterless constructor leaves it Nothing.
    ''' </summary>
    Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder
        Dim iCount As Integer = 1
        For Each r As DataRow In DataTable.Rows

            ' Draw Line
            sb.Append("<tr bgcolor=""black"" height=""1""><td colspan=""99""></td></tr>")

            ' Draw ITem
            sb.Append(sGridItem.Render(r, iCount = 1) + vbCrLf)
            ' Xor 1 flips iCount between 1 and 0, so the flag passed to sGridItem.Render is True
            ' for the first, third and fifth rows and False for the others.
            iCount = iCount Xor 1
        Next
        Return sb.ToString
    End Function
    Public Sub New()
    End Sub

End Class
End Namespace
