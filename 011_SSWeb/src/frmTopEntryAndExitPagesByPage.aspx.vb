Imports System
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text
Imports SSWeb.ReportRenderer
Imports SSWeb.ServiceCommunication
Imports SSWeb.Utility
Imports RalveLia.Config
Imports EvbeDex.Common
Namespace SSWeb
''' <summary>
''' Report page showing the top entry pages and top exit pages for visits to one chosen page, for a
''' chosen month and year, as a table and bar chart each.
''' </summary>
Public Class frmTopEntryAndExitPagesByPage
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents lstMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstYear As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstRows As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstFiles As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnGetReport As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblResultsTable As System.Web.UI.WebControls.Label
    Protected WithEvents lblHiddenErrorNum As System.Web.UI.WebControls.Label
    Protected WithEvents lblAltMenu As System.Web.UI.WebControls.Label
    Protected WithEvents lblHiddenType As System.Web.UI.WebControls.Label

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
        ' Put user code to initialize the page here
        Title = "Entry and Exit Pages By Page"
        TipText = "Interactive Reports provide you with a detailed set of information taken from your website's log files. The time required to cross reference the requested data could significantly affect the time it takes for the report to display. Information is based on GMT, not your site's chosen time zone.  For details on this specific report, click [help]."
        BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)
        Dim sDate As DateTime = CDate(Session("statsStartDate"))
        Dim eDate As DateTime = CDate(Session("statsEndDate"))

        'Check the status of the site.  If it is being moved, disabled, etc, then let them know.
        Dim tmpSiteInfo As ConfigSiteSettings
        tmpSiteInfo = ConfigSiteSettings.GetOne(CInt([Global].CurrentUser.siteID))
        ' An empty action or "paused" lets the report load. Any other action skips loading the
        ' lists, and an action not listed below sets no message.
        If tmpSiteInfo.CurrentAction <> "" AndAlso tmpSiteInfo.CurrentAction.ToLower() <> "paused" Then
            Select Case tmpSiteInfo.CurrentAction.ToLower()
                Case "moving"
                    ErrorText = "The site is currently being moved. In the meantime you may use " _
                                & "any of the functions in the Config area. Please contact support for assistance."
                Case "reimporting"
                    ErrorText = "Your site is currently re-importing logs and data is unavailable. " _
                                & "In the meantime you may use " _
                                & "any of the functions in the Config area. Please contact support for assistance."
                Case "reprocessing"
                    ErrorText = "Your site is currently re-processing logs and data is unavailable. " _
                                & "In the meantime you may use " _
                                & "any of the functions in the Config area. Please contact support for assistance."
                Case "reprocessing2"
                    ErrorText = "Your site is currently re-processing logs and data is unavailable. " _
                                & "In the meantime you may use " _
                                & "any of the functions in the Config area. Please contact support for assistance."
                Case "disabled"
                    ErrorText = "Your site is currently disabled and data is unavailable. " _
                                & "In the meantime you may use " _
                                & "any of the functions in the Config area. Please contact support for assistance."
            End Select
        Else

            ' The lists are filled only on the first request; on postback they keep their items
            ' and selections. Month and year must be set before loadPages, which reads both
            ' selections.
            If Not IsPostBack Then
                'This sub loads the month box with data
                loadMonth()

                'This sub loads the year box with data
                loadYears()

                'This sub loads the pages
                loadPages()
            End If
        End If
    End Sub

