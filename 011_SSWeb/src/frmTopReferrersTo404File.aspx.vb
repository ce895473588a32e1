' Builds a monthly report page that lists requested files which produced 404 errors and, for a
' chosen file, shows the referrers that sent visitors to it as a bar chart above a ranked table.
' On the first request it selects the current month and year and fills the file list. Changing the
' month or year refills the list, and the report button queries referrers for the selected file.
' Both queries are SQL text whose placeholders are replaced with the site ID, the first and last
' day of the chosen month, a row count and, for the report, the file path; the text is sent to the
' site's server through ServiceCommunication.ExecuteQuery. When the site has a current action
' other than empty or paused, the page shows a message and loads nothing.
Imports RalveLia.Config

Namespace SSWeb
''' <summary>
''' Relies on CustomPage for Title, TipText and ErrorText, and on controls declared in the page
''' markup (lstMonth, lstYear, lstFiles, lstRows, btnGetReport, lblResultsTable).
''' </summary>
Public Class frmTopReferrersTo404File
    Inherits CustomPage
#Region "Web Form Designer Generated Code"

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

#Region "Page Load"

    ''' <summary>
    ''' Sets the page text and menu, blocks data loading while the site is busy, and fills the
    ''' selection lists on the first request only.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here

        Title = "Links to 404 Errors"

        'Set Tip
        TipText = "Interactive Reports provide you with a detailed set of information taken from your website's log files. The time required to cross reference the requested data could significantly affect the time it takes for the report to display. Information is based on GMT, not your site's chosen time zone.  For details on this specific report, click [help]."

        'Show Dynamic Menu
        MENU_Functions.BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)
        Dim fStartDate As Date
        Dim fEndDate As Date
        fStartDate = Session("statsStartDate")
        fEndDate = Session("statsEndDate")

        'Check for an action on the Site (ie - Moving, ReProcessing...). This means that the data is inaccessible at this time.
        Dim currSite As RalveLia.Config.ConfigSiteSettings
        ' The current user's siteID is converted to Integer to look up the site settings that
        ' carry CurrentAction.
        currSite = RalveLia.Config.ConfigSiteSettings.GetOne(CType([Global].CurrentUser.siteID, Integer))

        ' An empty action or "paused", compared case-insensitively, lets the page load normally.
        ' Any other value ends loading, including values not listed in the Select, which leave
        ' ErrorText unchanged.
        If currSite.CurrentAction <> "" AndAlso currSite.CurrentAction.ToLower <> "paused" Then
            Select Case currSite.CurrentAction.ToLower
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

            ' Leaving here means the lists are never filled, so no report can be requested while
            ' the site is busy.
            Exit Sub
        End If

        ' Postbacks keep their list contents and selections, and month and year changes are
        ' handled by their own events. loadMonth and loadYears must run before loadPages, because
        ' loadPages reads the selected item of both lists.
        If Not IsPostBack Then
            loadMonth()
            loadYears()
            loadPages()
        End If
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Adds the current year and the three years before it, newest first, then selects the current
    ''' year. For current year Y the list holds Y, Y-1, Y-2, Y-3. Items are appended, so the method
    ''' is meant to run once per page life, as Page_Load does.
    ''' </summary>
    Private Sub loadYears()
        Dim yearEnd As Integer
        Dim yearStart As Integer
        yearEnd = DateTime.Now.Year
        yearStart = yearEnd - 3
        Dim counter As Integer = 0

        For counter = 0 To 3
            Dim itm As New ListItem
            itm.Text = (yearEnd - counter)
            itm.Value = (yearEnd - counter)
            lstYear.Items.Add(itm)
        Next

        counter = 0
        ' Finds the index whose value equals the current year. Because the list starts with that
        ' year, index 0 is selected.
        For Each itm As ListItem In lstYear.Items
            If CDbl(itm.Value) = yearEnd Then
                lstYear.SelectedIndex = counter
                Exit For
            End If
            counter = counter + 1
        Next

    End Sub

    ''' <summary>
    ''' Selects the month item whose value equals the current month number. lstMonth's items come
    ''' from the markup; if none matches, the selection stays as it is.
    ''' </summary>
    Private Sub loadMonth()
        Dim tmpMonth As Integer
        tmpMonth = DateTime.Now.Month

        Dim tmpCount As Integer = 0

        For Each itm As ListItem In lstMonth.Items
            ' Values are compared numerically, so "03" and "3" both match March.
            If CDbl(itm.Value) = tmpMonth Then
                lstMonth.SelectedIndex = tmpCount
                Exit For
            End If
            tmpCount = tmpCount + 1
        Next

    End Sub

    ''' <summary>
    ''' Fills lstFiles with the 404 files for the selected month and year, showing each with its hit
    ''' count, and hides the list and report button when there is nothing to show.
    ''' </summary>
    Private Sub loadPages()

        Dim daysInMonth As Integer
        Dim tmpMonth As Integer
        Dim tmpYear As Integer
        Dim fStartDate As String
        Dim fEndDate As String


        tmpMonth = CType(lstMonth.SelectedItem.Value, Integer)
        tmpYear = CType(lstYear.SelectedItem.Value, Integer)
        ' The end date is the last calendar day of the month, for example 29 for February in a
        ' leap year and 30 for April.
        daysInMonth = System.DateTime.DaysInMonth(tmpYear, tmpMonth)

        Dim tempStartD As Date = New DateTime(tmpYear, tmpMonth, 1)
        fStartDate = EvbeDex.Common.DateTimeHelper.ToString(tempStartD)

        Dim tempEndD As Date = New DateTime(tmpYear, tmpMonth, daysInMonth)
        fEndDate = EvbeDex.Common.DateTimeHelper.ToString(tempEndD)

        Dim currUser As LoggedInUserInfo = [Global].CurrentUser
        Dim userConfig As ConfigUser = ConfigUser.GetOne(CType(currUser.siteID, Integer), currUser.userName, currUser.isAdmin)

        lstFiles.Items.Clear()
        ' The function is asked for 404 URI stems in the date range. Two request patterns are
        ' excluded by the WHERE clause, and rows are ordered by hits.
        Dim sqlString As String = "Select URIStemText,Views,Visits,Hits From fURIStemText404Errors(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) where URIStemText not like '%system32/cmd.exe' and URIStemText not like '%/root.exe' Order by Hits desc"

        'Replace the variables in the string
        sqlString = sqlString.Replace("#!STARTDATE!#", "'" + fStartDate + "'")
        ' Dates are wrapped in single quotes so they reach SQL as string literals. The site ID and
        ' a row count of "0" go in unquoted.
        sqlString = sqlString.Replace("#!ENDDATE!#", "'" + fEndDate + "'")
        sqlString = sqlString.Replace("#!SITEID!#", [Global].CurrentUser.siteID)
        sqlString = sqlString.Replace("#!SELECTNUM!#", "0")

        Dim currSite As ConfigSite = RalveLia.Config.ConfigSite.GetOne(CType([Global].CurrentUser.siteID, Integer))

        Try

            ' The timeout is QueryTimeout multiplied by 60,000, so a constant of 5 passes 300000.
            Dim dtResults As DataTable = ServiceCommunication.ExecuteQuery(currSite.GetServer().IP, sqlString, (SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000))

            Dim tmpRows() As DataRow

            ' An empty filter keeps every row, and the sort on URIStemText makes the dropdown
            ' alphabetical rather than in the query's hit order.
            tmpRows = dtResults.Select("", "URIStemText")
            Dim tmpRow As DataRow

            For Each tmpRow In tmpRows
                Dim lstItem As New ListItem
                lstItem.Text = CStr(tmpRow("URIStemText"))
                ' Long paths are shortened to their first and last 38 characters joined by "...".
                ' A 100-character path becomes 79 characters before the hit count is appended, for
                ' example " (42)".
                If lstItem.Text.Length > 80 Then
                    lstItem.Text = lstItem.Text.Substring(0, 38) & "..." & lstItem.Text.Substring(lstItem.Text.Length - 38, 38)
                End If
                lstItem.Text &= String.Format(" ({0})", tmpRow("Hits"))
                ' The value keeps the full, untruncated path, because generateReport passes it to
                ' the referrer query.
                lstItem.Value = CStr(tmpRow("URIStemText"))
                lstFiles.Items.Add(lstItem)
            Next
            ' With no rows the list and button are hidden so a report cannot be requested for an
            ' empty month.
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
            ' A failed query hides the same controls as an empty result. The message left on the
            ' page is the service-down text assigned last.
            lstFiles.Visible = False
            btnGetReport.Visible = False
            ErrorText = "No data to display. Please select another Month / Year combination."
            ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
        End Try

    End Sub

    ''' <summary>
    ''' Queries the top referrers for the selected file in the selected month, limited to the count
    ''' chosen in lstRows. It renders a chart plus a table, or a placeholder chart and an empty
    ''' table when nothing is returned.
    ''' </summary>
    Private Sub generateReport()

        Dim daysInMonth As Integer
        Dim tmpMonth As Integer
        Dim tmpYear As Integer
        Dim fEndDate As String
        Dim fStartDate As String
        Dim sbDisplay As System.Text.StringBuilder

        tmpMonth = CType(lstMonth.SelectedItem.Value, Integer)
        tmpYear = CType(lstYear.SelectedItem.Value, Integer)
        daysInMonth = System.DateTime.DaysInMonth(tmpYear, tmpMonth)

        Dim tempStartD As Date = New DateTime(tmpYear, tmpMonth, 1)
        fStartDate = EvbeDex.Common.DateTimeHelper.ToString(tempStartD)

        Dim tempEndD As Date = New DateTime(tmpYear, tmpMonth, daysInMonth)
        fEndDate = EvbeDex.Common.DateTimeHelper.ToString(tempEndD)

        Dim currUser As LoggedInUserInfo = [Global].CurrentUser
        Dim userConfig As ConfigUser = ConfigUser.GetOne(CType(currUser.siteID, Integer), currUser.userName, currUser.isAdmin)

        Const sqlString As String = "select * from fTopReferrersFor404Pages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#, #!PAGE!#) Order by Visits desc"
        Dim tmpString2 As String = sqlString

        Dim dView As New DataView
        Dim dView2 As New DataView
        Dim tmpTable As DataTable
        Dim counter As Integer = 0

        sbDisplay = New System.Text.StringBuilder

        Dim currSite As ConfigSite = RalveLia.Config.ConfigSite.GetOne(CType([Global].CurrentUser.siteID, Integer))
        tmpString2 = Replace(tmpString2, "#!SITEID!#", [Global].CurrentUser.siteID)
        tmpString2 = Replace(tmpString2, "#!STARTDATE!#", "'" + fStartDate + "'")
        tmpString2 = Replace(tmpString2, "#!ENDDATE!#", "'" + fEndDate + "'")
        ' The row count is converted to Integer and back to text, so lstRows values must be whole
        ' numbers or the conversion throws before the query runs.
        tmpString2 = Replace(tmpString2, "#!SELECTNUM!#", CType(lstRows.SelectedItem.Value, Integer).ToString())
        ' Single quotes in the path are doubled so a path containing an apostrophe stays inside
        ' the SQL string literal.
        tmpString2 = Replace(tmpString2, "#!PAGE!#", "'" + lstFiles.SelectedItem.Value.Replace("'", "''") + "'")

        Try

            Dim dtTmp As DataTable = ServiceCommunication.ExecuteQuery(currSite.GetServer().IP, tmpString2, (SSWeb.Utility.WebSiteConstants.QueryTimeout * 60 * 1000))
            Dim displayString As String
            ' With zero rows, buildGraphTable is given empty=True so the chart still has ten
            ' zero-height bars to draw.
            If dtTmp.Rows.Count = 0 Then
                tmpTable = buildGraphTable(dtTmp, True)
                displayString = generateNoDataTable(Title, generateChart(True, tmpTable))
            Else
                tmpTable = buildGraphTable(dtTmp)
                displayString = generateTable(dtTmp, Title, generateChart(True, tmpTable))
            End If

            ' The report is wrapped in a centered one-cell table and written to the label as raw
            ' HTML.
            sbDisplay.Append("<Table align='center'>")
            sbDisplay.Append("<tr><td>" & displayString & "</td></tr></table>")
            lblResultsTable.Text = sbDisplay.ToString
            sbDisplay.Length = 0

        Catch ex As Exception
            ' On failure the previous report is cleared so stale results are not shown under the
            ' error.
            lblResultsTable.Text = ""
            ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."

        End Try


    End Sub

    ''' <summary>
    ''' Copies the query's Referrer and Visits into a new table, adds a 1-based rank and a computed
    ''' percentage, and renders it as HTML under a title row and the chart image.
    ''' </summary>
    Private Function generateTable(ByVal dt As DataTable, ByVal rptName As String, ByVal chartURL As String) As String
        Dim sbDisplay As New System.Text.StringBuilder()
        Dim tmpDT As New DataTable("Default")
        Dim tmpCol As New DataColumn
        Dim counter As Integer = 0

        tmpDT.Columns.Add("Rank", GetType(String))
        tmpDT.Columns.Add("Referrer", GetType(String))
        tmpDT.Columns.Add("Visits", GetType(Integer))
        ' The expression is evaluated over all rows of tmpDT. Visits of 50 and 150 sum to 200 and
        ' give 25 and 75.
        tmpDT.Columns.Add("%", GetType(Integer), "Visits * 100 / SUM(Visits)")

        Dim drTemp As DataRow
        For Each dr As DataRow In dt.Rows
            drTemp = tmpDT.NewRow
            ' Rank follows the query's row order, which is Visits descending, so rank 1 is the
            ' referrer with the most visits.
            drTemp.Item("Rank") = counter + 1
            drTemp.Item("Referrer") = dr.Item("Referrer")
            drTemp.Item("Visits") = dr.Item("Visits")
            tmpDT.Rows.Add(drTemp)
            counter = counter + 1
        Next

        'Generate the table
        sbDisplay.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        ' Both header cells span every column, so they stay full width if a column is added.
        sbDisplay.Append("<th class='datatable' align='middle' colspan='" & tmpDT.Columns.Count & "'>" & rptName & "</th></tr><tr>")
        sbDisplay.Append("<tr><td align=center class='datatable' colspan='" & tmpDT.Columns.Count & "'><img src='" & chartURL & "'></td></tr>")

        For Each col As DataColumn In tmpDT.Columns
            ' Only the Referrer heading is left-aligned, to match its left-aligned data cells.
            If col.ColumnName = "Referrer" Then
                sbDisplay.Append("<td align=left Class='innerdatatable'><b>" & col.ColumnName & "</b></td>")
            Else
                sbDisplay.Append("<td align=center Class='innerdatatable'><b>" & col.ColumnName & "</b></td>")
            End If
        Next
        sbDisplay.Append("</tr>")

        Dim maxSplit As Integer
        maxSplit = 91

        For Each tmpRow As DataRow In tmpDT.Rows

            sbDisplay.Append("<tr><td align=center class=datatable>" & tmpRow.Item("Rank") & "</td>")
            ' The referrer is URL-decoded first so escaped characters read normally, then
            ' HTML-encoded so characters such as < and & show as text rather than markup, then
            ' split at 91 characters by Gen_Functions.splitString.
            sbDisplay.Append("<td align=Left class=datatable>" & Gen_Functions.splitString(System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.UrlDecode(CType(tmpRow.Item("Referrer"), String))), maxSplit) & "</td>")
            sbDisplay.Append("<td align=center class=datatable>" & tmpRow.Item("Visits") & "</td>")
            sbDisplay.Append("<td align=center class=datatable>" & tmpRow.Item("%") & "</td></tr>")

        Next

        sbDisplay.Append("</table>")
        Return sbDisplay.ToString

    End Function

    ''' <summary>
    ''' Renders the same layout as generateTable with the title, chart and column headings. No rows
    ''' are added to tmpDT, so no data rows follow the headings.
    ''' </summary>
    Private Function generateNoDataTable(ByVal rptName As String, ByVal chartURL As String) As String
        Dim tmpDT As New DataTable
        Dim counter As Integer = 0
        Dim maxCount As Integer = CType(lstRows.SelectedItem.Value, Integer)
        Dim sbDisplay As New System.Text.StringBuilder()


        tmpDT.Columns.Add("Rank", GetType(String))
        tmpDT.Columns.Add("Referrer", GetType(String))
        tmpDT.Columns.Add("Visits", GetType(Integer))
        tmpDT.Columns.Add("%", GetType(Integer))

        'Generate the table
        sbDisplay.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
        sbDisplay.Append("<th class='datatable' align='middle' colspan='" & tmpDT.Columns.Count & "'>" & rptName & "</th></tr><tr>")
        sbDisplay.Append("<tr><td align=center class='datatable' colspan='" & tmpDT.Columns.Count & "'><img src='" & chartURL & "'></td></tr>")

        For Each col As DataColumn In tmpDT.Columns
            sbDisplay.Append("<td align=center Class='innerdatatable'><b>" & col.ColumnName & "</b></td>")
        Next
        sbDisplay.Append("</tr>")

        For Each tmpRow As DataRow In tmpDT.Rows
            sbDisplay.Append("<tr><td align=center class=datatable>" & tmpRow.Item("Rank") & "</td>")
            sbDisplay.Append("<td align=Left class=datatable>" & tmpRow.Item("Referrer") & "</td>")
            sbDisplay.Append("<td align=center class=datatable>" & tmpRow.Item("Visits") & "</td>")
            sbDisplay.Append("<td align=center class=datatable>" & tmpRow.Item("%") & "</td></tr>")

        Next

        sbDisplay.Append("</table>")
        Return sbDisplay.ToString

    End Function

    ''' <summary>
    ''' Describes one bar series with Rank on the x axis and Visits on the y axis, sized 600 by 200
    ''' to match the 600-wide table, and returns the result of ReportRenderer.generateDefaultChart.
    ''' Callers use that result as an image src.
    ''' </summary>
    Private Function generateChart(ByVal entry As Boolean, ByVal tmpDT As DataTable) As String
        Dim tmpConfig As New RalveLia.Config.ConfigReportGraph

        ' graphItems must hold exactly one item, matching the single-item chart template named
        ' below.
        ReDim tmpConfig.graphItems(0)
        tmpConfig.graphItems(0) = New RalveLia.Config.ConfigReportGraphItem

        tmpConfig.graphItems(0).graphItemName = "Bandwidth by Day"
        tmpConfig.graphItems(0).type = "Bar"
        tmpConfig.graphItems(0).xCordField = "Rank"
        tmpConfig.graphItems(0).xCordName = "Rank"
        tmpConfig.graphItems(0).yCordField = "Visits"
        tmpConfig.graphItems(0).yCordName = "Visits"


        tmpConfig.graphWidth = 600
        tmpConfig.graphHeight = 200

        tmpConfig.chartTemplate = "ChartTemplateDefault1Item.xml"

        Dim tmpString As String = ReportRenderer.generateDefaultChart(tmpConfig, tmpDT, False, -1, False)

        Return tmpString
    End Function

    ''' <summary>
    ''' Produces the chart's data source of at most ten rows. With empty=True it is ten "N/A" rows
    ''' with zero visits. Otherwise it copies the first ten query rows in order, so a four-row
    ''' result yields ranks 1 to 4.
    ''' </summary>
    Private Function buildGraphTable(ByVal dt As DataTable, Optional ByVal empty As Boolean = False) As DataTable

        Dim dtTmp As New DataTable("Default")
        Dim counter As Integer = 0

        If empty Then
            Dim row As DataRow
            dtTmp.Columns.Add("Rank", GetType(String))
            dtTmp.Columns.Add("Referrer", GetType(String))
            dtTmp.Columns.Add("Visits", GetType(Integer))
            dtTmp.Columns.Add("%", GetType(Integer))

            For counter = 0 To 9
                row = dtTmp.NewRow
                row.Item("Rank") = counter + 1
                row.Item("Referrer") = "N/A"
                row.Item("Visits") = 0
                row.Item("%") = 0

                dtTmp.Rows.Add(row)
            Next
        Else
            Dim row As DataRow

            dtTmp.Columns.Add("Rank", GetType(String))
            dtTmp.Columns.Add("Referrer", GetType(String))
            dtTmp.Columns.Add("Visits", GetType(Integer))
            ' The percentage here is relative to the charted rows only, which can differ from the
            ' table's figures when more than ten referrers are returned.
            dtTmp.Columns.Add("%", GetType(Integer), "Visits * 100 / SUM(Visits)")

            For counter = 0 To 9
                ' Guards against results shorter than ten rows, so indexes past the last row are
                ' never read.
                If dt.Rows.Count - 1 >= counter Then
                    row = dtTmp.NewRow
                    row.Item("Rank") = counter + 1
                    row.Item("Referrer") = dt.Rows.Item(counter).Item("Referrer")
                    row.Item("Visits") = dt.Rows.Item(counter).Item("Visits")
                    dtTmp.Rows.Add(row)
                End If
            Next
        End If
        Return dtTmp
    End Function

#End Region

#Region "Control Events"

    Private Sub btnGetReport_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)


    End Sub

    ''' <summary>
    ''' A new month changes the date range, so the file list is rebuilt for it.
    ''' </summary>
    Private Sub lstMonth_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstMonth.SelectedIndexChanged
        loadPages()
    End Sub

    ''' <summary>
    ''' Same as the month change: the file list is rebuilt for the newly selected year.
    ''' </summary>
    Private Sub lstYear_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstYear.SelectedIndexChanged
        loadPages()
    End Sub

    ''' <summary>
    ''' Runs the referrer report for the currently selected file, month, year and row count.
    ''' </summary>
    Private Sub btnGetReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetReport.Click
        generateReport()
    End Sub


#End Region

End Class
End Namespace
