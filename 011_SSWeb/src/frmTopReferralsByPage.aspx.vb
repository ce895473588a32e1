' This page reports which referrers brought visits to one chosen page of the user's site during a
' chosen month. On the first request, Page_Load checks the site's processing state, then selects
' the month, fills the years and calls loadPages. loadPages asks the statistics server for the
' pages that have data in that month. Changing the month or year reruns loadPages. The report
' button calls generateReport, which queries referrers for the selected page and row count. It
' then renders an HTML table and a top-ten bar chart into lblResultsTable.
#Region "   Namespace Imports "

Imports System.ComponentModel
Imports System.Text
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports RalveLia
Imports SSWeb.Utility.WebSiteConstants

#End Region



Namespace SSWeb
Public Class frmTopReferralsByPage
	Inherits CustomPage

	Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu

	''' <summary>
	''' Code never adds month items; loadMonth only selects among the existing ones. Their values
	''' must convert to whole numbers from 1 to 12, because loadPages and generateReport pass them
	''' to CInt and to the DateTime constructor.
	''' </summary>
	Protected WithEvents lstMonth As DropDownList
	Protected WithEvents lstYear As DropDownList
	Protected WithEvents lstRows As DropDownList
	''' <summary>
	''' Each item's value holds the full page URI, while its text may be shortened; generateReport
	''' puts the value into the report query.
	''' </summary>
	Protected WithEvents lstFiles As DropDownList
	Protected WithEvents btnGetReport As LinkButton

	Protected WithEvents lblResultsTable As Label
	Protected WithEvents lblHiddenErrorNum As Label
	Protected WithEvents lblAltMenu As Label
	Protected WithEvents lblHiddenType As Label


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

		Title = "Initial Referrals By Page"
		TipText = "Interactive Reports provide you with a detailed set of information taken from your website's log files. The time required to cross reference the requested data could significantly affect the time it takes for the report to display. " & _
		  "Information is based on GMT, not your site's chosen time zone.  For details on this specific report, click [help]."

		'------------------------------------------------------------------------
		'	Build Dynamic Menu, Auth user for this page, 
		'	Param: 
		'		Menu, strPageName, Master Menu, AltMenu Holder Label
		'	ByRef:
		'------------------------------------------------------------------------

		BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)

		Dim startDate As Date = CDate(Session("statsStartDate"))
		Dim endDate As Date = CDate(Session("statsEndDate"))
		'------------------------------------------------------------------------
		'	Check for Log Status or Pause.
		'------------------------------------------------------------------------
		Dim webConfig As RalveLia.Config.ConfigSiteSettings

		' Settings are looked up by the current user's site ID, and CurrentAction carries the
		' site's maintenance state.
		webConfig = Config.ConfigSiteSettings.GetOne(CInt(CurrentUser.siteID))

		' An empty action means normal operation. The comparisons use ToLower, so they ignore
		' case. "paused" does nothing here, so the page still loads its lists.
		If webConfig.CurrentAction <> "" Then
			If webConfig.CurrentAction.ToLower = "paused" Then
			Else  ' Moving, Re-importing or in the process of Re-Processing Logs.
				' Any other non-empty action returns early. Unrecognised values leave ErrorText as
				' it was but still reach the Exit Sub.
				Select Case webConfig.CurrentAction.ToLower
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
				' Returning here on a first request skips filling the dropdowns, so no page list
				' or report button data is offered.
				Exit Sub
			End If
		End If


		' Lists are filled only on the first request; after that they keep their items through
		' view state. Month and year must be selected before loadPages, which reads both
		' selections.
		If Not IsPostBack Then
			loadMonth()
			loadYears()
			loadPages()
		End If

	End Sub

	'********************************************************
	'Procedure: loadYears
	'Purpose:   Loads the years dropdown list, selects the current year as selected item
	'Inputs:    none
	'Returns:   none
	'********************************************************
	Private Sub loadYears()

		Dim tmpDateStart As Integer
		Dim tmpBaseCurrentYear As Integer = DateTime.Now.Year
		tmpDateStart = tmpBaseCurrentYear - 3
		Dim i As Integer = 0
		' Four years are added, newest first: if the current year is Y, the list holds Y, Y-1,
		' Y-2, Y-3.
		For i = 0 To 3
			Dim tmpItem As New ListItem
			tmpItem.Text = CStr(tmpBaseCurrentYear - i)
			tmpItem.Value = CStr(tmpBaseCurrentYear - i)
			lstYear.Items.Add(tmpItem)
		Next

		'to set "current year" as default
		Dim tempListItem As ListItem
		' The current year is the first item added, so this search ends at index 0.
		i = 0
		For Each tempListItem In lstYear.Items
			If CDbl(tempListItem.Value) = tmpBaseCurrentYear Then
				lstYear.SelectedIndex = i
				Exit For
			Else
				i = i + 1
			End If
		Next

	End Sub

	'********************************************************
	'Procedure: loadMonth
	'Purpose:   Loads the months dropdown list, selects the current month as selected item
	'Inputs:    none
	'Returns:   none
	'********************************************************
	Private Sub loadMonth()
		' Uses the server clock's month. If no item's value equals it, the existing selection is
		' left unchanged.
		Dim tmpBaseCurrentMonth As Integer = DateTime.Now.Month
		Dim i As Integer = 0

		'to set "current month" as default
		Dim tempListItem As ListItem
		For Each tempListItem In lstMonth.Items
			If CDbl(tempListItem.Value) = tmpBaseCurrentMonth Then
				lstMonth.SelectedIndex = i
				Exit For
			Else
				i = i + 1
			End If
		Next
	End Sub

	'********************************************************
	'Procedure: loadPages
	'Purpose:   Loads pages based on selected month and year
	'Inputs:    none
	'Returns:   none
	'********************************************************
	Private Sub loadPages()
		Dim strBaseQuery As String
		Dim tmpReader As DataTable
		Dim tmpRow As DataRow

		Dim tmpMonth As Integer = CInt(lstMonth.SelectedItem.Value)
		Dim tmpYear As Integer = CInt(lstYear.SelectedItem.Value)
		' The range runs from the 1st to the last day of the month. For example, February in a
		' leap year gives 29, so the end date is the 29th.
		Dim tmpDaysInMonth As Integer = System.DateTime.DaysInMonth(tmpYear, tmpMonth)
		' Both dates are turned into text by the helper and then wrapped in single quotes as SQL
		' string literals.
		Dim tmpStartDate As String = EvbeDex.Common.DateTimeHelper.ToString(New DateTime(tmpYear, tmpMonth, 1))
		Dim tmpEndDate As String = EvbeDex.Common.DateTimeHelper.ToString(New DateTime(tmpYear, tmpMonth, tmpDaysInMonth))

		Dim userInfo As LoggedInUserInfo = CurrentUser
		Dim currentConfigUser As Config.ConfigUser = Config.ConfigUser.GetOne(CInt(userInfo.siteID), userInfo.userName, userInfo.isAdmin)

		' Clearing first keeps repeated month or year changes from appending duplicate pages.
		lstFiles.Items.Clear()
		' Placeholders are filled by plain text replacement. The site ID goes in unquoted, and the
		' row-count argument is fixed at 0.
		strBaseQuery = "Select URIStemText,Views,Visits From fTopPages(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#) Order by URIStemText"
		strBaseQuery = strBaseQuery.Replace("#!STARTDATE!#", "'" & tmpStartDate & "'")
		strBaseQuery = strBaseQuery.Replace("#!ENDDATE!#", "'" & tmpEndDate & "'")
		strBaseQuery = strBaseQuery.Replace("#!SITEID!#", CurrentUser.siteID)
		strBaseQuery = strBaseQuery.Replace("#!SELECTNUM!#", CStr(0))

		Dim myConfig As Config.ConfigSite = Config.ConfigSite.GetOne(CInt(CurrentUser.siteID))

		Try
			' QueryTimeout is treated as minutes and converted to milliseconds; a value of 2 gives
			' 120000.
			tmpReader = ServiceCommunication.ExecuteQuery(myConfig.GetServer().IP, strBaseQuery, CInt(QueryTimeout * 60 * 1000))

			' An empty filter selects every row, and the sort argument orders them by URI.
			For Each tmpRow In tmpReader.Select("", "URIStemText")
				Dim myItem As New ListItem

				myItem.Text = CStr(tmpRow("URIStemText"))
				' URIs longer than 80 characters keep their first 38 and last 38 characters around
				' "...", which gives 79 characters. For a 100-character URI, that is characters
				' 0–37, "...", then 62–99.
				If myItem.Text.Length > 80 Then
					myItem.Text = myItem.Text.Substring(0, 38) & "..." & myItem.Text.Substring(myItem.Text.Length - 38, 38)
				End If

				myItem.Value = CStr(tmpRow("URIStemText"))

				lstFiles.Items.Add(myItem)

			Next
			' The list and the button are shown only when at least one page came back, so a report
			' can't be requested for an empty list.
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
			' This second assignment replaces the one above it, so on any query failure the user
			' sees the service-down message.
			ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
		End Try

	End Sub

	'********************************************************
	'Procedure: generateReport
	'Purpose:   Executes query based on user selections and calls method to generate table to display
	'Inputs:    None
	'Returns:   none
	'********************************************************
	Private Sub generateReport()
		Dim strResultsTable As String

		Dim strQuery As String
		Dim orderByView As DataView
		Dim QueryView As DataView
		Dim tmpResults As DataTable
		Dim rowCount As Integer

		Dim tmpMonth As Integer = CInt(lstMonth.SelectedItem.Value)
		Dim tmpYear As Integer = CInt(lstYear.SelectedItem.Value)
		Dim tmpDaysInMonth As Integer = System.DateTime.DaysInMonth(tmpYear, tmpMonth)
		Dim tmpStartDate As String = EvbeDex.Common.DateTimeHelper.ToString(New DateTime(tmpYear, tmpMonth, 1))
		Dim tmpEndDate As String = EvbeDex.Common.DateTimeHelper.ToString(New DateTime(tmpYear, tmpMonth, tmpDaysInMonth))

		Dim userInfo As LoggedInUserInfo = CurrentUser
		Dim currentConfigUser As Config.ConfigUser = Config.ConfigUser.GetOne(CInt(userInfo.siteID), userInfo.userName, userInfo.isAdmin)

		' The page title doubles as the report heading passed to the table builders.
		Dim reportType As String = Title

		strQuery = "select * from fTopReferrersByPage(#!SITEID!#, #!STARTDATE!#, #!ENDDATE!#, #!SELECTNUM!#, #!PAGE!#) Order by Visits desc"
		orderByView = New DataView
		QueryView = New DataView
		rowCount = 0

		Dim tmpSQL As New StringBuilder
		' need entire dataset to be stored here to use in entire report
		Dim configSiteSettings As Config.ConfigSite

		configSiteSettings = Config.ConfigSite.GetOne(CInt(CurrentUser.siteID))

		strQuery = Replace(strQuery, "#!SITEID!#", CurrentUser.siteID)
		strQuery = Replace(strQuery, "#!STARTDATE!#", "'" & tmpStartDate & "'")
		strQuery = Replace(strQuery, "#!ENDDATE!#", "'" & tmpEndDate & "'")
		' The row count goes through CInt, so only a number can end up in the query text.
		strQuery = Replace(strQuery, "#!SELECTNUM!#", CStr(CInt(lstRows.SelectedItem.Value)))
		' Single quotes in the page value are doubled to keep it one SQL string literal; a'b.html
		' becomes 'a''b.html'.
		strQuery = Replace(strQuery, "#!PAGE!#", "'" & Replace(lstFiles.SelectedItem.Value, "'", "''") & "'")
		Try

			tmpResults = ServiceCommunication.ExecuteQuery(configSiteSettings.GetServer().IP, strQuery, CInt(QueryTimeout * 60 * 1000))
			' With no rows, the chart gets ten placeholder rows and the table shows only its
			' title, chart and column headings.
			If tmpResults.Rows.Count = 0 Then
				Dim tmpNoDataDT As DataTable = buildGraphTable(tmpResults, True)
				strResultsTable = generateNoDataTable(reportType, generateChart(True, tmpNoDataDT))
			Else
				Dim TmpDT As DataTable = buildGraphTable(tmpResults)
				strResultsTable = generateTable(tmpResults, reportType, generateChart(True, TmpDT))
			End If

			' The report is wrapped in a centred outer table. Resetting Length empties the
			' builder.
			tmpSQL.Append("<Table align='center'>")
			tmpSQL.Append("<tr><td>" & strResultsTable & "</td></tr></table>")
			lblResultsTable.Text = tmpSQL.ToString()
			tmpSQL.Length = 0
		Catch ex As Exception
			' On failure, any previous report is cleared and the exception goes to the trace
			' output.
			lblResultsTable.Text = ""
			System.Diagnostics.Trace.WriteLine(ex.ToString())
			ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."

		End Try
	End Sub

	''' <summary>
	''' Copies every result row into a four-column table with a 1-based Rank. It then writes HTML
	''' with a title row, a chart row spanning all columns, a heading row and one row per referrer.
	''' </summary>
	Private Function generateTable(ByVal dt As DataTable, ByVal rptName As String, ByVal chartURL As String) As String
		Dim tmpSQL As New StringBuilder
		Dim tmpRow As DataRow
		Dim tmpDT As DataTable
		Dim tmpCol As DataColumn
		Dim boldCount As Integer = 0
		Dim aCount As Integer

		tmpDT = New DataTable("Default")
		tmpCol = New DataColumn

		'Build table
		boldCount = 0
		tmpDT.Columns.Add("Rank", GetType(String))
		tmpDT.Columns.Add("Referrer", GetType(String))
		tmpDT.Columns.Add("Visits", GetType(Integer))
		' An expression column computes each row's share of the total visits in this table. For
		' example, visits of 30, 50 and 20 give 30, 50 and 20.
		tmpDT.Columns.Add("%", GetType(Integer), "Visits * 100 / SUM(Visits)")

		For Each tmpRow In dt.Rows
			Dim myRow As DataRow = tmpDT.NewRow()
			myRow("Rank") = boldCount + 1
			myRow("Referrer") = tmpRow("Referrer")
			myRow("Visits") = tmpRow("Visits")
			tmpDT.Rows.Add(myRow)
			boldCount += 1
		Next
		tmpSQL.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
		tmpSQL.Append("<th class='datatable' align='middle' colspan='" & tmpDT.Columns.Count & "'>" & rptName & "</th></tr><tr>")

		tmpSQL.Append("<tr><td align=center class='datatable' colspan='" & tmpDT.Columns.Count & "'><img src='" & chartURL & "'></td></tr>")

		For Each tmpCol In tmpDT.Columns
			' The Referrer heading is left-aligned to match its data cells; the other columns are
			' centred.
			If tmpCol.ColumnName = "Referrer" Then
				tmpSQL.Append("<td align=left Class='innerdatatable'><b>" & tmpCol.ColumnName & "</b></td>")
			Else
				tmpSQL.Append("<td align=center Class='innerdatatable'><b>" & tmpCol.ColumnName & "</b></td>")
			End If
		Next

		tmpSQL.Append("</tr>")


		' Rest of the table
		aCount = 91
		For Each tmpRow In tmpDT.Rows
			tmpSQL.Append("<tr><td align=center class=datatable>" & tmpRow("Rank") & "</td>")
			' The referrer is URL-decoded first, then HTML-encoded, so decoded characters display
			' as text rather than markup. The result is passed to splitString together with
			' aCount, which is 91.
			tmpSQL.Append("<td align=Left class=datatable>" & splitString(HttpUtility.HtmlEncode(System.Web.HttpUtility.UrlDecode(CStr(tmpRow("Referrer")))), aCount) & "</td>")
			tmpSQL.Append("<td align=center class=datatable>" & tmpRow("Visits") & "</td>")
			tmpSQL.Append("<td align=center class=datatable>" & tmpRow("%") & "</td></tr>")
		Next

		tmpSQL.Append("</table>")
		Return tmpSQL.ToString()
	End Function

	''' <summary>
	''' Builds the same columns as generateTable but never adds rows. The output is only the title,
	''' the placeholder chart and the column headings.
	''' </summary>
	Private Function generateNoDataTable(ByVal rptName As String, ByVal chartUrl As String) As String
		Dim tmpSQL As New StringBuilder
		Dim tmpRow As DataRow
		Dim tmpDT As DataTable
		Dim tmpCol As DataColumn
		Dim boldCount As Integer = 0
		Dim maxrows As Integer

		tmpDT = New DataTable

		'Build table
		boldCount = 0

		maxrows = CInt(lstRows.SelectedItem.Value)

		' Build columns
		' Create New Columns'
		tmpDT.Columns.Add("Rank", GetType(String))
		tmpDT.Columns.Add("Referrer", GetType(String))
		tmpDT.Columns.Add("Visits", GetType(Integer))
		tmpDT.Columns.Add("%", GetType(Integer))

		tmpSQL.Append("<table class='datatable' cellSpacing='0' align='center' width='600'><tr>")
		tmpSQL.Append("<th class='datatable' align='middle' colspan='" & tmpDT.Columns.Count & "'>" & rptName & "</th></tr><tr>")

		tmpSQL.Append("<tr><td align=center class='datatable' colspan='" & tmpDT.Columns.Count & "'><img src='" & chartUrl & "'></td></tr>")

		For Each tmpCol In tmpDT.Columns
			tmpSQL.Append("<td align=center Class='innerdatatable'><b>" & tmpCol.ColumnName & "</b></td>")
		Next

		tmpSQL.Append("</tr>")

		' Rest of the table
		For Each tmpRow In tmpDT.Rows
			tmpSQL.Append("<tr><td align=center class=datatable>" & tmpRow("Rank") & "</td>")
			tmpSQL.Append("<td align=Left class=datatable>" & tmpRow("Referrer") & "</td>")
			tmpSQL.Append("<td align=center class=datatable>" & tmpRow("Visits") & "</td>")
			tmpSQL.Append("<td align=center class=datatable>" & tmpRow("%") & "</td></tr>")
		Next

		tmpSQL.Append("</table>")
		Return tmpSQL.ToString()
	End Function

	''' <summary>
	''' Describes one bar series with Rank on the x axis and Visits on the y axis, sized 600 by 200,
	''' using the named template. The string that generateDefaultChart returns is used as the img
	''' src.
	''' </summary>
	Private Function generateChart(ByVal entry As Boolean, ByVal tmpDT As DataTable) As String
		Dim tmpRptGraph As New Config.ConfigReportGraph
		Dim tmpGraphItems(0) As Config.ConfigReportGraphItem
		tmpGraphItems(0) = New Config.ConfigReportGraphItem
		tmpRptGraph.graphItems = tmpGraphItems
		tmpGraphItems(0).graphItemName = "Bandwidth by Day"
		tmpGraphItems(0).type = "Bar"
		tmpGraphItems(0).xCordField = "Rank"
		tmpGraphItems(0).xCordName = "Rank"
		tmpGraphItems(0).yCordField = "Visits"
		tmpGraphItems(0).yCordName = "Visits"

		tmpRptGraph.graphWidth = 600
		tmpRptGraph.graphHeight = 200
		tmpRptGraph.chartTemplate = "ChartTemplateDefault1Item.xml"

		Return generateDefaultChart(tmpRptGraph, tmpDT, False, -1, False)
	End Function

	''' <summary>
	''' Prepares the chart's data, which is at most ten rows, while generateTable lists every result
	''' row.
	''' </summary>
	Private Function buildGraphTable(ByVal dt As DataTable, Optional ByVal empty As Boolean = False) As DataTable
		Dim returnTable As DataTable
		Dim tmpdr As DataRow
		Dim rowCount As Integer

		returnTable = New DataTable("Default")
		rowCount = 0

		' In the empty case, ranks 1 to 10 are filled with "N/A" and zero visits so the chart
		' still has ten bars to draw.
		If empty Then
			returnTable.Columns.Add("Rank", GetType(String))
			returnTable.Columns.Add("Referrer", GetType(String))
			returnTable.Columns.Add("Visits", GetType(Integer))
			returnTable.Columns.Add("%", GetType(Integer))

			For rowCount = 0 To 9
				tmpdr = returnTable.NewRow()
				tmpdr.Item("Rank") = rowCount + 1
				tmpdr.Item("Referrer") = "N/A"
				tmpdr.Item("Visits") = 0
				tmpdr.Item("%") = 0
				returnTable.Rows.Add(tmpdr)
			Next
			Return returnTable
		End If

		returnTable.Columns.Add("Rank", GetType(String))
		returnTable.Columns.Add("Referrer", GetType(String))
		returnTable.Columns.Add("Visits", GetType(Integer))
		' Here the percentage is taken over only the rows copied into this table, not over the
		' full result.
		returnTable.Columns.Add("%", GetType(Integer), "Visits * 100 / SUM(Visits)")

		' Rows are taken in query order, which is highest visits first. With 4 results, ranks 1–4
		' are filled; with 25, only the first 10.
		For rowCount = 0 To CInt(10 - 1)
			If dt.Rows.Count - 1 >= rowCount Then
				tmpdr = returnTable.NewRow()
				tmpdr.Item("Rank") = rowCount + 1
				tmpdr.Item("Referrer") = dt.Rows(rowCount).Item("Referrer")
				tmpdr.Item("Visits") = dt.Rows(rowCount).Item("Visits")
				returnTable.Rows.Add(tmpdr)
			End If
		Next
		Return returnTable
	End Function

	Private Sub btnGetReport_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs)
	End Sub

	''' <summary>
	''' Reloading the pages keeps the page list in step with the newly chosen month.
	''' </summary>
	Private Sub lstMonth_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstMonth.SelectedIndexChanged
		loadPages()
	End Sub

	''' <summary>
	''' The same reload runs for a year change, since both selections set the date range.
	''' </summary>
	Private Sub lstYear_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstYear.SelectedIndexChanged
		loadPages()
	End Sub

	''' <summary>
	''' The report is generated only on this click, using the current month, year, row count and
	''' page selections.
	''' </summary>
	Private Sub btnGetReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGetReport.Click
		generateReport()
	End Sub

End Class
End Namespace
