' Builds a report of the query items recorded for one visited page of the current user's site in a
' chosen month. On the first request, and only when the site's CurrentAction is empty or "paused",
' the page selects the current month and year and fills the page list from fTopPages. Changing the
' month or year refills that list, and the button queries ftopqueriesbypage to render a bar chart
' plus an HTML table. Both queries go through ServiceCommunication.ExecuteQuery against the site's
' server IP. A failure hides the controls or clears the report and sets ErrorText.
Imports EvbeDex.Common
Imports RalveLia.Config
Imports System.Data.SqlClient
Imports EvbeDex
Imports RalveLia
Imports System.Text
Imports System.Web.UI.WebControls
Namespace SSWeb
Public Class frmTopQueriesByPage
    Inherits CustomPage

    ''' <summary>
    ''' Each WithEvents field is bound by name to a control declared in the page markup, so renaming
    ''' one here or in the markup breaks the binding.
    ''' </summary>
    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents lstMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstYear As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstRows As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstFiles As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnGetReport As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblResultsTable As System.Web.UI.WebControls.Label
    Protected WithEvents lblAltMenu As System.Web.UI.WebControls.Label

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

    ''' <summary>
    ''' Runs on every request: it sets the title and tip text and builds the menu, then decides
    ''' whether report data may be loaded at all.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Title = "Query Items By Page"
        Me.TipText = "Interactive Reports provide you with a detailed set of information taken from your website's log files. The time required to cross reference the requested data could significantly affect the time it takes for the report to display. Information is based on GMT, not your site's chosen time zone.  For details on this specific report, click [help]."

        MENU_Functions.BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)

        Dim StartDate As Date = Session("statsStartDate")
        Dim EndDate As Date = Session("statsEndDate")

        Dim cfgSite As ConfigSiteSettings
        cfgSite = ConfigSiteSettings.GetOne([Global].CurrentUser.siteID)

        ' The action is compared in lower case, so "Paused" and "PAUSED" also count as paused. A
        ' non-empty action missing from the list below matches no case. It sets no error, and the
        ' lists are not loaded either.
        If cfgSite.CurrentAction <> "" AndAlso Not cfgSite.CurrentAction.ToLower = "paused" Then
            Select Case cfgSite.CurrentAction.ToLower
                Case "moving"
                    ErrorText = "The site is currently being moved. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                    Exit Sub
                Case "reimporting"
                    ErrorText = "Your site is currently re-importing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                    Exit Sub
                Case "reprocessing"
                    ErrorText = "Your site is currently re-processing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                    Exit Sub
                Case "reprocessing2"
                    ErrorText = "Your site is currently re-processing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                    Exit Sub
                Case "disabled"
                    ErrorText = "Your site is currently disabled and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                    Exit Sub
            End Select
        Else
            ' The lists are filled only on the first request, and view state keeps their items and
            ' selections across postbacks. loadMonth and loadYears must run before loadPages,
            ' because it reads their selected values.
            If Not IsPostBack Then
                loadMonth()
                loadYears()
                loadPages()
            End If
        End If
    End Sub

#Region " Preparing Page for Viewing "
    ''' <summary>
    ''' Appends the current year Y and the three before it in descending order (Y, Y-1, Y-2, Y-3).
    ''' It then selects the item whose value equals Y.
    ''' </summary>
    Private Sub loadYears()
        'This sub adds the years of data the current site has.
        Dim curYear As Integer = DateTime.Now.Year
        Dim StartYear As Integer = curYear - 3
        Dim i As Integer = 0

        For i = 0 To 3
            Dim tmpItem As New ListItem
            tmpItem.Text = (curYear - i)
            tmpItem.Value = (curYear - i)
            lstYear.Items.Add(tmpItem)
        Next
        Dim dLItem As ListItem

        i = 0
        ' ListItem.Value is a string, so this comparison relies on Visual Basic converting between
        ' the string and the integer year.
        For Each dLItem In lstYear.Items
            If dLItem.Value = curYear Then
                lstYear.SelectedIndex = i
                Exit Sub
            End If
            i += 1
        Next

    End Sub
    ''' <summary>
    ''' Selects the month item, supplied by the markup, whose value equals the current month number
    ''' (1–12). If no item matches, the selection is left as it was.
    ''' </summary>
    Private Sub loadMonth()
        'Load the current month as the one that is selected.
        Dim curMonth As Integer = DateTime.Now.Month

        Dim i As Integer = 0
        Dim dlItem As ListItem

        For Each dlItem In lstMonth.Items
            If dlItem.Value = curMonth Then
                lstMonth.SelectedIndex = i
                Exit Sub
            End If
            i += 1
        Next
    End Sub
    ''' <summary>
    ''' Covers the selected month from day 1 to its last day. For February in a leap year,
    ''' DaysInMonth returns 29, so the end date is day 29. The previous items are cleared first, so
    ''' each call fully replaces the list.
    ''' </summary>
    Private Sub loadPages()
        'This function is designed to load all of the pages that were visited in the given date range.
        Dim Month As Integer = lstMonth.SelectedItem.Value
        Dim Year As Integer = lstYear.SelectedItem.Value
        Dim DaysInMonth As Integer = DateTime.DaysInMonth(Year, Month)

        Dim sdate As String = DateTimeHelper.ToString(New Date(Year, Month, 1))
        Dim edate As String = DateTimeHelper.ToString(New Date(Year, Month, DaysInMonth))

        Dim cUser As LoggedInUserInfo = [Global].CurrentUser
        Dim cfgUser As ConfigUser = ConfigUser.GetOne(cUser.siteID, cUser.userName, cUser.isAdmin)

        lstFiles.Items.Clear()

        ' The placeholders are filled by plain text substitution. The dates are wrapped in single
        ' quotes, the site id goes in unquoted, and SELECTNUM is given 0.
        Dim SQLQuery As String = "Select URIStemText,Views,Visits From fTopPages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) Order by URIStemText"

        SQLQuery = SQLQuery.Replace("#!STARTDATE!#", "'" & sdate & "'")
        SQLQuery = SQLQuery.Replace("#!ENDDATE!#", "'" & edate & "'")
        SQLQuery = SQLQuery.Replace("#!SITEID!#", [Global].CurrentUser.siteID)
        SQLQuery = SQLQuery.Replace("#!SELECTNUM!#", 0)

        Dim cfgSite As ConfigSite
        cfgSite = ConfigSite.GetOne([Global].CurrentUser.siteID)

        Try
            ' QueryTimeout is multiplied by 60 * 1000, so each unit of it becomes one minute in
            ' the millisecond timeout passed to the service.
            Dim dt As DataTable = ServiceCommunication.ExecuteQuery(cfgSite.GetServer.IP, SQLQuery, Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
            ' Select with an empty filter returns every row, sorted by URIStemText on this side as
            ' well as by the query's ORDER BY.
            For Each drow As DataRow In dt.Select("", "URIStemText")
                Dim dlItem As New ListItem
                dlItem.Text = drow("URIStemText")

                ' Paths longer than 80 characters are shown as the first 38 characters, "...", and
                ' the last 38, which is 79 characters in total. A 100-character path shows
                ' characters 1–38 and 63–100. The Value keeps the full path, so the report still
                ' queries the real page.
                If dlItem.Text.Length > 80 Then
                    dlItem.Text = dlItem.Text.Substring(0, 38) & "..." & dlItem.Text.Substring(dlItem.Text.Length - 38, 38)
                End If

                dlItem.Value = drow("URIStemText")
                lstFiles.Items.Add(dlItem)
            Next

            ' With no pages for the month there is nothing to report on, so the list and button
            ' are hidden and the user is told to choose another month or year.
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
            'db isn't communicating
            lstFiles.Visible = False
            btnGetReport.Visible = False
            ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
            Exit Sub
        End Try
    End Sub
#End Region

#Region " Preparing Report for Viewing "

    ''' <summary>
    ''' Uses the same month range as loadPages. It adds the row count chosen in lstRows and the
    ''' selected page's full path as the query's fourth and fifth arguments. The results are ordered
    ''' by Visits descending, so row position becomes the rank.
    ''' </summary>
    Private Sub generateReport()
        Dim Month As Integer = lstMonth.SelectedItem.Value
        Dim Year As Integer = lstYear.SelectedItem.Value
        Dim DaysInMonth As Integer = DateTime.DaysInMonth(Year, Month)

        Dim sdate As String = DateTimeHelper.ToString(New Date(Year, Month, 1))
        Dim edate As String = DateTimeHelper.ToString(New Date(Year, Month, DaysInMonth))

        Dim cUser As LoggedInUserInfo = [Global].CurrentUser
        Dim cfgUser As ConfigUser = ConfigUser.GetOne(cUser.siteID, cUser.userName, cUser.isAdmin)

        Dim strQuery As String = "select * from ftopqueriesbypage(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#, #!PAGE!#) Order by Visits desc"
        Dim dv As New DataView()
        Dim dv2 As New DataView()
        Dim count As Integer = 0
        Dim strTableData As New StringBuilder
        Dim reportTable As DataTable
        Dim reportName As String

        'Replace paramenters in the SQL Query with the appropriate values.
        Dim cfgSite As ConfigSite
        cfgSite = ConfigSite.GetOne([Global].CurrentUser.siteID)
        strQuery = Replace(strQuery, "#!SITEID!#", [Global].CurrentUser.siteID)
        strQuery = Replace(strQuery, "#!STARTDATE!#", "'" & sdate & "'")
        strQuery = Replace(strQuery, "#!ENDDATE!#", "'" & edate & "'")
        strQuery = Replace(strQuery, "#!SELECTNUM!#", lstRows.SelectedItem.Value)
        ' Single quotes in the page path are doubled, so a path containing ' stays inside the
        ' quoted SQL literal.
        strQuery = Replace(strQuery, "#!PAGE!#", "'" & lstFiles.SelectedItem.Value.Replace("'", "''") & "'")

        Try

            Dim reportData As DataTable = ServiceCommunication.ExecuteQuery(cfgSite.GetServer.IP, strQuery, Utility.WebSiteConstants.QueryTimeout * 60 * 1000)

            ' An empty result still produces a chart from ten placeholder rows and a header-only
            ' table. Otherwise the chart shows at most the top ten rows, while the table lists
            ' every returned row.
            If reportData.Rows.Count = 0 Then
                reportTable = buildGraphTable(reportData, True)
                reportName = generateNoDataTable("Top Queries", generateChart(True, reportTable))
            Else
                reportTable = buildGraphTable(reportData)
                reportName = generateTable(reportData, "Top Queries", generateChart(True, reportTable))
            End If

            ' The report HTML is wrapped in a one-cell outer table and shown through the label.
            ' Each successful call replaces any previous report.
            strTableData.Append("<Table>")
            strTableData.Append("<tr><td>" & reportName & "</td></tr></table>")

            lblResultsTable.Text = strTableData.ToString()
            strTableData.Length = 0

        Catch ex As Exception
            ' The previous report is cleared, so stale results are not left on screen beside the
            ' error.
            lblResultsTable.Text = ""
            'db isn't communicating
            ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
            Exit Sub
        End Try

    End Sub

#Region " Table Generation "

    ''' <summary>
    ''' Copies the QueryItem and Visits columns of the result into a four-column table. Each row
    ''' gets a 1-based rank from its position, then the HTML rows are written from that table. The
    ''' input must contain QueryItem and Visits columns.
    ''' </summary>
    Private Function generateTable(ByVal dt As DataTable, ByVal rptName As String, ByVal chartURL As String) As String
        Dim trow As DataRow
        Dim strHTML As New StringBuilder
        Dim DT_Groups As New DataTable("Default")
        Dim maxlength As Integer
        Dim drow As DataRow
        Dim dcol As DataColumn = New DataColumn()
        Dim count As Integer = 0

        'Add the columns that will be contained in our temp data table.
        DT_Groups.Columns.Add("Rank", GetType(String))
        DT_Groups.Columns.Add("QueryItem", GetType(String))
        DT_Groups.Columns.Add("Visits", GetType(Integer))
        ' This is a computed column, so each row's share is worked out from the whole table's
        ' total. For visits 30, 50 and 20 the total is 100, giving 30, 50 and 20. The column is
        ' Integer, so fractional parts are not kept and the shares need not add up to exactly 100.
        DT_Groups.Columns.Add("%", GetType(Integer), "Visits * 100 / SUM(Visits)")

        'Loop through the old data table and generate the information we need to add to the new data table.
        For Each tempRow As DataRow In dt.Rows
            'Generate a new row that will be used to add information to the temp table.
            drow = DT_Groups.NewRow()

            'Add Values to our new row.
            drow("Rank") = count + 1
            drow("QueryItem") = tempRow("QueryItem")
            drow("Visits") = tempRow("Visits")

            'Add the new row to the DataTable
            DT_Groups.Rows.Add(drow)

            'Increment Counter
            count += 1
        Next

        'Write the beginning of the datatable
        strHTML.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        ' The colspan equals the column count (four), so the title and chart cells span the whole
        ' table width.
        strHTML.Append("<th class='datatable' align='middle' colspan='" & DT_Groups.Columns.Count & "'>" & rptName & "</th></tr><tr>")
        strHTML.Append("<tr><td align=center class='datatable' colspan='" & DT_Groups.Columns.Count & "'>" & "<img src='" & chartURL & "'></td></tr>")
        ' The column names themselves become the header cells. QueryItem is left-aligned to match
        ' its data cells.
        For Each dcol In DT_Groups.Columns
            If dcol.ColumnName = "QueryItem" Then
                strHTML.Append("<td align=left " & "Class='innerdatatable'><b>" & dcol.ColumnName & "</b></td>")
            Else
                strHTML.Append("<td align=center " & "Class='innerdatatable'><b>" & dcol.ColumnName & "</b></td>")
            End If
        Next
        'End first row of the table.
        strHTML.Append("</tr>")

        'Get the Max Length of the Page
        maxlength = 52
        'Start building the table data from the temp table.
        For Each tRow In DT_Groups.Rows
            strHTML.Append("<tr><td align=center class=datatable>" & tRow("Rank") & "</td>") 'rank column
            ' The item is URL-decoded first, so percent-encoded characters display as text. It is
            ' then HTML-encoded, so any markup characters produced by decoding are shown rather
            ' than interpreted. The result goes to Gen_Functions.splitString with a limit of 52.
            strHTML.Append("<td align=Left class=datatable>" & Gen_Functions.splitString(System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.UrlDecode(CStr(tRow("QueryItem")))), maxlength) & "</td>") 'Query column
            strHTML.Append("<td align=center class=datatable>" & tRow("Visits") & "</td>") 'Visits column
            strHTML.Append("<td align=center class=datatable>" & tRow("%") & "</td></tr>") 'Percentage column
        Next

        'End building the table.
        strHTML.Append("</table>")

        'Return the HTML for us to use.
        Return strHTML.ToString()
    End Function
    ''' <summary>
    ''' Writes the same title, chart and header layout as generateTable, but the temporary table has
    ''' no rows. The body loop therefore adds nothing, and only the chart and column headings
    ''' appear.
    ''' </summary>
    Private Function generateNoDataTable(ByVal rptName As String, ByVal chartURL As String) As String
        Dim tRow As DataRow
        Dim dt As New DataTable
        Dim dcol As DataColumn
        Dim count As Integer = 0
        Dim iRows As Integer = CInt(lstRows.SelectedItem.Value)
        Dim sb As New StringBuilder

        'Add the columns that will be contained in our temp data table.
        dt.Columns.Add("Rank", GetType(String))
        dt.Columns.Add("QueryItem", GetType(String))
        dt.Columns.Add("Visits", GetType(Integer))
        dt.Columns.Add("%", GetType(Integer))

        'Write the beginning of the datatable
        sb.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        sb.Append("<th class='datatable' align='middle' colspan='" & dt.Columns.Count & "'>" & rptName & "</th></tr><tr>")
        sb.Append("<tr><td align=center class='datatable' colspan='" & dt.Columns.Count & "'>" & "<img src='" & chartURL & "'></td></tr>")

        For Each dcol In dt.Columns
            sb.Append("<td align=center " & "Class='innerdatatable'><b>" & dcol.ColumnName & "</b></td>")
        Next

        'End first row of the table.
        sb.Append("</tr>")

        'Start building the table data from the temp table.
        For Each tRow In dt.Rows
            'Add the rest of the data to the display table.
            sb.Append("<tr><td align=center class=datatable>" & tRow("Rank") & "</td>")
            sb.Append("<td align=Left class=datatable>" & tRow("QueryItem") & "</td>")
            sb.Append("<td align=center class=datatable>" & tRow("Visits") & "</td>")
            sb.Append("<td align=center class=datatable><font size=2>" & tRow("%") & "</td></tr>")
        Next

        'End building the table.
        sb.Append("</table>")

        'Return the HTML for us to use.
        Return sb.ToString()
    End Function

#End Region

#Region " Chart Generation "

    ''' <summary>
    ''' Describes one bar series with Rank on the x axis and Visits on the y axis. The 600-pixel
    ''' width matches the table width. Callers place the returned string in the report as the image
    ''' src.
    ''' </summary>
    Private Function generateChart(ByVal entry As Boolean, ByVal tmpDT As DataTable) As String
        Dim config As ConfigReportGraph = New ConfigReportGraph()
        config.graphItems = New ConfigReportGraphItem(0) {}
        config.graphItems(0) = New ConfigReportGraphItem

        config.graphItems(0).graphItemName = "Bandwidth by Day"
        config.graphItems(0).type = "Bar"
        config.graphItems(0).xCordField = "Rank"
        config.graphItems(0).xCordName = "Rank"
        config.graphItems(0).yCordField = "Visits"
        config.graphItems(0).yCordName = "Visits"
        config.graphWidth = 600
        config.graphHeight = 200
        config.chartTemplate = "ChartTemplateDefault1Item.xml"

        Return ReportRenderer.generateDefaultChart(config, tmpDT, False, -1, False)
    End Function
    ''' <summary>
    ''' Shapes the data the chart reads. Only the Rank and Visits columns feed the chart, through
    ''' generateChart's configuration.
    ''' </summary>
    Private Function buildGraphTable(ByVal dt As DataTable, Optional ByVal empty As Boolean = False) As DataTable
        'Build graph table that will hold the information for the chart that is to be generated.
        Dim tmpDT As New DataTable("Default")
        Dim tmpRow As DataRow
        Dim i As Integer = 0

        ' For an empty result, ten placeholder rows with ranks 1–10, "N/A" items and zero visits
        ' are built, so the chart still receives ten ranks to plot.
        If empty Then
            tmpDT.Columns.Add("Rank", GetType(String))
            tmpDT.Columns.Add("QueryItem", GetType(String))
            tmpDT.Columns.Add("Visits", GetType(Integer))
            tmpDT.Columns.Add("%", GetType(Integer))

            i = 0
            Do While i <= 9
                tmpRow = tmpDT.NewRow()
                tmpRow("Rank") = i + 1
                tmpRow("QueryItem") = "N/A"
                tmpRow("Visits") = 0
                tmpRow("%") = 0
                tmpDT.Rows.Add(tmpRow)
                i += 1
            Loop

            ' Assigning to the function name sets the return value, and Exit Function returns it
            ' without running the normal branch below.
            buildGraphTable = tmpDT
            Exit Function
        End If

        'Create the new dataset for the graph.
        tmpDT.Columns.Add("Rank", GetType(String))
        tmpDT.Columns.Add("QueryItem", GetType(String))
        tmpDT.Columns.Add("Visits", GetType(Integer))
        tmpDT.Columns.Add("%", GetType(Integer), "Visits * 100 / SUM(Visits)")


        'Populate table with data.
        i = 0

        ' Takes at most the first ten result rows. A 4-row result gives ranks 1–4, and a 25-row
        ' result gives ranks 1–10. The row-count check skips indexes past the end instead of
        ' reading them.
        Do While i <= 9
            If (dt.Rows.Count - 1) >= i Then
                tmpRow = tmpDT.NewRow()
                tmpRow("Rank") = i + 1
                tmpRow("QueryItem") = dt.Rows(i).Item("QueryItem")
                tmpRow("Visits") = dt.Rows(i).Item("Visits")
                tmpDT.Rows.Add(tmpRow)
            End If
            i += 1
        Loop

        'Give Result to function
        buildGraphTable = tmpDT

    End Function

#End Region

#End Region

#Region " Control Event Logic "
    ''' <summary>
    ''' Refills the page list for the newly selected month, reading the year list's current
    ''' selection as it stands.
    ''' </summary>
    Private Sub lstMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstMonth.SelectedIndexChanged
        loadPages()
    End Sub

    ''' <summary>
    ''' Refills the page list for the newly selected year, with the month left as selected.
    ''' </summary>
    Private Sub lstYear_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstYear.SelectedIndexChanged
        loadPages()
    End Sub
    ''' <summary>
    ''' Builds the report from the month, year, row count and page selected at the time of the
    ''' click.
    ''' </summary>
    Private Sub btnGetReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGetReport.Click
        generateReport()
    End Sub
#End Region
End Class
End Namespace
