' Serves a report page that, for a chosen month and year, lists the files found in the site's
' statistics and then shows the top referrers for one selected file as a bar chart and a ranked
' table. Page_Load first checks the site's current action and stops with a message while the site
' is busy. Otherwise, on the first request, it fills the month, year and file lists in that order,
' because loadPages reads the selected month and year. Changing the month or year rebuilds the
' file list. The report button runs generateReport, which queries the statistics server, cuts the
' rows down to a chart table and writes the HTML into lblResultsTable.
Option Strict On
Option Explicit On
Imports System.Data
Imports System.Web.UI.WebControls
Imports RalveLia.Config
Imports EvbeDex.Common
Imports EvbeDex.WebControls

Namespace SSWeb
Partial Public Class frmReferralByFile
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Runs on every request, postbacks included, and checks the site status before any list is
    ''' loaded, so a busy site never reaches the statistics query from this method.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Title = "Initial Referrals By File"
        TipText = "Interactive Reports provide you with a detailed set of information taken from your website's log files. The time required to cross reference the requested data could significantly affect the time it takes for the report to display. Information is based on GMT, not your site's chosen time zone.  For details on this specific report, click [help]."
        'builds and displays the menu 
        MENU_Functions.BuildDynamicMenu(Me.WinXpMenu, Me, Me.lblAltMenu)
        'Checks the first time page is entered to make sure we should be showing this page 
        Dim enteredDt As System.DateTime = CType(Me.Session("statsStartDate"), System.DateTime)
        Dim statsEndDate As System.DateTime = CType(Me.Session("statsEndDate"), System.DateTime)
        Dim configSite As ConfigSiteSettings
        Dim currentAction As String
        'gets the users current action to determine if we can show this page
        configSite = ConfigSiteSettings.GetOne(CInt([Global].CurrentUser.siteID))
        'if config action has any value then checks whether data is available
        If Not configSite.CurrentAction = "" AndAlso Not configSite.CurrentAction.ToLower = "paused" Then
            currentAction = configSite.CurrentAction.ToLower
            Select Case currentAction
                Case "moving"
                    Me.ErrorText = "The site is currently being moved. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                    Exit Sub
                Case "reimporting"
                    Me.ErrorText = "Your site is currently re-importing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                    Exit Sub
                Case "reprocessing"
                    Me.ErrorText = "Your site is currently re-processing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                    Exit Sub
                ' reprocessing2 shows the same message as reprocessing.
                Case "reprocessing2"
                    Me.ErrorText = "Your site is currently re-processing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                    Exit Sub
                Case "disabled"
                    Me.ErrorText = "Your site is currently disabled and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                    Exit Sub
            End Select
        Else
            'Okay, we don't have moving data so lets show the page default
            If Not IsPostBack Then
                ' Month and year must be selected before loadPages runs, since it reads the
                ' SelectedItem of both lstMonth and lstYear.
                loadMonth()
                loadYears()
                loadPages()

            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the current year and the three before it, newest first, with text and value equal, so
    ''' for a current year Y the items are Y, Y-1, Y-2, Y-3; it then selects Y.
    ''' </summary>
    Private Sub loadYears()
        Dim curYear As Integer = DateTime.Now.Year
        Dim fYear As Integer = curYear - 3
        Dim cntr As Integer = 0
        Dim tmpItem As ListItem
        For cntr = 0 To 3
            tmpItem = New ListItem
            tmpItem.Text = CStr(curYear - cntr)
            tmpItem.Value = CStr(curYear - cntr)
            Me.lstYear.Items.Add(tmpItem)
        Next
        ' The second pass finds the current year's index, which is 0 when the list started empty
        ' because that year was added first.
        cntr = 0
        For Each tmpItem In Me.lstYear.Items
            If CDbl(tmpItem.Value) = curYear Then
                Me.lstYear.SelectedIndex = cntr
                Exit For
            End If
            cntr = cntr + 1
        Next
    End Sub
    ''' <summary>
    ''' Selects the month item whose value equals the current month number (1 to 12). It adds no
    ''' items, so lstMonth must already hold items with numeric values; if none matches, the
    ''' selection is unchanged, and a non-numeric value makes CDbl throw.
    ''' </summary>
    Private Sub loadMonth()
        Dim cntr, curMonth As Integer
        Dim tmpItem As ListItem
        curMonth = DateTime.Now.Month
        cntr = 0
        For Each tmpItem In Me.lstMonth.Items
            If CDbl(tmpItem.Value) = curMonth Then
                Me.lstMonth.SelectedIndex = cntr
                Exit For
            End If
            cntr = cntr + 1
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds lstFiles from the files the statistics server reports for the whole selected month,
    ''' from day 1 to the last day given by DaysInMonth, for example 29 for February in a leap year.
    ''' Both selections must exist, or SelectedItem is Nothing and this fails before the Try.
    ''' </summary>
    Private Sub loadPages()
        'Load the page selection list based on the current month and year
        'Get current dates based on the month and year selected
        Dim selMonth As Integer = CInt(Me.lstMonth.SelectedItem.Value)
        Dim selYear As Integer = CInt(Me.lstYear.SelectedItem.Value)
        Dim numDays As Integer = System.DateTime.DaysInMonth(selYear, selMonth)
        Dim startDate As String = DateTimeHelper.ToString(New DateTime(selYear, selMonth, 1))
        Dim endDate As String = DateTimeHelper.ToString(New DateTime(selYear, selMonth, numDays))

        'Get current user and current selected site to build the page select list
        Dim currentUser As LoggedInUserInfo = [Global].CurrentUser
        Dim tmpUser As ConfigUser = ConfigUser.GetOne(CInt(currentUser.siteID), currentUser.userName, currentUser.isAdmin)

        'Initialize the list
        Me.lstFiles.Items.Clear()

        ' Placeholders are replaced by plain text substitution: dates are wrapped in single quotes
        ' and the site id is inserted as given.
        Dim sqlString As String = "Select URIStemText,Views,Visits From fTopFiles(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) Order by URIStemText"
        sqlString = sqlString.Replace("#!STARTDATE!#", "'" & startDate & "'")
        sqlString = sqlString.Replace("#!ENDDATE!#", "'" & endDate & "'")
        sqlString = sqlString.Replace("#!SITEID!#", [Global].CurrentUser.siteID)
        ' SELECTNUM is always 0 here, while generateReport passes the chosen row count.
        sqlString = sqlString.Replace("#!SELECTNUM!#", CStr(0))
        'Get the site config information to see if any details (logfiles, filters, etc.. have changed
        Dim curSiteSettings As ConfigSite = ConfigSite.GetOne(CInt([Global].CurrentUser.siteID))

        Try
            ' QueryTimeout is multiplied by 60 and then by 1000, so a setting of 5 passes 300000
            ' as the timeout argument.
            Dim Results As System.Data.DataTable = ServiceCommunication.ExecuteQuery(curSiteSettings.GetServer().IP, sqlString, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
            ' Rows are sorted again locally by URIStemText, with an empty filter so every row is
            ' kept.
            For Each tmpRow As System.Data.DataRow In Results.Select("", "URIStemText")
                Dim tmpItem As ListItem = New ListItem
                tmpItem.Text = CStr(tmpRow.Item("URIStemText"))
                ' Display text longer than 80 characters keeps its first and last 38 characters
                ' around an ellipsis, so a 100-character path shows as 38 + 3 + 38 = 79
                ' characters, while one of exactly 80 is left whole.
                If tmpItem.Text.Length > 80 Then
                    tmpItem.Text = tmpItem.Text.Substring(0, 38) + "..." + tmpItem.Text.Substring(tmpItem.Text.Length - 38, 38)
                End If
                ' The value keeps the full path, which generateReport sends as the PAGE parameter.
                tmpItem.Value = CStr(tmpRow.Item("URIStemText"))
                Me.lstFiles.Items.Add(tmpItem)
            Next
            ' With no files, the list and the button are hidden so no report can be requested for
            ' an empty month.
            If Me.lstFiles.Items.Count < 1 Then
                Me.lstFiles.Visible = False
                Me.btnGetReport.Visible = False
                Me.ErrorText = "No data to display. Please select another Month / Year combination."
            Else
                Me.lstFiles.Visible = True
                Me.btnGetReport.Visible = True
                Me.ErrorText = ""
            End If
        Catch ex As System.Exception
            Me.lstFiles.Visible = False
            Me.btnGetReport.Visible = False
            Me.ErrorText = "No data to display. Please select another Month / Year combination."
            Me.ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
        End Try


    End Sub

    ''' <summary>
    ''' Queries the top referrers of the selected file for the selected month and year, builds the
    ''' chart and table HTML and places it in lblResultsTable. It needs a selected item in lstMonth,
    ''' lstYear, lstRows and lstFiles; btnGetReport is hidden whenever lstFiles is empty.
    ''' </summary>
    Private Sub generateReport()
        Dim defaultView As System.Data.DataView
        Dim resultsView As System.Data.DataView
        Dim curRowNum As Integer
        'gets month representation number 1=JAN 12=DEC
        Dim selMonth As Integer = CInt(Me.lstMonth.SelectedItem.Value)
        Dim selYear As Integer = CInt(Me.lstYear.SelectedItem.Value)
        Dim numDays As Integer = DateTime.DaysInMonth(selYear, selMonth)
        Dim startDate As String = DateTimeHelper.ToString(New DateTime(selYear, selMonth, 1))
        Dim endDate As String = DateTimeHelper.ToString(New DateTime(selYear, selMonth, numDays))
        Dim selectControl As String
        Dim curUser As LoggedInUserInfo
        Dim tmpUser As ConfigUser
        'gets the current user

        curUser = [Global].CurrentUser
        tmpUser = ConfigUser.GetOne(CInt(curUser.siteID), curUser.userName, curUser.isAdmin)
        'Get the site config information to see if any details (logfiles, filters, etc.. have changed
        Dim curSiteSettings As ConfigSite


        selectControl = "select * from fTopReferrersByPage(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#, #!PAGE!#) Order by Visits desc"
        defaultView = New System.Data.DataView
        resultsView = New System.Data.DataView
        curRowNum = 0
        Dim templateHTML As System.Text.StringBuilder = New System.Text.StringBuilder

        curSiteSettings = ConfigSite.GetOne(CInt([Global].CurrentUser.siteID))
        selectControl = Replace(selectControl, "#!SITEID!#", [Global].CurrentUser.siteID)
        selectControl = Replace(selectControl, "#!STARTDATE!#", "'" & startDate & "'")
        selectControl = Replace(selectControl, "#!ENDDATE!#", "'" & endDate & "'")
        ' Val turns the row-count value into a number, giving 0 for text that does not start with
        ' digits, and the number is written back as text.
        selectControl = Replace(selectControl, "#!SELECTNUM!#", CStr(Val(Me.lstRows.SelectedItem.Value)))
        ' Single quotes in the file path are doubled before the path is quoted, so a path a'b is
        ' sent as 'a''b'.
        selectControl = Replace(selectControl, "#!PAGE!#", "'" & Replace(Me.lstFiles.SelectedItem.Value, "'", "''") & "'")

        Dim curInstance As System.Data.DataTable
        Dim rptName As String
        Dim tmpDT As System.Data.DataTable

        Try
            curInstance = ServiceCommunication.ExecuteQuery(curSiteSettings.GetServer().IP, selectControl, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
            ' With no rows, the chart gets ten zero-visit placeholder rows and the table gets only
            ' headers. Otherwise the chart uses at most the first ten rows, while the table lists
            ' every returned row.
            If curInstance.Rows.Count = 0 Then
                tmpDT = buildGraphTable(curInstance, True)
                rptName = generateNoDataTable(Title, generateChart(True, tmpDT))
            Else
                tmpDT = buildGraphTable(curInstance, False)
                rptName = generateTable(curInstance, Title, generateChart(True, tmpDT))
            End If
            templateHTML.Append("<Table align='center'>")
            templateHTML.Append("<tr><td>" & rptName & "</td></tr></table>")
            Me.lblResultsTable.Text = templateHTML.ToString()
            templateHTML.Length = 0
        Catch ex As Exception
            Me.lblResultsTable.Text = ""
            Me.ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
        End Try


    End Sub
    ''' <summary>
    ''' Copies each result row's Referrer and Visits into a new table with a 1-based Rank and a
    ''' computed % column. It then writes the title row, the chart image row, a header row and one
    ''' row per referrer. Rows keep the order of dt, which the query sorts by Visits descending, so
    ''' Rank 1 is the most visited referrer.
    ''' </summary>
    Private Function generateTable(ByVal dt As System.Data.DataTable, ByVal rptName As String, ByVal chartURL As String) As String
        'builds the table data from the results and wraps it in the table tag.
        Dim row As System.Data.DataRow
        Dim col As System.Data.DataColumn
        Dim tmpDataString As New System.Text.StringBuilder
        Dim tmpDT As New DataTable("Default")
        Dim tmpColItem As DataColumn = New DataColumn
        Dim tmpRow As DataRow
        Dim cntr, maxChar As Integer
        cntr = 0
        tmpDT.Columns.Add("Rank", GetType(String))
        tmpDT.Columns.Add("Referrer", GetType(String))
        tmpDT.Columns.Add("Visits", GetType(Integer))
        ' % is a DataColumn expression computed over all rows: with visits of 25 and 75 it gives
        ' 25 and 75. The result is stored in an Integer column, so fractional shares lose their
        ' decimals.
        tmpDT.Columns.Add("%", GetType(Integer), "Visits * 100 / SUM(Visits)")
        For Each row In dt.Rows
            tmpRow = tmpDT.NewRow()
            tmpRow.Item("Rank") = cntr + 1
            tmpRow.Item("Referrer") = row.Item("Referrer")
            tmpRow.Item("Visits") = row.Item("Visits")
            tmpDT.Rows.Add(tmpRow)
            cntr = cntr + 1
        Next
        tmpDataString.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        tmpDataString.Append("<th class='datatable' align='middle' colspan='" & CStr(tmpDT.Columns.Count) & "'>" & rptName & "</th></tr><tr>")
        ' chartURL is the string returned by generateChart and is used directly as the image
        ' source.
        tmpDataString.Append("<tr><td align=center class='datatable' colspan='" & CStr(tmpDT.Columns.Count) & "'><img src='" & chartURL & "'></td></tr>")
        For Each col In tmpDT.Columns
            ' The Referrer header is left-aligned to match its left-aligned data cells; the other
            ' headers are centred.
            If col.ColumnName = "Referrer" Then
                tmpDataString.Append("<td align=left Class='innerdatatable'><b>" & col.ColumnName & "</b></td>")
            Else
                tmpDataString.Append("<td align=center Class='innerdatatable'><b>" & col.ColumnName & "</b></td>")
            End If
        Next
        tmpDataString.Append("</tr>")
        ' 91 is the length passed to Gen_Functions.splitString for each referrer.
        maxChar = 91
        For Each row In tmpDT.Rows
            tmpDataString.Append("<tr><td align=center class=datatable>" & row("Rank").ToString & "</td>")
            ' The referrer is URL-decoded first and then HTML-encoded, so encoded sequences
            ' display as characters and any markup in them shows as text.
            tmpDataString.Append("<td align=Left class=datatable>" & Gen_Functions.splitString(System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.UrlDecode(CStr(row("Referrer")))), maxChar) & "</td>")
            tmpDataString.Append("<td align=center class=datatable>" & row("Visits").ToString & "</td>")
            tmpDataString.Append("<td align=center class=datatable>" & row("%").ToString & "</td></tr>")
        Next
        tmpDataString.Append("</table>")
        Return tmpDataString.ToString()
    End Function
    ''' <summary>
    ''' Writes the same title, chart and header rows as generateTable for the same four columns.
    ''' tmpDT is never given rows, so the row loop below emits nothing and the table ends after the
    ''' header.
    ''' </summary>
    Private Function generateNoDataTable(ByVal rptName As String, ByVal chartURL As String) As String
        'builds the table data used when no data is returned from the call wraps it in the table tags
        Dim tmpColItem As DataColumn
        Dim tmpRow As DataRow
        Dim rowCount, cntr As Integer
        Dim tmpDT As New System.Data.DataTable
        cntr = 0
        ' CInt here throws for a non-numeric row-count value, unlike the Val used in
        ' generateReport.
        rowCount = CInt(Me.lstRows.SelectedItem.Value)
        Dim tmpDataString As New System.Text.StringBuilder
        tmpDT.Columns.Add("Rank", GetType(String))
        tmpDT.Columns.Add("Referrer", GetType(String))
        tmpDT.Columns.Add("Visits", GetType(Integer))
        tmpDT.Columns.Add("%", GetType(Integer))
        tmpDataString.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        tmpDataString.Append("<th class='datatable' align='middle' colspan='" & CStr(tmpDT.Columns.Count) & "'>" & rptName & "</th></tr><tr>")
        tmpDataString.Append("<tr><td align=center class='datatable' colspan='" & CStr(tmpDT.Columns.Count) & "'><img src='" & chartURL & "'></td></tr>")
        For Each tmpColItem In tmpDT.Columns
            tmpDataString.Append("<td align=center Class='innerdatatable'><b>" & tmpColItem.ColumnName & "</b></td>")
        Next
        tmpDataString.Append("</tr>")
        For Each tmpRow In tmpDT.Rows
            tmpDataString.Append("<tr><td align=center class=datatable>" & tmpRow.Item("Rank").ToString & "</td>")
            tmpDataString.Append("<td align=Left class=datatable>" & tmpRow.Item("Referrer").ToString & "</td>")
            tmpDataString.Append("<td align=center class=datatable>" & tmpRow.Item("Visits").ToString & "</td>")
            tmpDataString.Append("<td align=center class=datatable>" & tmpRow.Item("%").ToString & "</td></tr>")

        Next
        tmpDataString.Append("</table>")
        Return tmpDataString.ToString()
    End Function
    ''' <summary>
    ''' Describes one bar series with Rank on the x axis and Visits on the y axis, 600 by 200
    ''' pixels, using the named chart template, and lets ReportRenderer.generateDefaultChart draw it
    ''' from tmpDT. Both table builders use the returned string as an image URL, so tmpDT must have
    ''' Rank and Visits columns, which buildGraphTable provides.
    ''' </summary>
    Private Function generateChart(ByVal entry As Boolean, ByVal tmpDT As System.Data.DataTable) As String
        'create the chart object and generate the chart
        Dim tmpRptInfo As New RalveLia.Config.ConfigReportGraph
        Dim graphItemInfo(0) As RalveLia.Config.ConfigReportGraphItem
        graphItemInfo(0) = New RalveLia.Config.ConfigReportGraphItem

        ' The array is attached before its element is configured; this works because tmpRptInfo
        ' holds the same array, so later changes to its element are visible through it.
        tmpRptInfo.graphItems = graphItemInfo
        'graphing object
        graphItemInfo(0).graphItemName = "Bandwidth by Day"
        graphItemInfo(0).type = "Bar"
        graphItemInfo(0).xCordField = "Rank"
        graphItemInfo(0).xCordName = "Rank"
        graphItemInfo(0).yCordField = "Visits"
        graphItemInfo(0).yCordName = "Visits"
        tmpRptInfo.graphWidth = 600
        tmpRptInfo.graphHeight = 200
        tmpRptInfo.chartTemplate = "ChartTemplateDefault1Item.xml"

        Return ReportRenderer.generateDefaultChart(tmpRptInfo, tmpDT, False, -1, False)

    End Function
    ''' <summary>
    ''' Produces the rows the chart shows, ten at most. When empty is True it ignores dt and returns
    ''' ten placeholder rows ranked 1 to 10, with Referrer N/A and zero visits. Otherwise it copies
    ''' the first rows of dt, so a result of 4 rows gives 4 chart rows and one of 25 gives 10.
    ''' </summary>
    Private Function buildGraphTable(ByVal dt As System.Data.DataTable, Optional ByVal empty As Boolean = False) As System.Data.DataTable
        'builds a table to pass to the chart builder

        Dim tmpDT As New DataTable("Default")
        Dim tmpRow As DataRow
        Dim cntr As Integer
        cntr = 0
        If empty = True Then
            tmpDT.Columns.Add("Rank", GetType(String))
            tmpDT.Columns.Add("Referrer", GetType(String))
            tmpDT.Columns.Add("Visits", GetType(Integer))
            tmpDT.Columns.Add("%", GetType(Integer))
            For cntr = 0 To 9
                tmpRow = tmpDT.NewRow()
                tmpRow.Item("Rank") = cntr + 1
                tmpRow.Item("Referrer") = "N/A"
                tmpRow.Item("Visits") = 0
                tmpRow.Item("%") = 0
                tmpDT.Rows.Add(tmpRow)
            Next
            Return tmpDT
        End If
        tmpDT.Columns.Add("Rank", GetType(String))
        tmpDT.Columns.Add("Referrer", GetType(String))
        tmpDT.Columns.Add("Visits", GetType(Integer))
        ' % here is computed only from the copied rows, so in the chart table it is a share of the
        ' top ten rather than of all returned rows.
        tmpDT.Columns.Add("%", GetType(Integer), "Visits * 100 / SUM(Visits)")
        For cntr = 0 To 9
            ' Indexes past the end of dt are skipped rather than read.
            If dt.Rows.Count - 1 >= cntr Then
                tmpRow = tmpDT.NewRow()
                tmpRow.Item("Rank") = cntr + 1
                tmpRow.Item("Referrer") = dt.Rows.Item(cntr).Item("Referrer")
                tmpRow.Item("Visits") = dt.Rows.Item(cntr).Item("Visits")
                tmpDT.Rows.Add(tmpRow)
            End If
        Next
        Return tmpDT
    End Function

    Private Sub btnGetReport_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)


    End Sub

    ''' <summary>
    ''' Changing the month rebuilds the file list from the query for the new period.
    ''' </summary>
    Private Sub lstMonth_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstMonth.SelectedIndexChanged
        loadPages()
    End Sub

    ''' <summary>
    ''' Changing the year rebuilds the file list in the same way.
    ''' </summary>
    Private Sub lstYear_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstYear.SelectedIndexChanged
        loadPages()
    End Sub

    ''' <summary>
    ''' Runs the report for the currently selected file, month, year and row count.
    ''' </summary>
    Private Sub btnGetReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGetReport.Click
        generateReport()
    End Sub


End Class
End Namespace
