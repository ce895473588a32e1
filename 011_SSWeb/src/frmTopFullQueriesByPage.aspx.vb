' The page lets a user pick a month, a year, a row count and one page seen in the site's logs,
' then shows the query strings recorded most often with that page. Page_Load checks the site's
' current action. For the listed busy states it stops with an error message. Only when that action
' is empty or paused does it select the current month and year and fill the page list. Changing
' the month or year refills the page list through loadPages, and the report button runs
' generateReport. Both methods put values into placeholder tokens in SQL text and send it to the
' site's statistics server. generateReport turns the rows into a ten-row graph table and a chart,
' then writes the HTML table into lblResultsTable.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports RalveLia
Imports EvbeDex.Common

Namespace SSWeb
Public Class frmTopFullQueriesByPage
	Inherits CustomPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents lblAltMenu As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' loadMonth never adds items here; it only selects one, so the items must already exist and
    ''' their values must parse as numbers.
    ''' </summary>
    Protected WithEvents lstMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstYear As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' The selected value is put into the report query as the number of rows to return.
    ''' </summary>
    Protected WithEvents lstRows As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Each item's Value is the full page path used in the report query; its Text may be shortened
    ''' for display.
    ''' </summary>
    Protected WithEvents lstFiles As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnGetReport As System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' Receives raw HTML markup built by generateReport, or an empty string after a failure.
    ''' </summary>
    Protected WithEvents lblResultsTable As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

    ''' <summary>
    ''' Sets the page title and tip, builds the menu, then decides from the site's current action
    ''' whether the report controls are filled at all.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Title = "Query Strings By Page"
        TipText = "Interactive Reports provide you with a detailed set of information taken from your website's log files. The time required to cross reference the requested data could significantly affect the time it takes for the report to display. Information is based on GMT, not your site's chosen time zone.  For details on this specific report, click [help]."

        MENU_Functions.BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)

        Dim statsStartDate As DateTime = Session("statsStartDate")
        Dim statsEndDate As DateTime = Session("statsEndDate")

        ' Settings are looked up by the current user's site, so the busy-state check applies per
        ' site.
        Dim oSites As Config.ConfigSiteSettings = Config.ConfigSiteSettings.GetOne([Global].CurrentUser.siteID)

        ' The checks are case-insensitive through ToLower. A Nothing action compares equal to ""
        ' under Visual Basic string rules, so it takes the Else branch and ToLower is never called
        ' on it.
        If oSites.CurrentAction <> "" AndAlso oSites.CurrentAction.ToLower <> "paused" Then

            ' An action that is neither listed here nor empty nor paused matches no case. It then
            ' sets no error and also skips the Else branch, so the lists stay empty.
            Select Case oSites.CurrentAction.ToLower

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

            'Let the page run while the site is only paused
            If Not IsPostBack Then
                ' The order matters: loadPages reads the selected month and year, so both must be
                ' selected before it runs.
                Call loadMonth()
                Call loadYears()
                Call loadPages()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Adds four years counting down from the current one. For year Y the items are Y, Y-1, Y-2 and
    ''' Y-3, with matching text and value.
    ''' </summary>
    Private Sub loadYears()
        Dim y1 As Integer = DateTime.Now.Year
        Dim y2 As Integer = y1 - 3
        Dim i As Integer = 0
        For i = 0 To 3
            Dim lst As New ListItem()
            lst.Text = (y1 - i)
            lst.Value = (y1 - i)
            lstYear.Items.Add(lst)
        Next
        i = 0
        ' The first item added is always the current year, so this search stops at index 0.
        For Each lst As ListItem In lstYear.Items
            If CDbl(lst.Value) = y1 Then
                lstYear.SelectedIndex = i
                Exit For
            End If
            i = i + 1
        Next

    End Sub

    ''' <summary>
    ''' Selects the item whose numeric value equals the current month (1 to 12). If no item matches,
    ''' the selection is left unchanged.
    ''' </summary>
    Private Sub loadMonth()
        Dim m As Integer = DateTime.Now.Month
        Dim i As Integer = 0
        For Each lst As ListItem In lstMonth.Items
            If CDbl(lst.Value) = m Then
                lstMonth.SelectedIndex = i
                Exit For
            End If
            i = i + 1
        Next
    End Sub

    ''' <summary>
    ''' Refills lstFiles with every page path logged in the selected month. It also shows or hides
    ''' the list and the report button depending on whether any paths came back.
    ''' </summary>
    Private Sub loadPages()
        Dim selMon As Integer = lstMonth.SelectedItem.Value
        Dim selYear As Integer = lstYear.SelectedItem.Value
        ' The range covers the whole month. For February 2023, DaysInMonth gives 28, so the end
        ' date is the 28th.
        Dim d As Integer = DateTime.DaysInMonth(selYear, selMon)
        Dim sDate As DateTime = New DateTime(selYear, selMon, 1)
        Dim stDate As String = DateTimeHelper.ToString(sDate)
        Dim eDate As DateTime = New DateTime(selYear, selMon, d)
        Dim endDate As String = DateTimeHelper.ToString(eDate)

        Dim cUser As LoggedInUserInfo = [Global].CurrentUser
        Dim oUser As Config.ConfigUser = Config.ConfigUser.GetOne(cUser.siteID, cUser.userName, cUser.isAdmin)

        ' Clearing first keeps a change of month from adding paths to those of the earlier month.
        lstFiles.Items.Clear()

        Dim sql As String = "Select URIStemText,Views,Visits From fTopPages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) Order by URIStemText"

        sql = sql.Replace("#!STARTDATE!#", "'" & stDate & "'")
        sql = sql.Replace("#!ENDDATE!#", "'" & endDate & "'")
        ' The site ID is put in without quotes, unlike the two date strings.
        sql = sql.Replace("#!SITEID!#", [Global].CurrentUser.siteID)
        sql = sql.Replace("#!SELECTNUM!#", "0")

        Dim oSite As Config.ConfigSite = Config.ConfigSite.GetOne([Global].CurrentUser.siteID)

        Try

            ' QueryTimeout is multiplied from minutes to milliseconds; a value of 5 becomes
            ' 300000.
            Dim rptTable As DataTable = ServiceCommunication.ExecuteQuery(oSite.GetServer().IP, sql, Utility.WebSiteConstants.QueryTimeout * 60 * 1000)

            ' Rows are sorted again by path on the client, so the list is alphabetical whatever
            ' order the server returns.
            For Each tmpRow As DataRow In rptTable.Select("", "URIStemText")

                Dim lst As New ListItem
                lst.Text = CType(tmpRow("URIStemText"), String)
                ' A path longer than 80 characters is shown as its first 38 characters, "...", and
                ' its last 38, which is 79 characters in all. Value still keeps the full path.
                If lst.Text.Length > 80 Then
                    lst.Text = lst.Text.Substring(0, 38) & "..." & lst.Text.Substring(lst.Text.Length - 38, 38)
                End If
                lst.Value = CType(tmpRow("URIStemText"), String)
                lstFiles.Items.Add(lst)
            Next

            ' With no paths the button is hidden too, so a report can't be requested without a
            ' selected page.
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
            lstFiles.Visible = False
            btnGetReport.Visible = False
            ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
        End Try


    End Sub

    ''' <summary>
    ''' Runs the per-page query for the selected month, row count and page. It renders either the
    ''' full table or a placeholder table, each with a chart, into lblResultsTable.
    ''' </summary>
    Private Sub generateReport()
        Dim selMon As Integer = lstMonth.SelectedItem.Value
        Dim selYear As Integer = lstYear.SelectedItem.Value
        Dim d As Integer = DateTime.DaysInMonth(selYear, selMon)
        Dim sDate As DateTime = New DateTime(selYear, selMon, 1)
        Dim stDate As String = DateTimeHelper.ToString(sDate)
        Dim eDate As DateTime = New DateTime(selYear, selMon, d)
        Dim endDate As String = DateTimeHelper.ToString(eDate)

        Dim cUser As LoggedInUserInfo = [Global].CurrentUser
        Dim oUser As Config.ConfigUser = Config.ConfigUser.GetOne(cUser.siteID, cUser.userName, cUser.isAdmin)

        Dim sql As String = "select * from ftopfullqueriesbypage(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#, #!PAGE!#) Order by Visits desc"

        Dim dv As New DataView
        Dim dv2 As New DataView
        Dim i As Integer = 0
        Dim tmpbuff As New System.Text.StringBuilder
        Dim tmpResults As String

        ErrorText = ""

        Dim oSite As Config.ConfigSite = Config.ConfigSite.GetOne([Global].CurrentUser.siteID)

        sql = Replace(sql, "#!SITEID!#", [Global].CurrentUser.siteID)
        sql = Replace(sql, "#!STARTDATE!#", "'" & stDate & "'")
        sql = Replace(sql, "#!ENDDATE!#", "'" & endDate & "'")
        ' Val reads only the leading number of the value, and non-numeric text gives 0.
        sql = Replace(sql, "#!SELECTNUM!#", CStr(Val(lstRows.SelectedItem.Value)))
        ' Single quotes in the page path are doubled so it fits inside a SQL string literal;
        ' O'Brien becomes 'O''Brien'.
        sql = Replace(sql, "#!PAGE!#", "'" & Replace(lstFiles.SelectedItem.Value, "'", "''") & "'")

        Try

            Dim tmpTable As DataTable = ServiceCommunication.ExecuteQuery(oSite.GetServer().IP, sql, Utility.WebSiteConstants.QueryTimeout * 60 * 1000)

            Dim graphTable As DataTable

            ' With no rows, the chart gets ten N/A placeholder rows and the table shows headings
            ' only.
            If tmpTable.Rows.Count = 0 Then
                graphTable = buildGraphTable(tmpTable, True)
                tmpResults = generateNoDataTable("Top Query Strings", generateChart(True, graphTable))
            Else
                graphTable = buildGraphTable(tmpTable)
                tmpResults = generateTable(tmpTable, "Top Query Strings", generateChart(True, graphTable))
            End If

            ' The result is wrapped in an outer one-cell table before being put into the label.
            tmpbuff.Append("<Table>")

            tmpbuff.Append("<tr><td>" & tmpResults & "</td></tr></table>")

            lblResultsTable.Text = tmpbuff.ToString

            'Clear the string builders
            tmpbuff.Length = 0

        Catch ex As Exception

            lblResultsTable.Text = ""
            ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."

            Exit Sub

        End Try

    End Sub

    ''' <summary>
    ''' Copies each row's QueryItem and Visits into a new table, giving them ranks from 1 in the
    ''' incoming order. The query sorts by Visits descending, so rank 1 is the most visited. It then
    ''' writes a title row, the chart image, column headings and one row per result.
    ''' </summary>
    Private Function generateTable(ByVal dt As DataTable, ByVal rptName As String, ByVal chartURL As String) As String

        Dim dc As DataColumn
        Dim dr As DataRow
        Dim i As Integer
        Dim ii As Integer
        Dim tmpCol As DataColumn

        Dim tmpBuff As New System.Text.StringBuilder

        Dim tmpDt As New DataTable("Default")
        tmpCol = New DataColumn
        i = 0

        tmpDt.Columns.Add("Rank", GetType(String))
        tmpDt.Columns.Add("QueryItem", GetType(String))
        tmpDt.Columns.Add("Visits", GetType(Integer))
        ' The percent is computed by the DataTable over every row in this table, not only the ten
        ' charted. Visits of 30, 50 and 20 give 30, 50 and 20.
        tmpDt.Columns.Add("%", GetType(Integer), "Visits * 100 / SUM(Visits)")

        Dim newrow As DataRow

        For Each dr In dt.Rows
            newrow = tmpDt.NewRow

            newrow("Rank") = (i + 1)
            newrow("QueryItem") = dr("QueryItem")
            newrow("Visits") = dr("Visits")

            tmpDt.Rows.Add(newrow)
            i = i + 1
        Next

        tmpBuff.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        tmpBuff.Append("<th class='datatable' align='middle' colspan='" & tmpDt.Columns.Count & "'>" & rptName & "</th></tr><tr>")
        tmpBuff.Append("<tr><td align=center class='datatable' colspan='" & tmpDt.Columns.Count & "'>" & "<img src='" & chartURL & "'></td></tr>")

        For Each dc In tmpDt.Columns
            ' Only the QueryItem heading is left-aligned, matching its left-aligned data cells.
            If dc.ColumnName = "QueryItem" Then
                tmpBuff.Append("<td align=left Class='innerdatatable'><b>" & dc.ColumnName & "</b></td>")
            Else
                tmpBuff.Append("<td align=center Class='innerdatatable'><b>" & dc.ColumnName & "</b></td>")
            End If
        Next

        tmpBuff.Append("</tr>")

        ii = 52

        For Each dr In tmpDt.Rows
            tmpBuff.Append("<tr><td align=center class=datatable>" & dr("Rank") & "</td>")
            ' The stored query string is URL-decoded for reading, then HTML-encoded so decoded
            ' characters show as text rather than markup. The result is passed with ii to
            ' Gen_Functions.splitString.
            tmpBuff.Append("<td align=Left class=datatable>" & Gen_Functions.splitString(System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.UrlDecode(CStr(dr("QueryItem")))), ii) & "</td>")
            tmpBuff.Append("<td align=center class=datatable>" & dr("Visits") & "</td>")
            tmpBuff.Append("<td align=center class=datatable>" & dr("%") & "</td></tr>")
        Next

        tmpBuff.Append("</table>")

        Return tmpBuff.ToString

    End Function

    ''' <summary>
    ''' Builds the same title, chart and headings as generateTable but with an empty table.
    ''' </summary>
    Private Function generateNoDataTable(ByVal rptName As String, ByVal chartURL As String) As String

        Dim dc As DataColumn
        Dim dr As DataRow
        Dim i As Integer
        Dim numRows As Integer
        Dim tmpDt As New DataTable
        i = 0

        numRows = lstRows.SelectedItem.Value

        Dim tmpbuff As New System.Text.StringBuilder

        tmpDt.Columns.Add("Rank", GetType(String))
        tmpDt.Columns.Add("QueryItem", GetType(String))
        tmpDt.Columns.Add("Visits", GetType(Integer))
        tmpDt.Columns.Add("%", GetType(Integer))

        tmpbuff.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        tmpbuff.Append("<th class='datatable' align='middle' colspan='" & tmpDt.Columns.Count & "'>" & rptName & "</th></tr><tr>")
        tmpbuff.Append("<tr><td align=center class='datatable' colspan='" & tmpDt.Columns.Count & "'>" & "<img src='" & chartURL & "'></td></tr>")

        For Each dc In tmpDt.Columns
            tmpbuff.Append("<td align=center Class='innerdatatable'><b>" & dc.ColumnName & "</b></td>")
        Next

        tmpbuff.Append("</tr>")

        ' tmpDt never gets rows, so this loop writes nothing and the output ends after the
        ' headings.
        For Each dr In tmpDt.Rows
            tmpbuff.Append("<tr><td align=center class=datatable>" & dr("Rank") & "</td>")
            tmpbuff.Append("<td align=Left class=datatable>" & dr("QueryItem") & "</td>")
            tmpbuff.Append("<td align=center class=datatable>" & dr("Visits") & "</td>")
            tmpbuff.Append("<td align=center class=datatable><font size=2>" & dr("%") & "</td></tr>")
        Next

        tmpbuff.Append("</table>")

        Return tmpbuff.ToString

    End Function

    ''' <summary>
    ''' Sets up a single bar series with Rank on the x axis and Visits on the y axis. The 600 width
    ''' matches the 600 width of the HTML tables around it. The setup and data are passed to
    ''' ReportRenderer, which returns the chart's image source.
    ''' </summary>
    Private Function generateChart(ByVal entry As Boolean, ByVal tmpDT As DataTable) As String

        Dim oReportConfig As New Config.ConfigReportGraph
        Dim tmpGI(0) As Config.ConfigReportGraphItem
        Dim gi As New Config.ConfigReportGraphItem
        tmpGI(0) = gi
        oReportConfig.graphItems = tmpGI
        oReportConfig.graphItems(0).graphItemName = "Bandwidth by Day"
        oReportConfig.graphItems(0).type = "Bar"
        oReportConfig.graphItems(0).xCordField = "Rank"
        oReportConfig.graphItems(0).xCordName = "Rank"
        oReportConfig.graphItems(0).yCordField = "Visits"
        oReportConfig.graphItems(0).yCordName = "Visits"
        oReportConfig.graphWidth = 600
        oReportConfig.graphHeight = 200
        oReportConfig.chartTemplate = "ChartTemplateDefault1Item.xml"

        Return ReportRenderer.generateDefaultChart(oReportConfig, tmpDT, False, -1, False)

    End Function

    ''' <summary>
    ''' Builds the chart's data. With empty set it makes ten placeholder rows ranked 1 to 10 with
    ''' zero visits. Otherwise it copies up to the first ten rows of dt in their order.
    ''' </summary>
    Private Function buildGraphTable(ByVal dt As DataTable, Optional ByVal empty As Boolean = False) As DataTable

        Dim dr As DataRow
        Dim i As Integer = 0

        Dim tmpDt As New DataTable("Default")

        If empty Then

            tmpDt.Columns.Add("Rank", GetType(String))
            tmpDt.Columns.Add("QueryItem", GetType(String))
            tmpDt.Columns.Add("Visits", GetType(Integer))
            tmpDt.Columns.Add("%", GetType(Integer))

            For i = 0 To 9

                dr = tmpDt.NewRow

                dr("Rank") = (i + 1)
                dr("QueryItem") = "N/A"
                dr("Visits") = 0
                dr("%") = 0

                tmpDt.Rows.Add(dr)

            Next

            Return tmpDt

        End If

        tmpDt.Columns.Add("Rank", GetType(String))
        tmpDt.Columns.Add("QueryItem", GetType(String))
        tmpDt.Columns.Add("Visits", GetType(Integer))
        ' Here the percent is relative to the ten charted rows at most, so it can differ from the
        ' percent in generateTable when dt has more rows.
        tmpDt.Columns.Add("%", GetType(Integer), "Visits * 100 / SUM(Visits)")

        i = 0
        For i = 0 To 9

            ' Guards against fewer than ten results; if dt has 4 rows, only ranks 1 to 4 are
            ' added.
            If dt.Rows.Count - 1 >= i Then
                dr = tmpDt.NewRow
                dr("Rank") = (i + 1)
                dr("QueryItem") = dt.Rows(i)("QueryItem")
                dr("Visits") = dt.Rows(i)("Visits")

                tmpDt.Rows.Add(dr)
            End If
        Next

        Return tmpDt

    End Function

    ''' <summary>
    ''' A new month changes the date range, so the page list is loaded again for it.
    ''' </summary>
    Private Sub lstMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstMonth.SelectedIndexChanged
        Call loadPages()
    End Sub

    Private Sub lstYear_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstYear.SelectedIndexChanged
        Call loadPages()
    End Sub

    ''' <summary>
    ''' The report uses whatever month, year, row count and page are selected when the button is
    ''' clicked.
    ''' </summary>
    Private Sub btnGetReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetReport.Click
        Call generateReport()
    End Sub

End Class
End Namespace
