' Builds a monthly report page that lists, for one chosen file, image or page of the user's site,
' the referrers that sent direct visits to it, with a bar chart of the top ten. Page_Load reads
' the "mode" query value to set the title. It stops early while the site is busy. Otherwise, on
' the first request, it selects the current month and year and fills lstFiles through loadPages.
' Changing the month or year refills that list, and the report button runs generateReport.
' generateReport queries the statistics server, passes the rows to buildGraphTable and
' generateChart for the chart, and passes them to generateTable for the HTML placed in
' lblResultsTable.
#Region "Namespaces"

Imports EvbeDex.Common
Imports RalveLia.Config
Imports RalveLia
Imports SSWeb.Utility
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.Web.UI.WebControls


#End Region

Namespace SSWeb
''' <summary>
''' Page class whose list controls (lstMonth, lstYear, lstFiles, lstRows) carry all report
''' parameters between postbacks; no state is kept in fields.
''' </summary>
Public Class frmTopDirectReferralsByPage
    Inherits CustomPage

#Region "Global Vars"
#End Region

#Region "Web Form Designer Generated Code"

    'Required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'Placeholder declaration required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

#End Region

#Region "Page Events"
    ''' <summary>
    ''' Runs before Load and only calls the empty designer initializer.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
        '
        'CODEGEN: This method call is required by the ASP.NET Web Form Designer
        'Do not modify it using the code editor.
        '
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Sets title, tip and menu on every request, but fills the lists only on the first request so
    ''' that postbacks keep the user's selections.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'set menu
        Dim graphMode As String = Request.QueryString("mode")
        ' Any mode other than "page" or "image", in any letter case, including a missing one,
        ' falls back to "file"; loadPages repeats this rule so both always pick the same source.
        If graphMode Is Nothing OrElse (Not graphMode.ToLower() = "page" And Not graphMode.ToLower() = "image") Then
            graphMode = "file"
        End If

        Select Case graphMode.ToLower()
            Case "file"
                Me.Title = "Direct Referrals By File"
            Case "image"
                Me.Title = "Direct Referrals By Image"
            Case "page"
                Me.Title = "Direct Referrals By Page"
        End Select

        Me.TipText = "Interactive Reports provide you with a detailed set of information taken from your website's log files. The time required to cross reference the requested data could significantly affect the time it takes for the report to display. Information is based on GMT, not your site's chosen time zone.  For details on this specific report, click [help]."

        MENU_Functions.BuildDynamicMenu(Me.WinXpMenu, Me, Me.lblAltMenu)

        Dim VStartDate As Date = Session("statsStartDate")
        Dim VEndDate As Date = Session("statsEndDate")

        Dim vsite As ConfigSiteSettings = ConfigSiteSettings.GetOne([Global].CurrentUser.siteID)
        ' An empty action or "paused" lets the report load; any other action exits before the
        ' lists are filled, and only the five listed actions get a message.
        If vsite.CurrentAction <> "" AndAlso vsite.CurrentAction.ToLower() <> "paused" Then
            Select Case vsite.CurrentAction.ToLower()
                Case "moving"
                    Me.ErrorText = "The site is currently being moved. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."

                Case "reimporting"
                    Me.ErrorText = "Your site is currently re-importing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."

                Case "reprocessing"
                    Me.ErrorText = "Your site is currently re-processing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."

                Case "reprocessing2"
                    Me.ErrorText = "Your site is currently re-processing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."

                Case "disabled"
                    Me.ErrorText = "Your site is currently disabled and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
            End Select
            Exit Sub
        End If

        ' Order matters: loadPages reads the selected month and year, so loadMonth and loadYears
        ' must select them first.
        If Not IsPostBack Then
            loadMonth()
            loadYears()
            loadPages()
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Fills lstYear with the current year and the three before it, newest first, then selects the
    ''' current year.
    ''' </summary>
    Private Sub loadYears()
        Dim date1 As New DateTime

        date1 = DateTime.Now

        Dim thisYear As Integer = date1.Year
        Dim oldestYear As Integer = thisYear - 3
        Dim curRecord As Integer = 0
        Dim curPosition As Integer = 0

        ' The loop runs four times (0 to 3); in the year 2024, for example, this adds 2024, 2023,
        ' 2022, 2021.
        For curRecord = 0 To 3
            Dim li As New ListItem
            li.Text = thisYear - curRecord
            li.Value = thisYear - curRecord
            lstYear.Items.Add(li)
        Next


        curPosition = 0
        ' Searches for the entry equal to the current year; it was added first, so the loop stops
        ' at position 0.
        For Each li As ListItem In Me.lstYear.Items
            If CDbl(li.Value) = thisYear Then
                Me.lstYear.SelectedIndex = curPosition
                Exit For
            End If
            curPosition += 1
        Next

    End Sub

    ''' <summary>
    ''' Selects the month entry whose value equals the current month number; lstMonth's items come
    ''' from the page markup and must have numeric values, or CDbl throws.
    ''' </summary>
    Private Sub loadMonth()

        Dim curMonth As Integer = DateTime.Now.Month
        Dim curPosition As Integer = 0

        ' If no item matches, SelectedIndex is left as it was.
        For Each li As ListItem In Me.lstMonth.Items
            If CDbl(li.Value) = curMonth Then
                Me.lstMonth.SelectedIndex = curPosition
                Exit For
            End If
            curPosition += 1
        Next
    End Sub

    ''' <summary>
    ''' Fills lstFiles with every URI of the chosen mode seen in the selected month, using the first
    ''' and last day of that month as the query range.
    ''' </summary>
    Private Sub loadPages()
        Dim thisM As Integer = CInt(Me.lstMonth.SelectedItem.Value)
        Dim thisY As Integer = CInt(Me.lstYear.SelectedItem.Value)
        ' Gives the last day, e.g. 29 for February 2024 and 31 for March, so the end date covers
        ' the whole month.
        Dim daysInMonth As Integer = DateTime.DaysInMonth(thisY, thisM)

        Dim startDate As DateTime
        startDate = New DateTime(thisY, thisM, 1)
        Dim startDateString As String = DateTimeHelper.ToString(startDate)
        startDate = New DateTime(thisY, thisM, daysInMonth)
        Dim endDateString As String = DateTimeHelper.ToString(startDate)
        Dim curUser As LoggedInUserInfo = [Global].CurrentUser
        Dim usr As ConfigUser = ConfigUser.GetOne(curUser.siteID, curUser.userName, curUser.isAdmin)
        Dim sql As String
        ' Cleared first so a month or year change never mixes old and new URIs.
        Me.lstFiles.Items.Clear()
        Dim graphMode As String = Request.QueryString("mode")

        If graphMode Is Nothing OrElse (Not graphMode.ToLower() = "page" And Not graphMode.ToLower() = "image") Then
            graphMode = "file"
        End If

        ' All three queries return the same URIStemText, Views and Visits columns, so the loop
        ' below works for any mode.
        Select Case graphMode.ToLower
            Case "file"
                sql = "Select URIStemText,Views,Visits From fTopFiles(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) Order by URIStemText"
            Case "image"
                sql = "Select URIStemText,Views,Visits From fTopImages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) Order by URIStemText"
            Case "page"
                sql = "Select URIStemText,Views,Visits From fTopPages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) Order by URIStemText"
        End Select
        sql = sql.Replace("#!STARTDATE!#", "'" & startDateString & "'")
        sql = sql.Replace("#!ENDDATE!#", "'" & endDateString & "'")
        sql = sql.Replace("#!SITEID!#", [Global].CurrentUser.siteID)
        ' A SELECTNUM of 0 is passed to the table function for the list query, while the report
        ' passes the row count chosen in lstRows.
        sql = sql.Replace("#!SELECTNUM!#", 0)

        Dim CurSite As ConfigSite = ConfigSite.GetOne([Global].CurrentUser.siteID)

        Try
            ' The timeout is QueryTimeout scaled by 60 * 1000; a setting of 2, for example, gives
            ' 120000.
            Dim Result As DataTable = ServiceCommunication.ExecuteQuery(CurSite.GetServer.IP, sql, WebSiteConstants.QueryTimeout * 60 * 1000)
            Dim row As DataRow

            ' Sorts again on the client by URIStemText, so the list order does not depend on the
            ' server's ORDER BY.
            For Each row In Result.Select("", "URIStemText")
                Dim li As New ListItem
                li.Text = CType(row.Item("URIStemText"), String)
                ' Long URIs are shortened for display only: a 100-character path shows characters
                ' 1–38, "..." and characters 63–100, 79 characters in all. The Value keeps the
                ' full text for the report query.
                If li.Text.Length > 80 Then
                    li.Text = li.Text.Substring(0, 38) + "..." + li.Text.Substring(li.Text.Length - 38, 38)
                End If
                li.Value = CType(row.Item("URIStemText"), String)
                Me.lstFiles.Items.Add(li)
            Next

            ' With no URIs, the list and button are hidden, so generateReport cannot run without a
            ' selected item.
            If lstFiles.Items.Count < 1 Then
                lstFiles.Visible = False
                btnGetReport.Visible = False
                Me.ErrorText = "No data to display. Please select another Month / Year combination."
            Else
                lstFiles.Visible = True
                btnGetReport.Visible = True
                Me.ErrorText = ""
            End If


        Catch ex As Exception

            ' On any query failure, the list and button are hidden and the service-down message is
            ' what the user sees.
            lstFiles.Visible = False
            btnGetReport.Visible = False
            Me.ErrorText = "No data to display. Please select another Month / Year combination."

            Me.ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
        End Try

    End Sub

    ''' <summary>
    ''' Queries the direct referrers of the selected URI for the selected month, limited to the
    ''' number in lstRows, sorted by visits descending, and renders the chart plus table into
    ''' lblResultsTable.
    ''' </summary>
    Private Sub generateReport()
        Dim dv As DataView
        Dim rankDV As DataView
        Dim thisM As Integer = CInt(Me.lstMonth.SelectedItem.Value)
        Dim thisY As Integer = CInt(Me.lstYear.SelectedItem.Value)
        Dim daysInMonth As Integer = DateTime.DaysInMonth(thisY, thisM)


        Dim startDate As DateTime
        startDate = New DateTime(thisY, thisM, 1)
        Dim startDateString As String = DateTimeHelper.ToString(startDate)

        startDate = New DateTime(thisY, thisM, daysInMonth)
        Dim endDateString As String = DateTimeHelper.ToString(startDate)
        Dim curUser As LoggedInUserInfo = [Global].CurrentUser
        Dim usr As ConfigUser = ConfigUser.GetOne(curUser.siteID, curUser.userName, curUser.isAdmin)
        Dim thisTable As DataTable
        Dim graphTable As DataTable
        Dim sql As String = "select * from fTopDirectReferrersByPage(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#, #!PAGE!#) Order by Visits desc"

        Dim insertRows As Integer = 0

        Dim sqlSB As New StringBuilder

        dv = New DataView
        rankDV = New DataView

        Dim curSite As ConfigSite = ConfigSite.GetOne([Global].CurrentUser.siteID)

        ' The site ID goes in unquoted as a number, and the date values are wrapped in single
        ' quotes.
        sql = Replace(sql, "#!SITEID!#", [Global].CurrentUser.siteID)
        sql = Replace(sql, "#!STARTDATE!#", "'" & startDateString & "'")
        sql = Replace(sql, "#!ENDDATE!#", "'" & endDateString & "'")
        sql = Replace(sql, "#!SELECTNUM!#", Me.lstRows.SelectedItem.Value)
        ' Single quotes inside the URI are doubled so the value stays one SQL string literal;
        ' without this, a path containing ' would break the statement.
        sql = Replace(sql, "#!PAGE!#", "'" & Replace(Me.lstFiles.SelectedItem.Value, "'", "''") & "'")
        Dim html As String
        Try
            thisTable = ServiceCommunication.ExecuteQuery(curSite.GetServer.IP, sql, WebSiteConstants.QueryTimeout * 60 * 1000)
            ' An empty result still produces a chart, built from ten zero-visit placeholder rows,
            ' above a table with headers only.
            If thisTable.Rows.Count = 0 Then
                graphTable = buildGraphTable(thisTable, True)
                html = generateNoDataTable(Me.Title, generateChart(True, graphTable))
            Else
                ' The rows arrive ordered by Visits descending, so the first ten rows that
                ' buildGraphTable takes are the top ten.
                graphTable = buildGraphTable(thisTable)
                html = generateTable(thisTable, Me.Title, generateChart(True, graphTable))
            End If
            ' The report HTML is wrapped in a one-cell centred outer table before being assigned
            ' to the label.
            sqlSB.Append("<Table align='center'>")
            sqlSB.Append("<tr><td>" & html & "</td></tr></table>")
            lblResultsTable.Text = sqlSB.ToString
            sqlSB.Length = 0
        Catch ex As Exception

            ' On failure, the previous report is cleared so stale results are not shown with the
            ' error.
            lblResultsTable.Text = ""
            Me.ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
        End Try


    End Sub