#Region "Subs"

    '*************************************************************
    '
    ' loadYears()
    '
    ' Purpose
    '   This Sub is used to add data to the year box
    '
    ' Inputs
    '   N/A
    '   
    ' Outputs
    '   N/A
    '
    '*************************************************************
    Private Sub loadYears()
        ' Create an integer variable to hold the starting year
        Dim theStartYear As Integer
        ' Create an integer variable to hold the ending year
        Dim theEndYear As Integer

        ' Assign the current year to the end year variable
        theEndYear = Date.Now.Year

        ' Assign the last year to our start year based off the end year
        theStartYear = theEndYear - 3
        ' Create an integer to hold the counter for our loop
        Dim loopCounter As Integer = 0
        ' Start a loop to populate our drop down box
        For loopCounter = 0 To 3
            ' Create a new list item
            Dim lstWorker As New ListItem
            ' Set the text of the list item
            lstWorker.Text = (theEndYear - loopCounter)
            ' Set the value of the list item
            lstWorker.Value = (theEndYear - loopCounter)
            ' Add the list item to the list
            lstYear.Items.Add(lstWorker)
        Next
        ' Set the loop counter back to zero
        loopCounter = 0
        ' Loop through our list and highlight the current year
        For Each oItem As ListItem In lstYear.Items
            ' The first item added is the current year, so it matches at index 0. With a current
            ' year of Y the items are Y, Y-1, Y-2, Y-3.
            If oItem.Value = theEndYear Then
                lstYear.SelectedIndex = loopCounter
                Exit Sub
            End If
            loopCounter += 1
        Next

    End Sub

    '*************************************************************
    '
    ' loadMonth()
    '
    ' Purpose
    '   This Sub is used to add data to the month box
    '
    ' Inputs
    '   N/A
    '   
    ' Outputs
    '   N/A
    '
    '*************************************************************
    Private Sub loadMonth()
        ' Create an integer variable to hold the current month
        Dim thisMonth As Integer

        ' Assign the current month
        thisMonth = Date.Now.Month

        ' Create our loopcounter variable
        Dim loopCounter As Integer = 0
        ' Loop throug the list and find the matching month
        For Each oItem As ListItem In lstMonth.Items
            ' The month items come from the page markup; their values must be month numbers 1 to
            ' 12 to match. With no match the selection is left as it was.
            If oItem.Value = thisMonth Then
                lstMonth.SelectedIndex = loopCounter
                Exit Sub
            End If
            loopCounter += 1
        Next
    End Sub

    '*************************************************************
    '
    ' loadPages()
    '
    ' Purpose
    '   This Sub is used to load the page box with page data
    '
    ' Inputs
    '   N/A
    '   
    ' Outputs
    '   N/A
    '
    '*************************************************************
    Private Sub loadPages()
        ' Create our integers
        Dim daysInMonth As Integer
        ' Both lists must have a selection here, or SelectedItem is Nothing and this line throws.
        Dim theMonth As Integer = lstMonth.SelectedItem.Value
        Dim theYear As Integer = lstYear.SelectedItem.Value


        ' Get the days in the month
        daysInMonth = DateTime.DaysInMonth(theYear, theMonth)

        ' Create our strings
        Dim theStart As String
        Dim theEnd As String

        theStart = DateTimeHelper.ToString(New DateTime(theYear, theMonth, 1))
        theEnd = DateTimeHelper.ToString(New DateTime(theYear, theMonth, daysInMonth))

        Dim userInfo As LoggedInUserInfo = [Global].CurrentUser
        Dim currUser As ConfigUser = ConfigUser.GetOne(CInt(userInfo.siteID), userInfo.userName, userInfo.isAdmin)

        ' Clear out our box
        lstFiles.Items.Clear()
        ' Create the sql that selects the top pages
        Dim sql As String
        sql = "Select URIStemText,Views,Visits From fTopPages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) Order by URIStemText"
        ' Dates are put in as quoted literals; the site id and row limit are put in unquoted.
        sql = sql.Replace("#!STARTDATE!#", "'" & theStart & "'")
        sql = sql.Replace("#!ENDDATE!#", "'" & theEnd & "'")
        sql = sql.Replace("#!SITEID!#", [Global].CurrentUser.siteID)
        sql = sql.Replace("#!SELECTNUM!#", 0)

        ' Create our dataTable
        Dim tmpDT As System.Data.DataTable
        ' Connect to the datasource
        Dim currSite As ConfigSite = RalveLia.Config.ConfigSite.GetOne(CInt([Global].CurrentUser.siteID))

        Try
            ' Execute the query
            tmpDT = ServiceCommunication.ExecuteQuery(currSite.GetServer.IP, sql, WebSiteConstants.QueryTimeout * 60 * 1000)
            ' Loop through the rows we got back
            For Each dr As DataRow In tmpDT.Select("", "URIStemText")
                Dim lstWorker As New ListItem
                ' Add our page qs
                lstWorker.Text = CStr(dr("URIStemText"))
                ' Check the lenght of the text and if it's too long we
                ' shorten it
                If lstWorker.Text.Length > 80 Then
                    ' Text over 80 characters keeps its first 38 and last 38 characters around
                    ' "...", so a 100-character stem displays as 38 + 3 + 38 = 79 characters.
                    lstWorker.Text = lstWorker.Text.Substring(0, 38) & "..." & lstWorker.Text.Substring(lstWorker.Text.Length - 38, 38)
                End If

                '****************************************************************************************
                'Assign the Page's URIStem to the value
                '****************************************************************************************
                lstWorker.Value = CStr(dr("URIStemText"))
                ' Add our results to the box
                lstFiles.Items.Add(lstWorker)
            Next

            ' Check the box count, if nothing then hide the button and the
            ' box to display
            If lstFiles.Items.Count < 1 Then
                lstFiles.Visible = False
                btnGetReport.Visible = False
                ErrorText = "No data to display. Please select another Month / Year combination."
            Else
                lstFiles.Visible = True
                btnGetReport.Visible = True
                ErrorText = ""
            End If

        Catch exc As Exception
            lstFiles.Visible = False
            btnGetReport.Visible = False
            ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
        End Try
    End Sub

    '*************************************************************
    '
    ' generateReport()
    '
    ' Purpose
    '   This Sub is used to create our table
    '
    ' Inputs
    '   N/A
    '   
    ' Outputs
    '   N/A
    '
    '*************************************************************
    Private Sub generateReport()

        ' Variables used to enumerate through the dataset
        Dim keyCount As Integer = 0
        Dim daysInMonth As Integer
        Dim theMonth As Integer = lstMonth.SelectedItem.Value
        Dim theYear As Integer = lstYear.SelectedItem.Value


        ' Create a date time variable and send it the days in the month
        daysInMonth = DateTime.DaysInMonth(theYear, theMonth)

        ' Strings
        Dim tmpStart As String
        Dim tmpEnd As String
        Dim topQuery As String
        Dim bottomQuery As String
        Dim tmpView As DataView
        Dim tmpView2 As DataView

        tmpStart = DateTimeHelper.ToString(New DateTime(theYear, theMonth, 1))
        tmpEnd = DateTimeHelper.ToString(New DateTime(theYear, theMonth, daysInMonth))

        Dim userInfo As LoggedInUserInfo = [Global].CurrentUser
        Dim currUser As ConfigUser = ConfigUser.GetOne(CInt(userInfo.siteID), userInfo.userName, userInfo.isAdmin)

        ' Create the sql that selects the top entry pages
        topQuery = "select * from ftopentrypagesbypage(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#, #!PAGE!#) order by Visits Desc"
        bottomQuery = "select * from ftopexitpagesbypage(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#, #!PAGE!#) order by Visits Desc"

        tmpView = New DataView
        tmpView2 = New DataView
        keyCount = 0

        ' Create a string builder
        Dim tmpFullTable As StringBuilder = New StringBuilder

        ' Connect to the datasource
        Dim currSite As ConfigSite = RalveLia.Config.ConfigSite.GetOne(CInt([Global].CurrentUser.siteID))

        ' Single quotes are doubled so the page name stays one quoted literal when it is placed
        ' between the quotes in both queries below.
        Dim safePage As String = Replace(lstFiles.SelectedItem.Value, "'", "''")
        Dim rowCount As Integer
        ' If the selected row count is not numeric, rowCount stays 0 and 0 goes into both queries.
        Integer.TryParse(lstRows.SelectedItem.Value, rowCount)

        topQuery = Replace(topQuery, "#!SITEID!#", [Global].CurrentUser.siteID)
        topQuery = Replace(topQuery, "#!STARTDATE!#", "'" & tmpStart & "'")
        topQuery = Replace(topQuery, "#!ENDDATE!#", "'" & tmpEnd & "'")
        topQuery = Replace(topQuery, "#!SELECTNUM!#", rowCount.ToString())
        topQuery = Replace(topQuery, "#!PAGE!#", "'" & safePage & "'")

        bottomQuery = Replace(bottomQuery, "#!SITEID!#", [Global].CurrentUser.siteID)
        bottomQuery = Replace(bottomQuery, "#!STARTDATE!#", "'" & tmpStart & "'")
        bottomQuery = Replace(bottomQuery, "#!ENDDATE!#", "'" & tmpEnd & "'")
        bottomQuery = Replace(bottomQuery, "#!SELECTNUM!#", rowCount.ToString())
        bottomQuery = Replace(bottomQuery, "#!PAGE!#", "'" & safePage & "'")

        ' Create our histDataTable
        Dim histDT As DataTable

        ' Create our dataTable
        Dim tmpDT As System.Data.DataTable

        Dim tmpTableName As String
        Dim graphTable As DataTable

        Try
            'Build a query
            histDT = ServiceCommunication.ExecuteQuery(currSite.GetServer.IP, topQuery, WebSiteConstants.QueryTimeout * 60 * 1000)

            'if the retruned data table is empty then we will have to create a data table with null data
            If histDT.Rows.Count = 0 Then
                ' An empty result still gets a chart, drawn from placeholder rows, and a table
                ' with headers only.
                graphTable = buildGraphTable(histDT, True)
                tmpTableName = generateNoDataTable("Entry Pages", generateChart(True, graphTable))
            Else
                'Cross tab the historical data into the table variable
                graphTable = buildGraphTable(histDT)
                ' The chart is generated first because its URL is embedded inside the table HTML.
                tmpTableName = generateTable(histDT, "Entry Pages", generateChart(True, graphTable))
            End If

            tmpFullTable.Append("<Table>")
            tmpFullTable.Append("<tr><td>" & tmpTableName & "</td></tr>")


            tmpDT = ServiceCommunication.ExecuteQuery(currSite.GetServer.IP, bottomQuery, WebSiteConstants.QueryTimeout * 60 * 1000)

            'if the retruned data table is empty then we will have to create a data table with null data
            If tmpDT.Rows.Count = 0 Then
                graphTable = buildGraphTable(tmpDT, True)
                tmpTableName = generateNoDataTable("Exit Pages", generateChart(False, graphTable))
            Else
                graphTable = buildGraphTable(tmpDT)
                tmpTableName = generateTable(tmpDT, "Exit Pages", generateChart(False, graphTable))
            End If

            ' This closes the outer table opened before the entry section; both sections must be
            ' appended for the markup to be complete.
            tmpFullTable.Append("<tr><td>" & tmpTableName & "</td></tr></table><br>")

            ' The label is set only after both queries succeed.
            lblResultsTable.Text = tmpFullTable.ToString
            tmpFullTable.Length = 0
        Catch exc As Exception
            ' An exception from either query lands here; the label is cleared, so no earlier
            ' results stay visible beside this message.
            lblResultsTable.Text = ""
            ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
        End Try

    End Sub

    '*************************************************************
    '
    ' generateTable()
    '
    ' Purpose
    '   This function is used to generate the html for the table we will display
    '
    ' Inputs
    '   dt - Datatable to use for the table
    '   rptName - Name of the table we will generate
    '   chartURL - URL for the chart
    '   
    ' Outputs
    '   String
    '
    '*************************************************************
    Private Function generateTable(ByVal dt As DataTable, ByVal rptName As String, ByVal chartURL As String) As String

        ' Builds the HTML for one section: title row, chart image, column headers, then one row
        ' per result with its rank, page, visits and percentage.
        Dim row As DataRow
        Dim col As DataColumn
        Dim rankCount As Integer
        Dim newRow As DataRow
        Dim newCol As DataColumn
        Dim tmpDT As DataTable
        Dim sb As StringBuilder = New StringBuilder

        tmpDT = New DataTable("Default")
        newCol = New DataColumn
        rankCount = 0

        tmpDT.Columns.Add("Rank", GetType(String))
        tmpDT.Columns.Add("Page", GetType(String))
        tmpDT.Columns.Add("Visits", GetType(Integer))
        ' The percentage is computed by the DataTable from the rows in this table only, so it is a
        ' share of the listed top pages, not of all visits. Visits of 30, 50 and 20 give 30, 50
        ' and 20.
        tmpDT.Columns.Add("%", GetType(Integer), "Visits * 100 / SUM(Visits)")

        For Each row In dt.Rows
            newRow = tmpDT.NewRow()
            ' Rank follows the row order from the query, which sorts by Visits descending, so rank
            ' 1 is the most-visited page.
            newRow.Item("Rank") = rankCount + 1
            newRow.Item("Page") = row.Item("URIStemText")
            newRow.Item("Visits") = row.Item("Visits")
            tmpDT.Rows.Add(newRow)
            rankCount = rankCount + 1
        Next

        sb.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")

        ' The title and chart rows span all four columns, so adding a column here widens them
        ' automatically.
        sb.Append("<th class='datatable' align='middle' colspan='" & tmpDT.Columns.Count & "'>" & rptName & "</th></tr><tr>")

        sb.Append("<tr><td align=center class='datatable' colspan='" & tmpDT.Columns.Count & "'><img src='" & chartURL & "'></td></tr>")

        For Each col In tmpDT.Columns
            If col.ColumnName = "Page" Then
                sb.Append("<td align=left Class='innerdatatable'><b>" & col.ColumnName & "</b></td>")
            Else
                sb.Append("<td align=center Class='innerdatatable'><b>" & col.ColumnName & "</b></td>")
            End If
        Next col

        sb.Append("</tr>")
        For Each row In tmpDT.Rows
            sb.Append("<tr><td align=center class=datatable>" & row.Item("Rank") & "</td>")
            ' Page text comes from log data and is HTML-encoded; the report name is written as
            ' given.
            sb.Append("<td align=Left class=datatable>" & Server.HtmlEncode(Convert.ToString(row.Item("Page"))) & "</td>")
            sb.Append("<td align=center class=datatable>" & row.Item("Visits") & "</td>")
            sb.Append("<td align=center class=datatable>" & row.Item("%") & "</td></tr>")
        Next row

        sb.Append("</table><br>&nbsp;<p>")

        Return sb.ToString

    End Function

    '*************************************************************
    '
    ' generateNoDataTable()
    '
    ' Purpose
    '   This function is used to generate the html for the table we will display if there's no data available
    '
    ' Inputs
    '   rptName - Name of the table we will generate
    '   chartURL - URL for the chart
    '   
    ' Outputs
    '   String
    '
    '*************************************************************
    Private Function generateNoDataTable(ByVal rptName As String, ByVal chartURL As String) As String

        ' Builds the same header layout as generateTable for a section with no results.
        Dim row As DataRow
        Dim col As DataColumn
        Dim rankCount As Integer
        Dim tmpDT As DataTable
        Dim mySb As StringBuilder = New StringBuilder
        Dim lstRowsValue As Integer

        ' This table only supplies the four column headers and their count; it gets no rows, so
        ' the loop below writes nothing.
        tmpDT = New DataTable()
        rankCount = 0

        lstRowsValue = CInt(lstRows.SelectedItem.Value)

        tmpDT.Columns.Add("Rank", GetType(String))
        tmpDT.Columns.Add("Page", GetType(String))
        tmpDT.Columns.Add("Visits", GetType(Integer))
        tmpDT.Columns.Add("%", GetType(Integer))

        mySb.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")

        mySb.Append("<th class='datatable' align='middle' colspan='" & tmpDT.Columns.Count & "'>" & rptName & "</th></tr><tr>")

        mySb.Append("<tr><td align=center class='datatable' colspan='" & tmpDT.Columns.Count & "'><img src='" & chartURL & "'></td></tr>")

        For Each col In tmpDT.Columns
            mySb.Append("<td align=center Class='innerdatatable'><b>" & col.ColumnName & "</b></td>")
        Next col
        mySb.Append("</tr>")
        For Each row In tmpDT.Rows

            mySb.Append("<tr><td align=center class=datatable>" & row.Item("Rank") & "</td>")
            mySb.Append("<td align=Left class=datatable>" & Server.HtmlEncode(Convert.ToString(row.Item("Page"))) & "</td>")
            mySb.Append("<td align=center class=datatable>" & row.Item("Visits") & "</td>")
            mySb.Append("<td align=center class=datatable>" & row.Item("%") & "</td></tr>")

        Next row

        mySb.Append("</table><p>")

        Return mySb.ToString

    End Function

    '*************************************************************
    '
    ' generateChart()
    '
    ' Purpose
    '   This function is used to generate the chart we will display
    '
    ' Inputs
    '   entry - True if it is a entry chart, false if it is an exit chart
    '   tmpDT - DataTable containing the data
    '   
    ' Outputs
    '   Chart URL
    '
    '*************************************************************
    Private Function generateChart(ByVal entry As Boolean, ByVal tmpDT As DataTable) As String

        ' Describes a single bar series with Rank on the x axis and Visits on the y axis; the
        ' fields must match column names in the graph table.
        Dim newRC As ConfigReportGraph = New ConfigReportGraph()
        Dim newRCI(0) As ConfigReportGraphItem
        newRCI(0) = New ConfigReportGraphItem()
        newRC.graphItems = newRCI

        newRCI(0).graphItemName = "Bandwidth by Day"
        newRCI(0).type = "Bar"
        newRCI(0).xCordField = "Rank"
        newRCI(0).xCordName = "Rank"
        newRCI(0).yCordField = "Visits"
        newRCI(0).yCordName = "Visits"
        ' A width of 600 matches the 600-wide tables the chart sits in.
        newRC.graphWidth = 600
        newRC.graphHeight = 200

        newRC.chartTemplate = "ChartTemplateDefault1Item.xml"

        Return generateDefaultChart(newRC, tmpDT, False, -1, False)

    End Function

    '*************************************************************
    '
    ' buildGraphTable()
    '
    ' Purpose
    '   This function is used to convert a datatable to a table fit for a chart
    '
    ' Inputs
    '   dt - Datatable to convert
    '   empty - Whether to fill the table with null data
    '   
    ' Outputs
    '   Datatable
    '
    '*************************************************************
    Private Function buildGraphTable(ByVal dt As DataTable, Optional ByVal empty As Boolean = False) As DataTable
        ' Turns query rows into the Rank, Page, Visits, % layout the chart reads, or ten
        ' placeholder rows when empty is True.
        Dim row As DataRow
        Dim tmpCount As Integer
        Dim tmpDT As DataTable
        tmpDT = New DataTable("Default")
        tmpCount = 0

        If empty Then
            tmpDT.Columns.Add("Rank", GetType(String))
            tmpDT.Columns.Add("Page", GetType(String))
            tmpDT.Columns.Add("Visits", GetType(Integer))
            tmpDT.Columns.Add("%", GetType(Integer))
            tmpCount = 0

            ' Ten placeholder rows of zero visits give the chart the same ten ranks when there is
            ' no data.
            While tmpCount <= 9
                row = tmpDT.NewRow
                row.Item("Rank") = tmpCount + 1
                row.Item("Page") = "N/A"
                row.Item("Visits") = 0
                row.Item("%") = 0
                tmpDT.Rows.Add(row)
                tmpCount = tmpCount + 1
            End While
            Return tmpDT
        End If

        tmpDT.Columns.Add("Rank", GetType(String))
        tmpDT.Columns.Add("Page", GetType(String))
        tmpDT.Columns.Add("Visits", GetType(Integer))
        ' Here SUM covers only the first ten rows copied below, so chart percentages can differ
        ' from the table's when more than ten rows come back.
        tmpDT.Columns.Add("%", GetType(Integer), "Visits * 100 / SUM(Visits)")


        tmpCount = 0

        ' At most ten rows are charted whatever row count was chosen; fewer source rows give fewer
        ' bars, with Rank running from 1 up.
        While tmpCount <= 9
            If (dt.Rows.Count - 1 >= tmpCount) Then
                row = tmpDT.NewRow

                row.Item("Rank") = tmpCount + 1
                ' The source table must have URIStemText and Visits columns, as both report
                ' queries return.
                row.Item("Page") = dt.Rows(tmpCount).Item("URIStemText")
                row.Item("Visits") = dt.Rows(tmpCount).Item("Visits")

                tmpDT.Rows.Add(row)
            End If
            tmpCount = tmpCount + 1
        End While

        Return tmpDT

    End Function

#End Region

    ''' <summary>
    ''' A new month means a new page list, so the list is reloaded from the service.
    ''' </summary>
    Private Sub lstMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstMonth.SelectedIndexChanged
        loadPages()
    End Sub

    Private Sub lstYear_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstYear.SelectedIndexChanged
        loadPages()
    End Sub

    ''' <summary>
    ''' Runs with the month, year, row count and page currently selected.
    ''' </summary>
    Private Sub btnGetReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetReport.Click
        generateReport()
    End Sub
End Class
End Namespace
