' Lets a user pick a month and year, lists the page paths the current user's site served in that
' month, and on request shows the IP addresses that used the most bandwidth on one chosen page.
' Page_Load first checks the site's current action and stops when data is unavailable; otherwise,
' on the first request only, it fills the month, year and page lists in that order. Changing the
' month or year reloads the page list, and the report button runs generateReport, which builds a
' chart and an HTML table and places the markup in a label. Both queries fill #!NAME!#
' placeholders in a SQL template and send it to the site's server through
' ServiceCommunication.ExecuteQuery. Failures and empty results are reported through ErrorText.
Option Strict Off
Imports RalveLia.Config
Imports EvbeDex.Common
Imports SSWeb.Utility
Imports System.Text
Imports System.Web.UI.WebControls

Namespace SSWeb
Public Class frmIPBandwidthByPage
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request, postbacks included, so the site status check happens before any list
    ''' is filled.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Title = "IP Bandwidth By Page"
        TipText = "Interactive Reports provide you with a detailed set of information taken from your website's log files. This Interactive Report will take longer than normal to run, due to the intense nature of the query. Information is based on GMT, not your site's chosen time zone.  For details on this specific report, click [help]."

        BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)

        Dim StartDate As DateTime = Session("statsStartDate")
        Dim EndDate As DateTime = Session("statsEndDate")

        Dim ssc As ConfigSiteSettings = ConfigSiteSettings.GetOne([Global].CurrentUser.siteID)

        ' An empty action or "paused" counts as normal and lets the page continue. Any other value
        ' stops Page_Load before the lists are filled, but ErrorText is set only for the five
        ' states named below. The comparison is done in lower case, so "Moving" and "moving" both
        ' match.
        If ssc.CurrentAction <> "" AndAlso ssc.CurrentAction.ToLower <> "paused" Then
            Select Case ssc.CurrentAction.ToLower
                Case "moving"   'site is currently being moved
                    ErrorText = "The site is currently being moved. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                Case "reimporting"  'site is currently reimporting logs
                    ErrorText = "Your site is currently re-importing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                Case "reprocessing" 'site is currently reprossessing logs
                    ErrorText = "Your site is currently re-processing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                Case "reprocessing2" '2nd state that site is currently reprocessing logs
                    ErrorText = "Your site is currently re-processing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                Case "disabled" 'site is disabled
                    ErrorText = "Your site is currently disabled and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                Case Else
            End Select
            Exit Sub
        End If

        ' On postbacks the lists keep their items and selections through view state, so they are
        ' filled once. loadMonth and loadYears must run before loadPages, because loadPages reads
        ' their selected values.
        If Not IsPostBack Then
            loadMonth()
            loadYears()
            loadPages()
        End If
    End Sub


#Region "Drop Down List Methods"

    ''' <summary>
    ''' Adds the current year and the three years before it, newest first. If the current year is Y,
    ''' the list is Y, Y-1, Y-2, Y-3.
    ''' </summary>
    Private Sub loadYears()
        Dim iCurrentYear As Integer = DateTime.Now.Year
        Dim iStart As Integer = iCurrentYear - 3
        Dim dli As ListItem

        For x As Integer = 0 To 3
            dli = New ListItem()
            dli.Text = iCurrentYear - x
            dli.Value = iCurrentYear - x
            lstYear.Items.Add(dli)
        Next

        'Select the current year in the list
        Dim i As Integer = 0
        ' The current year is added first, so this loop stops at index 0.
        For Each li As ListItem In lstYear.Items
            If CDbl(li.Value) = iCurrentYear Then
                lstYear.SelectedIndex = i
                Exit For
            End If
            i += 1
        Next
    End Sub

    ''' <summary>
    ''' lstMonth gets its items from the page markup. This selects the item whose numeric value
    ''' equals today's month number and leaves the default selection if none matches. CDbl throws if
    ''' an item value is not numeric.
    ''' </summary>
    Private Sub loadMonth()
        'Select the current month in the list
        Dim iCurrentMonth As Integer = DateTime.Now.Month
        Dim i As Integer = 0
        For Each li As ListItem In lstMonth.Items

            If CDbl(li.Value) = iCurrentMonth Then
                lstMonth.SelectedIndex = i
                Exit For
            End If
            i += 1
        Next
    End Sub