#Region "Internal Functions"
    ''' <summary>
    ''' Turns the query rows into an HTML table with rank, referrer, visits and share of visits,
    ''' headed by the report name and the chart image at chartURL.
    ''' </summary>
    Private Function generateTable(ByVal dt As DataTable, ByVal rptName As String, ByVal chartURL As String) _
     As String
        Dim dr As DataRow
        Dim counter As Integer = 0,
        maxChar As Integer = 91
        Dim tmpCol As DataColumn
        Dim enhancedDT As DataTable
        Dim html As New StringBuilder
        enhancedDT = New DataTable("Default")

        tmpCol = New DataColumn()
        counter = 0

        enhancedDT.Columns.Add("Rank", GetType(System.String))
        enhancedDT.Columns.Add("Referrer", GetType(System.String))
        enhancedDT.Columns.Add("Visits", GetType(System.Int32))
        ' Expression column computed from every row in this table; for example, 30 visits out of a
        ' 120-visit total gives 25.
        enhancedDT.Columns.Add("%", GetType(System.Int32), "Visits * 100 / SUM(Visits)")

        Dim newDR As DataRow
        For Each dr In dt.Rows
            newDR = enhancedDT.NewRow
            ' Rank is the 1-based row position, so it relies on the input already being sorted by
            ' visits.
            newDR.Item("Rank") = counter + 1
            newDR.Item("Referrer") = dr.Item("Referrer")
            newDR.Item("Visits") = dr.Item("Visits")
            enhancedDT.Rows.Add(newDR)
            counter += 1
        Next
        'table stuff
        html.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        ' The colspan follows the column count (4), so the title and chart rows span the full
        ' table.
        html.Append("<th class='datatable' align='middle' colspan='" & enhancedDT.Columns.Count & "'>" & rptName & "</th></tr><tr>")
        html.Append("<tr><td align=center class='datatable' colspan='" & enhancedDT.Columns.Count & "'><img src='" & chartURL & "'></td></tr>")
        html.Append("<td align=center Class='innerdatatable'><b>Rank</b></td>")
        html.Append("<td align=left Class='innerdatatable'><b>Referrer</b></td>")
        html.Append("<td align=center Class='innerdatatable'><b>Visits</b></td>")
        html.Append("<td align=center Class='innerdatatable'><b>%</b></td>")
        html.Append("</tr>")

        For Each dr In enhancedDT.Rows
            html.Append("<tr><td align=center class=datatable>" & dr.Item("Rank") & "</td>")
            ' The referrer is URL-decoded for readability, then HTML-encoded before output, and
            ' then passed to splitString with a width of 91.
            html.Append("<td align=Left class=datatable>" + Gen_Functions.splitString(HttpUtility.HtmlEncode(HttpUtility.UrlDecode(CStr(dr.Item("Referrer")))), maxChar) + "</td>")
            html.Append("<td align=center class=datatable>" & dr.Item("Visits") & "</td>")
            html.Append("<td align=center class=datatable>" & dr.Item("%") & "</td></tr>")

        Next
        html.Append("</table>")
        Return html.ToString
    End Function

    ''' <summary>
    ''' Produces the same heading, chart row and column headers as generateTable, but no data rows,
    ''' because dumDT is never given any rows.
    ''' </summary>
    Private Function generateNoDataTable(ByVal rptName As String, ByVal chartURL As String) As String

        Dim dumDT As New DataTable
        Dim dr As DataColumn
        Dim dumcounter As Integer = 0
        Dim dr2 As DataRow
        Dim theRows As Integer = CInt(Me.lstRows.SelectedItem.Value)
        Dim html As New StringBuilder

        dumDT.Columns.Add("Rank", GetType(System.String))
        dumDT.Columns.Add("Referrer", GetType(System.String))
        dumDT.Columns.Add("Visits", GetType(System.Int32))
        dumDT.Columns.Add("%", GetType(System.Int32))

        html.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        html.Append("<th class='datatable' align='middle' colspan='" & dumDT.Columns.Count & "'>" & rptName & "</th></tr><tr>")
        html.Append("<tr><td align=center class='datatable' colspan='" & dumDT.Columns.Count & "'><img src='" & chartURL & "'></td></tr>")

        ' Header cells come from the column names, so they match the four headers written by
        ' generateTable.
        For Each dr In dumDT.Columns
            html.Append("<td align=center Class='innerdatatable'><b>" & dr.ColumnName & "</b></td>")
        Next
        html.Append("</tr>")

        For Each dr2 In dumDT.Rows
            html.Append("<tr><td align=center class=datatable>" & dr2.Item("Rank") & "</td>")
            html.Append("<td align=Left class=datatable>" & dr2.Item("Referrer") & "</td>")
            html.Append("<td align=center class=datatable>" & dr2.Item("Visits") & "</td>")
            html.Append("<td align=center class=datatable>" & dr2.Item("%") & "</td></tr>")

        Next
        html.Append("</table>")
        Return html.ToString
    End Function

    ''' <summary>
    ''' Describes a single 600×200 bar series with Rank on the x axis and Visits on the y axis, and
    ''' returns what generateDefaultChart gives back. Both table builders use that result as an img
    ''' src.
    ''' </summary>
    Private Function generateChart(ByVal entry As Boolean, ByVal tmpDT As DataTable) As String

        Dim graphConfig As New ConfigReportGraph

        graphConfig.graphItems = New ConfigReportGraphItem() {New ConfigReportGraphItem()}

        graphConfig.graphItems(0).graphItemName = "Bandwidth by Day"
        graphConfig.graphItems(0).type = "Bar"
        graphConfig.graphItems(0).xCordField = "Rank"
        graphConfig.graphItems(0).xCordName = "Rank"
        graphConfig.graphItems(0).yCordField = "Visits"
        graphConfig.graphItems(0).yCordName = "Visits"
        graphConfig.graphWidth = 600
        graphConfig.graphHeight = 200
        graphConfig.chartTemplate = "ChartTemplateDefault1Item.xml"


        ' tmpDT must contain the Rank and Visits columns named in the graph item, which both
        ' branches of buildGraphTable provide.
        Return ReportRenderer.generateDefaultChart(graphConfig, tmpDT, False, -1, False)


    End Function

    ''' <summary>
    ''' Builds the chart's data: up to ten rows copied from dt, or, when empty is True, exactly ten
    ''' placeholder rows ranked 1–10 with "N/A" and zero visits.
    ''' </summary>
    Private Function buildGraphTable(ByVal dt As DataTable, Optional ByVal empty As Boolean = False) As DataTable

        Dim rowIndex As Integer = 0
        Dim graphDT As DataTable = New DataTable("Default")

        rowIndex = 0


        If empty Then

            graphDT.Columns.Add("Rank", GetType(System.String))
            graphDT.Columns.Add("Referrer", GetType(System.String))
            graphDT.Columns.Add("Visits", GetType(System.Int32))
            graphDT.Columns.Add("%", GetType(System.Int32))

            ' The placeholders give the chart ten bars even when the query returned nothing.
            For rowIndex = 0 To 9
                Dim test As DataRow = graphDT.NewRow
                test.Item("Rank") = rowIndex + 1
                test.Item("Referrer") = "N/A"
                test.Item("Visits") = 0
                test.Item("%") = 0
                graphDT.Rows.Add(test)
            Next
            Return graphDT
        End If

        graphDT.Columns.Add("Rank", GetType(System.String))
        graphDT.Columns.Add("Referrer", GetType(System.String))
        graphDT.Columns.Add("Visits", GetType(System.Int32))
        ' Here % is an expression column, unlike the empty case where it is a plain column set to
        ' 0 per row.
        graphDT.Columns.Add("%", GetType(System.Int32), "Visits * 100 / SUM(Visits)")



        ' Copies only rows that exist: with 4 result rows, indexes 0–3 are added and 4–9 are
        ' skipped, so the chart has 4 bars.
        For rowIndex = 0 To 9
            If dt.Rows.Count - 1 >= rowIndex Then
                Dim test As DataRow = graphDT.NewRow
                test.Item("Rank") = rowIndex + 1
                test.Item("Referrer") = dt.Rows(rowIndex).Item("Referrer")
                test.Item("Visits") = dt.Rows(rowIndex).Item("Visits")
                graphDT.Rows.Add(test)
            End If
        Next

        Return graphDT
    End Function

#End Region

#Region "Button Clicks"
    Private Sub btnGetReport_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)

    End Sub
    ''' <summary>
    ''' A month change refills lstFiles for the new period, which also updates the visibility of the
    ''' list and button.
    ''' </summary>
    Private Sub lstMonth_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstMonth.SelectedIndexChanged
        loadPages()
    End Sub
    ''' <summary>
    ''' A year change does the same as a month change, since loadPages reads both lists.
    ''' </summary>
    Private Sub lstYear_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstYear.SelectedIndexChanged
        loadPages()
    End Sub
#End Region

    ''' <summary>
    ''' Runs the report for the selections currently made in the month, year, file and row-count
    ''' lists.
    ''' </summary>
    Private Sub btnGetReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetReport.Click
        generateReport()
    End Sub
End Class
End Namespace
