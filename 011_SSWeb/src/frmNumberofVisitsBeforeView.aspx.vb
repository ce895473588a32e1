' Shows, for one chosen page of a site's logs, which visitor IP addresses made the most visits
' before viewing it, for a single calendar month. On the first request Page_Load checks the site's
' current action, then sets the month and year lists to today and fills the page list from the
' site's statistics server. Changing the month or year refills that list. The report button runs a
' second query for the selected page and row count, builds a ten-row chart table and an HTML
' results table, and writes both into a label. Both queries read the same month and year
' selections, so those lists must have a selected item before loadPages or generateReport runs.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Windows
Imports RalveLia.Config
Imports System.Drawing
Imports EvbeDex.Common
Imports SSWeb.Utility

Namespace SSWeb
Public Class frmNumberofVisitsBeforeView
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    ''' <summary>
    ''' Item values must parse as month numbers 1 to 12, because loadMonth compares them with the
    ''' current month and loadPages and generateReport pass them to the Date constructor.
    ''' </summary>
    Protected WithEvents lstMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstYear As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' The selected value becomes the SELECTNUM argument of the report query. generateReport reads
    ''' it with Val, while generateNoDataTable reads it with CInt.
    ''' </summary>
    Protected WithEvents lstRows As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Each item's Value holds the full URI stem, which the report query uses. The Text may be a
    ''' shortened form of it.
    ''' </summary>
    Protected WithEvents lstFiles As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblAltMenu As System.Web.UI.WebControls.Label
    Protected WithEvents btnGetReport As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblResultsTable As System.Web.UI.WebControls.Label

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
    ''' Runs on every request. The menu is rebuilt each time, and the site status check comes before
    ''' any list loading.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Title = "Number of Visits Before Page Viewed"
        TipText = "Interactive Reports provide you with a detailed set of information taken from your website's log files. The time required to cross reference the requested data could significantly affect the time it takes for the report to display. Information is based on GMT, not your site's chosen time zone.  For details on this specific report, click [help]."
        MENU_Functions.BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)
        Dim startdt As DateTime = Session("statsStartDate")
        Dim enddt As DateTime = Session("statsEndDate")
        Dim currSite As ConfigSiteSettings = ConfigSiteSettings.GetOne(CInt([Global].CurrentUser.siteID))
        ' The comparison ignores case. An empty action or "paused" counts as normal, while any
        ' other action goes into the Select. An action not named in a Case matches nothing, so no
        ' error is shown and no lists are loaded.
        If currSite.CurrentAction <> "" AndAlso currSite.CurrentAction.ToLower <> "paused" Then
            Select Case currSite.CurrentAction.ToLower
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
            ' The lists are filled only on the first request. On postbacks they keep their state,
            ' and the change handlers refill the page list.
            If Not IsPostBack Then
                Call loadMonth()
                Call loadYears()
                Call loadPages()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds four years, newest first, then selects the current year. In 2024 the items are 2024,
    ''' 2023, 2022 and 2021, and index 0 is selected.
    ''' </summary>
    Private Sub loadYears()
        Dim item As ListItem
        Dim tmpDate As Date = Date.Now
        Dim yearCnt As Integer = tmpDate.Year
        Dim yearSt As Integer = yearCnt - 3
        For i = 0 To 3
            'Loop throught last 4 years
            item = New ListItem()
            item.Text = yearCnt - i
            item.Value = yearCnt - i
            lstYear.Items.Add(item)
        Next
        Dim tmp As Integer = 0
        ' The current year is always the first item added, so this loop ends on its first pass.
        For Each tmpitem As ListItem In lstYear.Items
            If CDbl(tmpitem.Value) = tmpDate.Year Then
                lstYear.SelectedIndex = tmp
                Exit Sub
            End If
            tmp += 1
        Next
    End Sub

    ''' <summary>
    ''' Selects the item whose value equals the current month. If no item matches, the selection set
    ''' in the markup stays as it is.
    ''' </summary>
    Private Sub loadMonth()
        Dim tmp As Integer = 0
        Dim tmpDate As Date = Date.Now
        For Each tmpitem As ListItem In lstMonth.Items
            If CDbl(tmpitem.Value) = tmpDate.Month Then
                lstMonth.SelectedIndex = tmp
                Exit Sub
            End If
            tmp += 1
        Next
    End Sub

    ''' <summary>
    ''' Builds the range from the first to the last day of the selected month. For February 2024,
    ''' DaysInMonth returns 29, so the range runs from Feb 1 to Feb 29. Both ends are formatted by
    ''' DateTimeHelper and quoted into the SQL.
    ''' </summary>
    Private Sub loadPages()
        Dim intVal As Integer = lstMonth.SelectedItem.Value
        Dim intYr As Integer = lstYear.SelectedItem.Value
        Dim intDays As Integer
        intDays = System.DateTime.DaysInMonth(intYr, intVal)
        Dim tmpDt As New Date(intYr, intVal, 1)
        Dim startdt As String = DateTimeHelper.ToString(tmpDt)
        tmpDt = New Date(intYr, intVal, intDays)
        Dim enddt As String = DateTimeHelper.ToString(tmpDt)
        Dim currUser As LoggedInUserInfo = [Global].CurrentUser
        Dim Usr As ConfigUser = ConfigUser.GetOne(currUser.siteID, currUser.userName, currUser.isAdmin)
        ' Clearing first means a month or year change replaces the list rather than adding to it.
        lstFiles.Items.Clear()
        Dim sql As String

        ' The placeholders are plain text tokens, and the Replace calls below substitute them.
        ' Here SELECTNUM is always 0, while the report query passes the selected row count.
        sql = "Select URIStemText,Views,Visits From fTopPages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) Order by URIStemText"
        sql = sql.Replace("#!STARTDATE!#", "'" & startdt & "'")
        sql = sql.Replace("#!ENDDATE!#", "'" & enddt & "'")
        sql = sql.Replace("#!SITEID!#", [Global].CurrentUser.siteID)
        sql = sql.Replace("#!SELECTNUM!#", 0)
        Dim dt As DataTable
        Dim currSite As ConfigSite = ConfigSite.GetOne(CInt([Global].CurrentUser.siteID))
        Try
            ' QueryTimeout is multiplied by 60,000 before it is passed. A setting of 2 gives
            ' 120000.
            dt = ServiceCommunication.ExecuteQuery(currSite.GetServer().IP, sql, WebSiteConstants.QueryTimeout * 60 * 1000)
            Dim dr As DataRow
            ' An empty filter with a sort on URIStemText returns every row in name order, matching
            ' the SQL ORDER BY.
            For Each dr In dt.Select("", "URIStemText")
                Dim item As New ListItem
                item.Text = dr("URIStemText")
                ' Names longer than 80 characters are cut to the first 38 and the last 38
                ' characters around "...", giving 79 characters. For a 100-character path this
                ' keeps characters 0 to 37 and 62 to 99. The Value below keeps the full name.
                If item.Text.Length > 80 Then
                    item.Text = item.Text.Substring(0, 38) & "..." & item.Text.Substring((item.Text.Length - 38), 38)
                End If
                item.Value = dr("URIStemText")
                lstFiles.Items.Add(item)
            Next
            ' With no pages for the month, the list and button are hidden, so no report can be
            ' requested until another month or year is chosen.
            If lstFiles.Items.Count < 1 Then
                lstFiles.Visible = False
                btnGetReport.Visible = False
                ErrorText = "No data to display. Please select another Month / Year combination."
                Exit Sub
            End If
            lstFiles.Visible = True
            btnGetReport.Visible = True
            ErrorText = ""
        Catch ex As Exception
            lstFiles.Visible = False
            btnGetReport.Visible = False
            ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same month range as loadPages. It then queries the selected page's visitors and
    ''' renders either the data table or a header-only table, each with a chart.
    ''' </summary>
    Private Sub generateReport()
        Dim intVal As Integer = lstMonth.SelectedItem.Value
        Dim intYr As Integer = lstYear.SelectedItem.Value
        Dim startdt As String
        Dim enddt As String
        Dim intDays As Integer
        intDays = System.DateTime.DaysInMonth(intYr, intVal)
        Dim tmpDt As New Date(intYr, intVal, 1)
        startdt = DateTimeHelper.ToString(tmpDt)
        tmpDt = New Date(intYr, intVal, intDays)
        enddt = DateTimeHelper.ToString(tmpDt)
        Dim currUser As LoggedInUserInfo = [Global].CurrentUser
        Dim Usr As ConfigUser = ConfigUser.GetOne(currUser.siteID, currUser.userName, currUser.isAdmin)
        Dim sql As String
        Dim graphDT As DataTable
        Dim tmpVw1, tmpVw2 As New DataView
        Dim tmpRecCount As Integer = 0
        Dim tmpRst As DataTable
        Dim reportTable As String
        Dim finalStr As New System.Text.StringBuilder

        ' The results are sorted by Visits descending, so row position gives the rank used in the
        ' chart and the table.
        sql = "select * from fReturnVisitsBeforeHitByIP(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#, #!PAGE!#) Order by Visits desc"

        Dim currSite As ConfigSite = ConfigSite.GetOne(CInt([Global].CurrentUser.siteID))
        sql = Replace(sql, "#!SITEID!#", [Global].CurrentUser.siteID)
        sql = Replace(sql, "#!STARTDATE!#", "'" & startdt & "'")
        sql = Replace(sql, "#!ENDDATE!#", "'" & enddt & "'")
        ' Val reads the leading number of the value. A value that does not start with a digit
        ' becomes 0.
        sql = Replace(sql, "#!SELECTNUM!#", CStr(Val(lstRows.SelectedItem.Value)))
        ' Single quotes in the page name are doubled so the name stays inside the quoted SQL
        ' literal. For example, /o'brien.htm becomes '/o''brien.htm'.
        sql = Replace(sql, "#!PAGE!#", "'" & Replace(lstFiles.SelectedItem.Value, "'", "''") & "'")

        Try
            tmpRst = ServiceCommunication.ExecuteQuery(currSite.GetServer().IP, sql, WebSiteConstants.QueryTimeout * 60 * 1000)
            ' With no rows, the chart gets ten placeholder bars and the table shows only its
            ' headings.
            If tmpRst.Rows.Count = 0 Then
                graphDT = buildGraphTable(tmpRst, True)
                reportTable = generateNoDataTable("Number of Visits before page Viewed", generateChart(True, graphDT))
            Else
                graphDT = buildGraphTable(tmpRst, False)
                reportTable = generateTable(tmpRst, "Number of Visits before page Viewed", generateChart(True, graphDT))
            End If
            ' The report table is wrapped in a one-cell outer table before it is written to the
            ' label.
            finalStr.Append("<Table>")
            finalStr.Append("<tr><td>" & reportTable & "</td></tr></table>")
            lblResultsTable.Text = finalStr.ToString
            finalStr.Length = 0
        Catch ex As Exception
            ' Clearing the label stops an earlier report from showing next to the error message.
            lblResultsTable.Text = ""
            ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
        End Try
    End Sub


    ''' <summary>
    ''' Copies the query rows into a five-column table, with rank taken from row position. It then
    ''' writes that table as HTML: a title row, a chart image row, a header row and one row per
    ''' record.
    ''' </summary>
    Private Function generateTable(ByVal dt As DataTable, ByVal rptName As String, ByVal chartURL As String) As String
        Dim dr As DataRow
        Dim dc As DataColumn
        Dim ct As Integer
        Dim finalStr As New System.Text.StringBuilder
        Dim finalDT As New DataTable("Default")
        Dim drFin As DataRow
        Dim dcFin As New DataColumn

        ct = 0

        finalDT.Columns.Add("Rank", GetType(String))
        finalDT.Columns.Add("IP", GetType(String))
        finalDT.Columns.Add("Initial entry page", GetType(String))
        finalDT.Columns.Add("Visits", GetType(Integer))
        ' This expression column takes each row's share of the total visits across all rows. With
        ' visits of 30 and 10 the total is 40, giving 75 and 25. The result is stored in an
        ' Integer column, so only whole percentages appear.
        finalDT.Columns.Add("%", GetType(Integer), "Visits * 100 / SUM(Visits)")
        ' The Align extended property is read when the header cells are written below.
        finalDT.Columns("Rank").ExtendedProperties("Align") = "center"
        finalDT.Columns("IP").ExtendedProperties("Align") = "Left"
        finalDT.Columns("Initial entry page").ExtendedProperties("Align") = "Left"
        finalDT.Columns("Visits").ExtendedProperties("Align") = "center"
        finalDT.Columns("%").ExtendedProperties("Align") = "center"
        For Each dr In dt.Rows
            drFin = finalDT.NewRow()
            drFin("Rank") = (ct + 1)
            drFin("IP") = dr("IP")
            drFin("Initial entry page") = dr("URIStemText")
            drFin("Visits") = dr("Visits")
            finalDT.Rows.Add(drFin)
            ct += 1
        Next

        finalStr.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        ' colspan uses the column count, so the title and the chart span all five columns.
        finalStr.Append("<th class='datatable' align='middle' colspan='" & finalDT.Columns.Count & "'>" & rptName & "</th></tr><tr>")
        finalStr.Append("<tr><td align=center class='datatable' colspan='" & finalDT.Columns.Count & "'><img src='" & chartURL & "'></td></tr>")
        For Each dc In finalDT.Columns
            finalStr.Append("<td align='" & dc.ExtendedProperties("Align") & "' Class='innerdatatable'><b>" & dc.ColumnName & "</b></td>")
        Next
        finalStr.Append("</tr>")
        For Each dr In finalDT.Rows
            finalStr.Append("<tr><td align=center class=datatable>" & dr("Rank") & "</td>")
            ' IP and page text are HTML-encoded because they come from log data. Rank, visits and
            ' percent are numbers and are written as they are.
            finalStr.Append("<td align=Left class=datatable>" & System.Web.HttpUtility.HtmlEncode(Convert.ToString(dr("IP"))) & "</td>")
            finalStr.Append("<td align=Left class=datatable>" & System.Web.HttpUtility.HtmlEncode(Convert.ToString(dr("Initial entry page"))) & "</td>")
            finalStr.Append("<td align=center class=datatable>" & dr("Visits") & "</td>")
            finalStr.Append("<td align=center class=datatable>" & dr("%") & "</td></tr>")
        Next
        finalStr.Append("</table>")

        generateTable = finalStr.ToString
    End Function

    ''' <summary>
    ''' Uses the same five columns as generateTable but adds no rows. The output is the title, the
    ''' chart and the header row, and the row loop below never runs.
    ''' </summary>
    Private Function generateNoDataTable(ByVal rptName As String, ByVal chartURL As String) As String
        Dim dr As DataRow
        Dim dc As DataColumn
        Dim ct, maxitem As Integer
        Dim dt As New DataTable
        ct = 0
        maxitem = CInt(lstRows.SelectedItem.Value)
        Dim finalStr As New System.Text.StringBuilder

        ' No expression is set on "%" here, because there are no rows to total.
        dt.Columns.Add("Rank", GetType(String))
        dt.Columns.Add("IP", GetType(String))
        dt.Columns.Add("Initial entry page", GetType(String))
        dt.Columns.Add("Visits", GetType(Integer))
        dt.Columns.Add("%", GetType(Integer))

        finalStr.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        finalStr.Append("<th class='datatable' align='middle' colspan='" & dt.Columns.Count & "'>" & rptName & "</th></tr><tr>")
        finalStr.Append("<tr><td align=center class='datatable' colspan='" & dt.Columns.Count & "'><img src='" & chartURL & "'></td></tr>")
        For Each dc In dt.Columns
            finalStr.Append("<td align=center Class='innerdatatable'><b>" & dc.ColumnName & "</b></td>")
        Next
        finalStr.Append("</tr>")
        For Each dr In dt.Rows
            finalStr.Append("<tr><td align=center class=datatable>" & dr("Rank") & "</td>")
            finalStr.Append("<td align=Left class=datatable>" & dr("IP") & "</td>")
            finalStr.Append("<td align=Left class=datatable>" & dr("Initial entry page") & "</td>")
            finalStr.Append("<td align=center class=datatable>" & dr("Visits") & "</td>")
            finalStr.Append("<td align=center class=datatable>" & dr("%") & "</td></tr>")
        Next
        finalStr.Append("</table>")

        generateNoDataTable = finalStr.ToString
    End Function

    ''' <summary>
    ''' Describes a single bar series with Rank on the x axis and Visits on the y axis, sized 600 by
    ''' 200. It returns whatever the renderer produces, which the tables use as the image source.
    ''' </summary>
    Private Function generateChart(ByVal entry As Boolean, ByVal tmpDT As DataTable) As String
        Dim rg As New ConfigReportGraph
        Dim rgs(0) As ConfigReportGraphItem
        rgs(0) = New ConfigReportGraphItem
        rg.graphItems = rgs
        rgs(0).graphItemName = "Bandwidth by Day"
        rgs(0).type = "Bar"
        rgs(0).xCordField = "Rank"
        rgs(0).xCordName = "Rank"
        rgs(0).yCordField = "Visits"
        rgs(0).yCordName = "Visits"
        rg.graphWidth = 600
        rg.graphHeight = 200
        rg.chartTemplate = "ChartTemplateDefault1Item.xml"
        Return ReportRenderer.generateDefaultChart(rg, tmpDT, False, -1, False)
    End Function

    ''' <summary>
    ''' Produces the at most ten rows the chart plots. When empty is True it gives ten placeholder
    ''' rows, ranked 1 to 10 with zero visits. Otherwise it takes the first ten result rows in their
    ''' sorted order.
    ''' </summary>
    Private Function buildGraphTable(ByVal dt As DataTable, Optional ByVal empty As Boolean = False) As DataTable
        Dim outDT As New DataTable("Default")
        Dim outDR As DataRow
        Dim ct As Integer = 0

        If empty Then
            outDT.Columns.Add("Rank", GetType(String))
            outDT.Columns.Add("IP", GetType(String))
            outDT.Columns.Add("Initial entry page", GetType(String))
            outDT.Columns.Add("Visits", GetType(Integer))
            outDT.Columns.Add("%", GetType(Integer))

            ct = 0
            ' Runs exactly ten times, for ct from 0 to 9.
            Do While ct <= 9
                outDR = outDT.NewRow
                outDR("Rank") = ct + 1
                outDR("IP") = "N/A"
                outDR("Initial entry page") = "N/A"
                outDR("Visits") = CInt(0)
                outDR("%") = CInt(0)
                outDT.Rows.Add(outDR)
                ct = ct + 1
            Loop
        Else
            outDT.Columns.Add("Rank", GetType(String))
            outDT.Columns.Add("IP", GetType(String))
            outDT.Columns.Add("Initial entry page", GetType(String))
            outDT.Columns.Add("Visits", GetType(Integer))
            ' Here the percentage is computed over only the copied rows, so it can differ from
            ' generateTable's value. If the eleventh row and beyond have visits, each chart row's
            ' share is larger than in the full table.
            outDT.Columns.Add("%", GetType(Integer), "Visits * 100 / SUM(Visits)")

            ct = 0
            Do While ct <= 9
                ' Skips positions past the end of the result. With four result rows only ranks 1
                ' to 4 are added.
                If dt.Rows.Count - 1 >= ct Then
                    outDR = outDT.NewRow
                    outDR("Rank") = ct + 1
                    outDR("IP") = dt.Rows(ct)("IP")
                    outDR("Initial entry page") = dt.Rows(ct)("URIStemText")
                    outDR("Visits") = dt.Rows(ct)("Visits")
                    outDT.Rows.Add(outDR)
                End If
                ct = ct + 1
            Loop
        End If
        Return outDT
    End Function

    ''' <summary>
    ''' A new month changes the date range, so the page list is reloaded for it.
    ''' </summary>
    Private Sub lstMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstMonth.SelectedIndexChanged
        Call loadPages()
    End Sub

    ''' <summary>
    ''' A new year changes the date range in the same way as a new month, so the page list is
    ''' reloaded.
    ''' </summary>
    Private Sub lstYear_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstYear.SelectedIndexChanged
        Call loadPages()
    End Sub

    ''' <summary>
    ''' Uses the current month, year, row count and page selections. Those lists keep their state
    ''' across the postback.
    ''' </summary>
    Private Sub btnGetReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetReport.Click
        Call generateReport()
    End Sub

End Class
End Namespace