#End Region

#Region "Data Aggregate Methods"


    ''' <summary>
    ''' Queries the pages for the selected month and fills lstFiles with their paths sorted by name.
    ''' The list and the report button are shown only when at least one path comes back.
    ''' </summary>
    Private Sub loadPages()
        Dim iCurrentMonth As Integer = CInt(lstMonth.SelectedItem.Value)
        Dim iCurrentYear As Integer = CInt(lstYear.SelectedItem.Value)
        Dim StartString As String
        Dim EndString As String
        ' DaysInMonth sets the last day of the range. For example, month 2 of a leap year gives
        ' day 1 to day 29.
        Dim days As Integer = DateTime.DaysInMonth(iCurrentYear, iCurrentMonth)
        Dim dr As DataRow
        Dim tmpDT As DataTable
        Dim sql As String

        Dim tmpSD As DateTime = New DateTime(iCurrentYear, iCurrentMonth, 1)
        StartString = DateTimeHelper.ToString(tmpSD)
        tmpSD = New DateTime(iCurrentYear, iCurrentMonth, days)
        EndString = DateTimeHelper.ToString(tmpSD)

        Dim conf As ConfigUser = ConfigUser.GetOne([Global].CurrentUser.siteID, [Global].CurrentUser.userName, [Global].CurrentUser.isAdmin)

        lstFiles.Items.Clear()

        ' The dates become quoted SQL string literals and the site id is inserted as is. SELECTNUM
        ' is set to 0 here, while generateReport takes it from lstRows.
        sql = "Select URIStemText,Views,Visits From fTopPages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) Order by URIStemText"
        sql = sql.Replace("#!STARTDATE!#", "'" & StartString & "'")
        sql = sql.Replace("#!ENDDATE!#", "'" & EndString & "'")
        sql = sql.Replace("#!SITEID!#", [Global].CurrentUser.siteID)
        sql = sql.Replace("#!SELECTNUM!#", CStr(0))
        Dim ssConfig As RalveLia.Config.ConfigSite = RalveLia.Config.ConfigSite.GetOne(CInt([Global].CurrentUser.siteID))


        Try
            ' QueryTimeout is multiplied by 60 * 1000, which turns minutes into milliseconds. A
            ' value of 5 gives 300000.
            tmpDT = ServiceCommunication.ExecuteQuery(ssConfig.GetServer.IP, sql, WebSiteConstants.QueryTimeout * 60 * 1000)
            ' Select with an empty filter returns every row, sorted by URIStemText on the client.
            For Each dr In tmpDT.Select("", "URIStemText")
                Dim li As New ListItem
                li.Text = CStr(dr("URIStemText"))
                ' Paths longer than 80 characters are shortened for display to their first 38 and
                ' last 38 characters joined by "...", which is 79 characters in all. Value keeps
                ' the full path, and that is what generateReport sends to the query.
                If li.Text.Length > 80 Then
                    li.Text = li.Text.Substring(0, 38) & "..." & li.Text.Substring(li.Text.Length - 38, 38)
                End If
                li.Value = CStr(dr("URIStemText"))
                lstFiles.Items.Add(li)
            Next

            ' An empty month hides the list and the button, so a report cannot be requested
            ' without a page to select.
            If lstFiles.Items.Count < 1 Then
                lstFiles.Visible = False
                btnGetReport.Visible = False
                ErrorText = "No data to display. Please select another Month / Year combination."
            Else
                lstFiles.Visible = True
                btnGetReport.Visible = True
                ErrorText = ""
            End If
        Catch ex As Exception
            ' A query or conversion failure also hides both controls, so a stale list is not left
            ' on screen.
            lstFiles.Visible = False
            btnGetReport.Visible = False
            'show an error message here
            ErrorText = "No data to display. Please select another Month / Year combination."
            ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
        End Try

    End Sub


#End Region

#Region "Buttons / Text Boxes"

    ''' <summary>
    ''' Each change of month or year rebuilds lstFiles for the new range, and the new selection
    ''' clears ErrorText or sets it.
    ''' </summary>
    Private Sub lstMonth_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstMonth.SelectedIndexChanged
        loadPages()
    End Sub

    Private Sub lstYear_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstYear.SelectedIndexChanged
        loadPages()
    End Sub

    Private Sub btnGetReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetReport.Click
        generateReport()
    End Sub

