' Shows, for one image on the user's site, which IP addresses used the most bandwidth in a chosen
' month, as a ranked HTML table with a bar chart. Page_Load first checks the site's current
' action; only when it is empty or "paused" does a first request fill the month and year lists and
' then call loadPages, which needs both lists to have a selection. loadPages asks the site's
' statistics server for the month's images and fills lstFiles, and it runs again whenever the
' month or year changes. The report button calls generateReport, which queries per-IP bandwidth
' for the selected image, builds chart data with buildGraphTable, gets a chart URL from
' generateChart, and writes the HTML from generateTable or generateNoDataTable into
' lblResultsTable. Both queries are built by replacing #!NAME!# placeholders in a SQL template and
' are sent through ServiceCommunication.
Imports System
Imports System.Data
Imports System.Text
Imports System.Math
Imports System.Web.UI.WebControls
Imports RalveLia.Config
Imports EvbeDex.Common


Namespace SSWeb
''' <summary>
''' Title, TipText and ErrorText are inherited members that this page sets to drive its heading,
''' help tip and message area.
''' </summary>
Public Class frmIPBandwidthByImage
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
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
    ''' Runs on every request, including the postbacks raised by the list and button handlers below.
    ''' The menu is rebuilt each time, but the lists are filled only on the first request, so a
    ''' postback does not reset the user's selections.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Title = "IP Bandwidth By Image"
        TipText = "Interactive Reports provide you with a detailed set of information taken from your website's log files. " & _
            "This Interactive Report will take longer than normal to run, due to the intense nature of the query. " & _
            "Information is based on GMT, not your site's chosen time zone.  " & _
            "For details on this specific report, click [help]."

        Dim tmpErrorSiteActionType As String
        'Format the menu and turn off options that the user doesn't have access to
        MENU_Functions.BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)

        Dim reportStartDate As Date = Session("statsStartDate")
        Dim reportEndDate As Date = Session("statsEndDate")

        'Get the user's site settings as a property of the user
        Dim userSiteSettings As ConfigSiteSettings
        ' The site settings are looked up by the current user's site ID, and their CurrentAction
        ' decides whether the report may run at all.
        userSiteSettings = ConfigSiteSettings.GetOne([Global].CurrentUser.siteID)

        'Get the error type of the selected site
        tmpErrorSiteActionType = userSiteSettings.CurrentAction
        ' Only an empty action or "paused" (in any letter case, through ToLower) lets the page
        ' load. loadMonth and loadYears must run before loadPages, because loadPages reads
        ' SelectedItem from both lists.
        If tmpErrorSiteActionType = "" OrElse tmpErrorSiteActionType.ToLower() = "paused" Then
            'No error assigned to this site. Good. Pass
            If Not IsPostBack Then
                loadMonth()
                loadYears()
                loadPages()
            End If
        Else
            'There is an error assigned to this site, display error table instead of report.
            Select Case tmpErrorSiteActionType.ToLower()
                Case "moving"
                    ErrorText = "The site is currently being moved. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                Case "reimporting"
                    ErrorText = "Your site is currently re-importing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                Case "reprocessing"
                    ErrorText = "Your site is currently re-processing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                Case "reprocessing2"
                    ErrorText = "Your site is currently re-processing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                Case "disabled"
                    ErrorText = "Your site is currently disabled and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
            End Select
            ' An action with no matching Case still reaches this exit. The lists stay empty, and
            ' this method sets no message for it.
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Adds the current year and the three before it, newest first. A current year Y gives Y, Y-1,
    ''' Y-2, Y-3.
    ''' </summary>
    Private Sub loadYears()
        Dim startYear As Integer
        Dim i As Integer = 0
        With DateTime.Now
            Dim currYear As Integer = .Year
            startYear = currYear - 3
            For i = 0 To 3
                Dim tmpLi As New ListItem
                tmpLi.Text = currYear - i
                tmpLi.Value = currYear - i
                lstYear.Items.Add(tmpLi)
            Next

            Dim currSelectedIndex As Integer = 0
            ' Finds the first item whose value equals the current year and selects it. With only
            ' the four added items, that is index 0.
            For Each li As ListItem In lstYear.Items
                If CDbl(li.Value) = currYear Then
                    lstYear.SelectedIndex = currSelectedIndex
                    Exit Sub
                End If
                currSelectedIndex = currSelectedIndex + 1
            Next
        End With
    End Sub

    ''' <summary>
    ''' lstMonth's items are not created here, so their values must be month numbers 1 to 12 that
    ''' CDbl and the Integer conversion in loadPages can read. If none matches the current month,
    ''' the selection is left unchanged.
    ''' </summary>
    Private Sub loadMonth()
        With DateTime.Now
            Dim currMonth As Integer = .Month
            Dim currSelectedIndex As Integer = 0
            For Each li As ListItem In lstMonth.Items
                If CDbl(li.Value) = currMonth Then
                    lstMonth.SelectedIndex = currSelectedIndex
                    Exit Sub
                End If
                currSelectedIndex = currSelectedIndex + 1
            Next
        End With
    End Sub

    ''' <summary>
    ''' Turns the selected month and year into a whole-month range. Month 2 of a leap year gives day
    ''' 1 through day 29, because DaysInMonth supplies the last day. Both dates go through
    ''' DateTimeHelper.ToString and are wrapped in single quotes as SQL string literals.
    ''' </summary>
    Private Sub loadPages()
        Dim selMonth As Integer = lstMonth.SelectedItem.Value
        Dim selYear As Integer = lstYear.SelectedItem.Value
        Dim selDaysinMonth As Integer = DateTime.DaysInMonth(selYear, selMonth)

        Dim tmpStartDate As New DateTime(selYear, selMonth, 1)
        Dim strStartDate As String = DateTimeHelper.ToString(tmpStartDate)
        Dim tmpEndDate As New DateTime(selYear, selMonth, selDaysinMonth)
        Dim strEndDate As String = DateTimeHelper.ToString(tmpEndDate)
        Dim user As LoggedInUserInfo = [Global].CurrentUser
        Dim csu As ConfigUser = ConfigUser.GetOne(user.siteID, user.userName, user.isAdmin)

        ' Cleared first so that switching month or year replaces the list instead of appending to
        ' it.
        lstFiles.Items.Clear()

        Dim query As String = "Select URIStemText, Views, Visits From fTopImages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) Order By URIStemText"
        query = query.Replace("#!STARTDATE!#", "'" & strStartDate & "'")
        query = query.Replace("#!ENDDATE!#", "'" & strEndDate & "'")
        query = query.Replace("#!SITEID!#", [Global].CurrentUser.siteID)
        ' The fourth argument of fTopImages is passed as 0.
        query = query.Replace("#!SELECTNUM!#", 0)

        Dim tmpSite As ConfigSite = ConfigSite.GetOne([Global].CurrentUser.siteID)
        Try
            ' QueryTimeout is multiplied by 60 * 1000 before being passed, so a setting of 5 is
            ' sent as 300000.
            Dim dt As DataTable = ServiceCommunication.ExecuteQuery(tmpSite.GetServer().IP, query, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
            ' Select with an empty filter returns every row, sorted here by URIStemText.
            For Each tmpRow As DataRow In dt.Select("", "URIStemText")
                Dim li As New ListItem
                li.Text = tmpRow("URIStemText")
                ' Display text longer than 80 characters keeps its first 38 and last 38 characters
                ' around "...", giving 79 characters. A 100-character path shows characters 0 to
                ' 37, "...", then 62 to 99. Value keeps the full path, because generateReport
                ' sends it as the image name.
                If li.Text.Length > 80 Then
                    li.Text = li.Text.Substring(0, 38) & "..." & li.Text.Substring(li.Text.Length - 38, 38)
                End If
                li.Value = tmpRow("URIStemText")
                lstFiles.Items.Add(li)
            Next

            ' With no images, the list and the report button are hidden, so a report cannot be
            ' requested for an empty month.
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
            ErrorText = "No data to display. Please select another Month / Year combination."
            ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
        End Try

    End Sub

    ''' <summary>
    ''' Reloads the image list for the new month, which also discards the previous image selection.
    ''' </summary>
    Private Sub lstMonth_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstMonth.SelectedIndexChanged
        loadPages()
    End Sub

    ''' <summary>
    ''' Reloads the image list for the new year, in the same way as a month change.
    ''' </summary>
    Private Sub lstYear_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstYear.SelectedIndexChanged
        loadPages()
    End Sub

    Private Sub btnGetReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetReport.Click
        generateReport()
    End Sub

    ''' <summary>
    ''' Uses the same month range as loadPages, so the report covers the same dates that produced
    ''' the image list. The button is visible only when lstFiles has items.
    ''' </summary>
    Private Sub generateReport()

        Dim selMonth As Integer = lstMonth.SelectedItem.Value
        Dim selYear As Integer = lstYear.SelectedItem.Value
        Dim selDaysinMonth As Integer = DateTime.DaysInMonth(selYear, selMonth)

        Dim tmpStartDate As New DateTime(selYear, selMonth, 1)
        Dim strStartDate As String = DateTimeHelper.ToString(tmpStartDate)
        Dim tmpEndDate As New DateTime(selYear, selMonth, selDaysinMonth)
        Dim strEndDate As String = DateTimeHelper.ToString(tmpEndDate)
        Dim user As LoggedInUserInfo = [Global].CurrentUser
        Dim csu As ConfigUser = ConfigUser.GetOne(user.siteID, user.userName, user.isAdmin)

        Dim strSQL As String = ""

        ' The template orders rows by Bandwidth and then TotalBandwidth, both descending.
        ' generateTable and buildGraphTable rely on this order for their ranks.
        strSQL = "select * from ftopipbandwidthbypage(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#, #!PAGE!#) Order by Bandwidth desc, TotalBandwidth desc"
        Dim dt As DataTable
        Dim dv As New DataView
        Dim dtChart As New DataView

        Dim counter As Integer = 0

        Dim sb As New System.Text.StringBuilder
        Dim tmpSite As ConfigSite = ConfigSite.GetOne([Global].CurrentUser.siteID)
        Dim rptContent As String

        strSQL = Replace(strSQL, "#!SITEID!#", [Global].CurrentUser.siteID)
        strSQL = Replace(strSQL, "#!STARTDATE!#", "'" & strStartDate & "'")
        strSQL = Replace(strSQL, "#!ENDDATE!#", "'" & strEndDate & "'")
        ' lstRows supplies the row count. CInt requires its value to be numeric, or the conversion
        ' throws before the query is sent.
        strSQL = Replace(strSQL, "#!SELECTNUM!#", CInt(lstRows.SelectedItem.Value).ToString())
        ' Single quotes in the image path are doubled so the path stays inside one SQL string
        ' literal. O'x.gif is sent as 'O''x.gif'.
        strSQL = Replace(strSQL, "#!PAGE!#", "'" & Replace(lstFiles.SelectedItem.Value, "'", "''") & "'")

        Try
            dt = ServiceCommunication.ExecuteQuery(tmpSite.GetServer().IP, strSQL, SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000)
            Dim dtImage As DataTable

            ' With zero rows, the chart still gets ten placeholder bars, and the table shows only
            ' its title, chart and column headers.
            If dt.Rows.Count = 0 Then
                dtImage = buildGraphTable(dt, True)
                rptContent = generateNoDataTable(Title, generateChart(True, dtImage))
            Else
                dtImage = buildGraphTable(dt)
                rptContent = generateTable(dt, Title, generateChart(True, dtImage))
            End If

            ' The report HTML is wrapped in a one-cell outer table before being placed in the
            ' label.
            sb.Append("<Table>")

            sb.Append("<tr><td>" & rptContent & "</td></tr></table>")

            lblResultsTable.Text = sb.ToString
            sb.Length = 0

        Catch ex As Exception
            lblResultsTable.Text = ""
            ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
        End Try

    End Sub

    ''' <summary>
    ''' Rank is the row position in dt, so it follows the query's descending bandwidth order. "%"
    ''' and "% Total" are expression columns that the DataTable recomputes over all added rows.
    ''' Bandwidths of 30, 20 and 10 give 50.0, 33.3 and 16.7, shown with N1 to one decimal.
    ''' </summary>
    Private Function generateTable(ByVal dt As DataTable, ByVal rptName As String, ByVal chartURL As String) As String
        Dim sb As New StringBuilder
        Dim tmpDT As DataTable = New DataTable("Default")
        Dim oDataColumn As DataColumn
        Dim newRow As DataRow
        Dim row As DataRow
        Dim i As Integer = 0

        tmpDT.Columns.Add("Rank", GetType(String))
        tmpDT.Columns.Add("IP", GetType(String))
        tmpDT.Columns.Add("Bandwidth", GetType(Double))
        tmpDT.Columns.Add("%", GetType(Double), "Bandwidth * 100 / SUM(Bandwidth)")
        tmpDT.Columns.Add("Total Bandwidth", GetType(Double))
        tmpDT.Columns.Add("% Total", GetType(Double), "[Total Bandwidth] * 100 / SUM([Total Bandwidth])")

        For Each row In dt.Rows
            newRow = tmpDT.NewRow()
            newRow("Rank") = i + 1
            newRow("IP") = row("IP")
            newRow("Bandwidth") = row("Bandwidth")
            newRow("Total Bandwidth") = row("TotalBandwidth")
            tmpDT.Rows.Add(newRow)
            i = i + 1
        Next

        sb.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        ' Both colspans use the column count, six, so the title and the chart image span every
        ' column.
        sb.Append("<th class='datatable' align='middle' colspan='" & tmpDT.Columns.Count & "'>" & rptName & "</th></tr><tr>")
        sb.Append("<tr><td align=center class='datatable' colspan='" & tmpDT.Columns.Count & "'><img src='" & chartURL & "'></td></tr>")

        For Each oDataColumn In tmpDT.Columns
            If oDataColumn.ColumnName = "IP" Then
                sb.Append("<td align=left Class='innerdatatable'><b>" & oDataColumn.ColumnName & "</b></td>")
            Else
                sb.Append("<td align=center Class='innerdatatable'><b>" & oDataColumn.ColumnName & "</b></td>")
            End If
        Next

        sb.Append("</tr>")

        For Each newRow In tmpDT.Rows
            sb.Append("<tr><td align=center class=datatable>" & newRow("Rank") & "</td>")
            sb.Append("<td align=Left class=datatable>" & newRow("IP") & "</td>")
            sb.Append("<td align=center class=datatable>" & newRow("Bandwidth") & "</td>")
            sb.Append("<td align=center class=datatable>" & String.Format("{0:N1}", newRow("%")) & "</td>")
            sb.Append("<td align=center class=datatable>" & newRow("Total Bandwidth") & "</td>")
            sb.Append("<td align=center class=datatable>" & String.Format("{0:N1}", newRow("% Total")) & "</td></tr>")
        Next
        sb.Append("</table>")

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Has the same six columns as generateTable but no expressions and no rows, so the row loop
    ''' below never runs. The output holds only the title, the chart and the header cells.
    ''' </summary>
    Private Function generateNoDataTable(ByVal rptName As String, ByVal chartURL As String) As String
        Dim tmpDT As New DataTable
        Dim oDataColumn As DataColumn
        Dim newRow As DataRow
        Dim i As Integer = 0
        Dim num As Integer = CInt(lstRows.SelectedItem.Value)

        Dim sb As New StringBuilder
        tmpDT.Columns.Add("Rank", GetType(String))
        tmpDT.Columns.Add("IP", GetType(String))
        tmpDT.Columns.Add("Bandwidth", GetType(Double))
        tmpDT.Columns.Add("%", GetType(Double))
        tmpDT.Columns.Add("Total Bandwidth", GetType(Double))
        tmpDT.Columns.Add("% Total", GetType(Double))

        sb.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        sb.Append("<th class='datatable' align='middle' colspan='" & tmpDT.Columns.Count & "'>" & rptName & "</th></tr><tr>")
        sb.Append("<tr><td align=center class='datatable' colspan='" & tmpDT.Columns.Count & "'><img src='" & chartURL & "'></td></tr>")

        For Each oDataColumn In tmpDT.Columns
            If oDataColumn.ColumnName = "IP" Then
                sb.Append("<td align=left Class='innerdatatable'><b>" & oDataColumn.ColumnName & "</b></td>")
            Else
                sb.Append("<td align=center Class='innerdatatable'><b>" & oDataColumn.ColumnName & "</b></td>")
            End If
        Next

        sb.Append("</tr>")

        For Each newRow In tmpDT.Rows
            sb.Append("<tr><td align=center class=datatable>" & newRow("Rank") & "</td>")
            sb.Append("<td align=Left class=datatable>" & newRow("IP") & "</td>")
            sb.Append("<td align=center class=datatable>" & newRow("Bandwidth") & "</td>")
            sb.Append("<td align=center class=datatable>" & String.Format("{0:N1}", newRow("%")) & "</td>")
            sb.Append("<td align=center class=datatable>" & newRow("Total Bandwidth") & "</td>")
            sb.Append("<td align=center class=datatable>" & String.Format("{0:N1}", newRow("% Total")) & "</td></tr>")
        Next
        sb.Append("</table>")

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Builds one bar series that plots Rank on the x axis against Bandwidth on the y axis. Its
    ''' 600-pixel width matches the width of the report table.
    ''' </summary>
    Private Function generateChart(ByVal entry As Boolean, ByVal tmpDT As DataTable) As String
        Dim chartSettings As New ConfigReportGraph
        Dim graphItems(0) As ConfigReportGraphItem
        graphItems(0) = New ConfigReportGraphItem
        chartSettings.graphItems = graphItems
        graphItems(0).graphItemName = "Bandwidth by Day"
        graphItems(0).type = "Bar"
        graphItems(0).xCordField = "Rank"
        graphItems(0).xCordName = "Rank"
        graphItems(0).yCordField = "Bandwidth"
        graphItems(0).yCordName = "Bandwidth"
        chartSettings.graphWidth = 600
        chartSettings.graphHeight = 200
        chartSettings.chartTemplate = "ChartTemplateDefault1Item.xml"

        Return ReportRenderer.generateDefaultChart(chartSettings, tmpDT, False, -1, False)
    End Function

    ''' <summary>
    ''' In normal mode, copies at most the first ten rows of dt (indexes 0 to 9), the top ten by
    ''' bandwidth. Fewer rows are added when dt is shorter, because of the bound check. Empty mode
    ''' always returns exactly ten rows ranked 1 to 10.
    ''' </summary>
    Private Function buildGraphTable(ByVal dt As DataTable, Optional ByVal empty As Boolean = False) As DataTable
        Dim tmpDT As New DataTable("Default")
        Dim newRow As DataRow
        Dim row As Integer = 0
        If empty Then
            tmpDT.Columns.Add("Rank", GetType(String))
            tmpDT.Columns.Add("IP", GetType(String))
            tmpDT.Columns.Add("Bandwidth", GetType(Double))
            ' Here "%" is a plain column because the loop assigns it 0, and an expression column
            ' is read-only and would reject that assignment.
            tmpDT.Columns.Add("%", GetType(Double))
            row = 0
            Do While row <= 9
                newRow = tmpDT.NewRow()
                newRow("Rank") = row + 1
                newRow("IP") = "N/A"
                newRow("Bandwidth") = 0
                newRow("%") = 0
                tmpDT.Rows.Add(newRow)
                row = row + 1
            Loop
            Return tmpDT
        End If

        tmpDT.Columns.Add("Rank", GetType(String))
        tmpDT.Columns.Add("IP", GetType(String))
        tmpDT.Columns.Add("Bandwidth", GetType(Double))
        ' In normal mode, "%" is computed from the rows actually copied. It is a share of the
        ' top-ten total, not of every row in dt.
        tmpDT.Columns.Add("%", GetType(Double), "Bandwidth * 100 / SUM(Bandwidth)")
        row = 0
        Do While row <= 9
            If dt.Rows.Count - 1 >= row Then
                newRow = tmpDT.NewRow()
                newRow("Rank") = row + 1
                newRow("IP") = dt.Rows(row)("IP")
                newRow("Bandwidth") = String.Format("{0:N1}", dt.Rows(row)("Bandwidth"))
                tmpDT.Rows.Add(newRow)
            End If
            row = row + 1
        Loop
        Return tmpDT
    End Function
End Class
End Namespace