#End Region

#Region "Generate Report"

    ''' <summary>
    ''' Uses the same month range as loadPages, limits the rows to the count chosen in lstRows, and
    ''' filters on the full path of the selected page. Rows come back ordered by Bandwidth and then
    ''' TotalBandwidth, largest first, so Rank 1 is the top user.
    ''' </summary>
    Private Sub generateReport()
        Dim iCurrentMonth As Integer = CInt(lstMonth.SelectedItem.Value)
        Dim iCurrentYear As Integer = CInt(lstYear.SelectedItem.Value)
        Dim StartString As String
        Dim EndString As String
        Dim days As Integer = DateTime.DaysInMonth(iCurrentYear, iCurrentMonth)
        Dim tmpDT As DataTable
        Dim sql As String

        Dim tmpSD As DateTime = New DateTime(iCurrentYear, iCurrentMonth, 1)
        StartString = DateTimeHelper.ToString(tmpSD)
        tmpSD = New DateTime(iCurrentYear, iCurrentMonth, days)
        EndString = DateTimeHelper.ToString(tmpSD)

        Dim conf As ConfigUser = ConfigUser.GetOne([Global].CurrentUser.siteID, [Global].CurrentUser.userName, [Global].CurrentUser.isAdmin)
        Dim rowCount As Integer = 0

        sql = "select * from ftopipbandwidthbypage(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#, #!PAGE!#) Order by Bandwidth desc, TotalBandwidth desc"
        rowCount = 0

        Dim sb As New StringBuilder()
        Dim ssConfig As RalveLia.Config.ConfigSite = RalveLia.Config.ConfigSite.GetOne([Global].CurrentUser.siteID)

        sql = Replace(sql, "#!SITEID!#", [Global].CurrentUser.siteID)
        sql = Replace(sql, "#!STARTDATE!#", "'" & StartString & "'")
        sql = Replace(sql, "#!ENDDATE!#", "'" & EndString & "'")
        sql = Replace(sql, "#!SELECTNUM!#", CStr(CInt(lstRows.SelectedItem.Value)))
        ' Single quotes in the path are doubled so the path stays one SQL string literal. For
        ' example, /a'b becomes '/a''b'.
        sql = Replace(sql, "#!PAGE!#", "'" & Replace(lstFiles.SelectedItem.Value, "'", "''") & "'")

        Try
            tmpDT = ServiceCommunication.ExecuteQuery(ssConfig.GetServer.IP, sql, WebSiteConstants.QueryTimeout * 60 * 1000)

            Dim Table As String
            ' With no rows, the chart gets ten placeholder rows so it still draws, and the table
            ' shows only its title, chart and header row.
            If tmpDT.Rows.Count = 0 Then
                Dim GraphTable As DataTable = buildGraphTable(tmpDT, True)
                Table = generateNoDataTable(Title, generateChart(True, GraphTable))
            Else
                Dim GraphTable As DataTable = buildGraphTable(tmpDT)
                Table = generateTable(tmpDT, Title, generateChart(True, GraphTable))
            End If

            ' The report is wrapped in one outer table cell and assigned to the label. Setting
            ' sb.Length to 0 then empties the builder.
            sb.Append("<Table>")
            sb.Append("<tr><td>" & Table & "</td></tr></table>")

            lblResultsTable.Text = sb.ToString()
            sb.Length = 0


        Catch ex As Exception
            lblResultsTable.Text = ""
            'show an error message here
            ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
        End Try
    End Sub


    ''' <summary>
    ''' Copies the query rows into a six-column table and numbers Rank in query order. Two
    ''' expression columns give each row's share of the column total. With Bandwidth values 300 and
    ''' 100, % evaluates to 75 and 25, which N1 shows as 75.0 and 25.0. % Total works the same way
    ''' against Total Bandwidth. The two bandwidth columns are written without formatting.
    ''' </summary>
    Private Function generateTable(ByVal dt As DataTable, ByVal rptName As String, ByVal chartURL As String) As String
        Dim _sb As New StringBuilder()
        Dim tmpDT As New DataTable("Default")
        Dim newDR As DataRow
        Dim tmpCol As New DataColumn()
        Dim i As Integer = 0

        tmpDT.Columns.Add("Rank", GetType(String))
        tmpDT.Columns.Add("IP", GetType(String))
        tmpDT.Columns.Add("Bandwidth", GetType(Double))
        tmpDT.Columns.Add("%", GetType(Double), "Bandwidth * 100 / SUM(Bandwidth)")
        tmpDT.Columns.Add("Total Bandwidth", GetType(Double))
        tmpDT.Columns.Add("% Total", GetType(Double), "[Total Bandwidth] * 100 / SUM([Total Bandwidth])")
        For Each dr As DataRow In dt.Rows
            newDR = tmpDT.NewRow()
            newDR("Rank") = i + 1
            newDR("IP") = dr("IP")
            newDR("Bandwidth") = dr("Bandwidth")
            newDR("Total Bandwidth") = dr("TotalBandwidth")
            tmpDT.Rows.Add(newDR)
            i += 1
        Next

        _sb.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        ' Colspan uses the column count, six here, so the title and chart rows span every data
        ' column. The column-name header cells follow the chart row.
        _sb.Append("<th class='datatable' align='middle' colspan='" & tmpDT.Columns.Count & "'>" & rptName & "</th></tr><tr>")
        _sb.Append("<tr><td align=center class='datatable' colspan='" & tmpDT.Columns.Count & "'><img src='" & chartURL & "'></td></tr>")
        For Each col As DataColumn In tmpDT.Columns
            If col.ColumnName = "IP" Then
                _sb.Append("<td align=left Class='innerdatatable'><b>" & col.ColumnName & "</b></td>")
            Else
                _sb.Append("<td align=center Class='innerdatatable'><b>" & col.ColumnName & "</b></td>")
            End If
        Next
        _sb.Append("</tr>")

        For Each dr As DataRow In tmpDT.Rows
            _sb.Append("<tr><td align=center class=datatable>" & dr("Rank") & "</td>")
            _sb.Append("<td align=Left class=datatable>" & dr("IP") & "</td>")
            _sb.Append("<td align=center class=datatable>" & dr("Bandwidth") & "</td>")
            _sb.Append("<td align=center class=datatable>" & String.Format("{0:N1}", dr("%")) & "</td>")
            _sb.Append("<td align=center class=datatable>" & dr("Total Bandwidth") & "</td>")
            _sb.Append("<td align=center class=datatable>" & String.Format("{0:N1}", dr("% Total")) & "</td></tr>")
        Next
        _sb.Append("</table>")
        Return _sb.ToString
    End Function

    ''' <summary>
    ''' Builds the same six columns as generateTable but adds no rows, so the row loop writes
    ''' nothing. The result is the title, the chart and the header row only.
    ''' </summary>
    Private Function generateNoDataTable(ByVal rptName As String, ByVal chartURL As String) As String
        Dim tmpDT As New DataTable()
        Dim i As Integer = 0
        Dim rowCount As Integer = CInt(lstRows.SelectedItem.Value)
        Dim _sb As New StringBuilder()

        tmpDT.Columns.Add("Rank", GetType(String))
        tmpDT.Columns.Add("IP", GetType(String))
        tmpDT.Columns.Add("Bandwidth", GetType(Double))
        tmpDT.Columns.Add("%", GetType(Double))
        tmpDT.Columns.Add("Total Bandwidth", GetType(Double))
        tmpDT.Columns.Add("% Total", GetType(Double))

        _sb.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        _sb.Append("<th class='datatable' align='middle' colspan='" & tmpDT.Columns.Count & "'>" & rptName & "</th></tr><tr>")
        _sb.Append("<tr><td align=center class='datatable' colspan='" & tmpDT.Columns.Count & "'><img src='" & chartURL & "'></td></tr>")
        For Each col As DataColumn In tmpDT.Columns
            If col.ColumnName = "IP" Then
                _sb.Append("<td align=left Class='innerdatatable'><b>" & col.ColumnName & "</b></td>")
            Else
                _sb.Append("<td align=center Class='innerdatatable'><b>" & col.ColumnName & "</b></td>")
            End If
        Next
        _sb.Append("</tr>")

        For Each dr As DataRow In tmpDT.Rows
            _sb.Append("<tr><td align=center class=datatable>" & dr("Rank") & "</td>")
            _sb.Append("<td align=Left class=datatable>" & dr("IP") & "</td>")
            _sb.Append("<td align=center class=datatable>" & dr("Bandwidth") & "</td>")
            _sb.Append("<td align=center class=datatable>" & String.Format("{0:N1}", dr("%")) & "</td>")
            _sb.Append("<td align=center class=datatable>" & dr("Total Bandwidth") & "</td>")
            _sb.Append("<td align=center class=datatable>" & String.Format("{0:N1}", dr("% Total")) & "</td></tr>")
        Next
        _sb.Append("</table>")
        Return _sb.ToString
    End Function


    ''' <summary>
    ''' Describes a single bar series with Rank on the x axis and Bandwidth on the y axis. It is
    ''' sized 600 by 200 to match the 600-wide table. ReportRenderer.generateDefaultChart renders
    ''' it, and the string it returns is used as the img src in the table.
    ''' </summary>
    Private Function generateChart(ByVal entry As Boolean, ByVal tmpDT As DataTable) As String
        Dim Graph As ConfigReportGraph
        Dim GraphItem As ConfigReportGraphItem

        'Build the graph 
        Graph = New ConfigReportGraph

        ' graphItems is an array, so a one-element array holds the single series.
        Dim GraphItems(0) As ConfigReportGraphItem
        GraphItem = New ConfigReportGraphItem
        GraphItems(0) = GraphItem
        Graph.graphItems = GraphItems

        GraphItem.graphItemName = "Bandwidth by Day"
        GraphItem.type = "Bar"
        GraphItem.xCordField = "Rank"
        GraphItem.xCordName = "Rank"
        GraphItem.yCordField = "Bandwidth"
        GraphItem.yCordName = "Bandwidth"

        Graph.graphWidth = 600
        Graph.graphHeight = 200
        Graph.chartTemplate = "ChartTemplateDefault1Item.xml"

        Return ReportRenderer.generateDefaultChart(Graph, tmpDT, False, -1, False)
    End Function

    ''' <summary>
    ''' The loop runs i from 0 through 9 and skips indices past the last data row. At most the first
    ''' ten rows reach the chart, so four query rows give four bars. With empty set to True, it
    ''' returns ten rows ranked 1 to 10 with IP "N/A" and zero values.
    ''' </summary>
    Private Function buildGraphTable(ByVal dt As DataTable, Optional ByVal empty As Boolean = False) As DataTable
        Dim NewDT As New DataTable("Default")
        Dim newDR As DataRow

        Dim i As Integer = 0
        If empty Then
            NewDT.Columns.Add("Rank", GetType(String))
            NewDT.Columns.Add("IP", GetType(String))
            NewDT.Columns.Add("Bandwidth", GetType(Double))
            NewDT.Columns.Add("%", GetType(Double))
            i = 0
            Do
                newDR = NewDT.NewRow()
                newDR("Rank") = i + 1
                newDR("IP") = "N/A"
                newDR("Bandwidth") = 0
                newDR("%") = 0
                NewDT.Rows.Add(newDR)
                i += 1
            Loop Until i > 9

            Return NewDT
        End If

        NewDT.Columns.Add("Rank", GetType(String))
        NewDT.Columns.Add("IP", GetType(String))
        NewDT.Columns.Add("Bandwidth", GetType(Double))
        ' This % is computed over the ten or fewer chart rows only. It can therefore differ from
        ' the % column in generateTable, which sums every returned row.
        NewDT.Columns.Add("%", GetType(Double), "Bandwidth * 100 / SUM(Bandwidth)")
        i = 0
        Do
            If dt.Rows.Count - 1 >= i Then
                newDR = NewDT.NewRow()
                newDR("Rank") = i + 1
                newDR("IP") = dt.Rows(i)("IP")
                ' The value is formatted to one decimal place as a string and then converted back
                ' by the Double column. The chart therefore plots bandwidth rounded to one decimal
                ' place.
                newDR("Bandwidth") = String.Format("{0:N1}", dt.Rows(i)("Bandwidth"))
                NewDT.Rows.Add(newDR)

            End If
            i += 1
        Loop Until i > 9

        Return NewDT

    End Function

#End Region
End Class
End Namespace
