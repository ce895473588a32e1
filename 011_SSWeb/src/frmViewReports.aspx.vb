Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ALSARO.WebControls.Navigation
Imports RalveLia.Config
Imports SSWeb.Utility

Namespace SSWeb
''' <summary>
''' Renders a statistics report chosen by the query string into a label, with calendar controls for
''' the date range and a dropdown for the row count, and can generate the report automatically on
''' first load.
''' </summary>
Public Class frmViewReports
    Inherits CustomPage

    Protected WithEvents WinXpMenu As ASPnetMenu
    Protected WithEvents lblRows As Label
    Protected WithEvents lstRows As DropDownList
    Protected WithEvents pnlDate As Panel
    Protected WithEvents lblAltMenu As Label
    Protected WithEvents btnGetReport As LinkButton
    Protected WithEvents lblResultsTable As Label
    Protected WithEvents calStartDate As CalendarDropDown
    Protected WithEvents PrintButtonLabel As Label
    Protected WithEvents calEndDate As CalendarDropDown

    ''' <summary>
    ''' The two {0:d} placeholders take the imported-log start and end dates from the session and
    ''' show them as short dates.
    ''' </summary>
    Private Const TipText_WithDates As String = "Adjust the date range and click [get report] to view the report.  Logs have been imported for {0:d} through {1:d}.  The time it takes for a report to be generated directly depends on the size and activity of your site."
    Private Const TipText_NoDates As String = "Adjust the date range and click [get report] to view the report.  The time it takes for a report to be generated directly depends on the size and activity of your site."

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
    ''' Handles every request: it sets the tip text from the imported-log range, fills the row
    ''' dropdown and default dates on the first request, and then either disables reporting while
    ''' the site is busy or auto-runs the report.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Response.Redirect with one argument ends the current response, so nothing below runs for
        ' a user who is not logged in.
        If Not [Global].CurrentUser.IsLoggedIn Then Response.Redirect("../../default.aspx")

        ' Called before the session keys "statsStartDate" and "statsEndDate" are read below.
        getStatsDates([Global].CurrentUser.siteID)
        Title = Request.QueryString("SubReportName")

        ' A missing session value converts to Date.MinValue, which the check below treats the same
        ' as the 1900 "no data" date.
        Dim dtStartDate As Date = Session("statsStartDate")
        Dim dtEndDate As Date = Session("statsEndDate")

        If dtStartDate.Date = Date.MinValue.Date Or dtStartDate.Year = 1900 Then
            TipText = TipText_NoDates
        Else
            TipText = String.Format(TipText_WithDates, dtStartDate, dtEndDate)
        End If

        Dim reportType As String = Request.QueryString("ReportType")
        Dim dtEndDate1 As Date = Session("statsEndDate")
        Dim dtStartDate1 As Date = Session("statsStartDate")
        Dim configData As ConfigSettings = AppConfigFile.Settings
        Dim configSite As ConfigSiteSettings = ConfigSiteSettings.GetOne([Global].CurrentUser.siteID)
        Dim dteTodaysDate As Date = Date.Today
        pnlDate.Visible = True
        BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)
        Dim CurrentLoginInfo As LoggedInUserInfo = [Global].CurrentUser
        Dim configUserRow As ConfigUser = ConfigUser.GetOne(CurrentLoginInfo.siteID, CurrentLoginInfo.userName, CurrentLoginInfo.isAdmin)

        ' Runs only on the first request, so a postback neither re-adds dropdown items nor
        ' overwrites the dates the user picked.
        If Not IsPostBack Then
            'default the start and end dates for the calendars display
            If Session("StartDate") = "" Or Session("StartDate") = New Date(1900, 1, 1).Date.ToShortDateString Then
                calStartDate.DateValue = DateAdd(DateInterval.Day, -configUserRow.DefaultReportRangeDays, dteTodaysDate)
                calEndDate.DateValue = Date.Today
            Else
                ' These session values are written by showReport, so a later visit restores the
                ' last range used.
                calStartDate.DateValue = CStr(Session("StartDate"))
                calEndDate.DateValue = CStr(Session("EndDate"))
            End If

            'pull up the row options from the config
            Dim rowOptions() As String
            ' RowOptionsList is a comma-separated list. For example, "10,25,50,0" yields the items
            ' 10, 25, 50 and "All".
            rowOptions = configData.RowOptionsList.Split(","c)

            'build the dropdown
            For Each rowoption As String In rowOptions
                Dim rowItem As New ListItem
                ' Val returns 0 for "0" and also for text with no leading number, and both are
                ' shown as "All" with the value 0.
                If Val(rowoption) = 0 Then
                    rowItem.Text = "All"
                Else
                    rowItem.Text = rowoption
                End If
                rowItem.Value = Val(rowoption)
                lstRows.Items.Add(rowItem)
            Next

            'select the one the user wants
            Dim result As ListItem
            ' Selects the item whose value equals the user's saved DefaultRowCount. If none
            ' matches, no item is marked and the DropDownList falls back to its first item.
            For Each result In lstRows.Items
                If CDbl(result.Value) = configUserRow.DefaultRowCount Then
                    result.Selected = True
                Else
                    result.Selected = False
                End If
            Next
        End If

        ' Any non-empty action other than "paused" disables the report button. An action not
        ' listed below disables it without setting a message.
        If (configSite.CurrentAction <> "" AndAlso configSite.CurrentAction.ToLower <> "paused") Then
            With configSite.CurrentAction.ToLower
                If .Equals("moving") Then
                    ErrorText = "The site is currently being moved. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                ElseIf .Equals("reimporting") Then
                    ErrorText = "Your site is currently re-importing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                ElseIf .Equals("reprocessing") Then
                    ErrorText = "Your site is currently re-processing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                ElseIf .Equals("reprocessing2") Then
                    ErrorText = "Your site is currently re-processing logs and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                ElseIf .Equals("disabled") Then
                    ErrorText = "Your site is currently disabled and data is unavailable. In the meantime you may use any of the functions in the Config area. Please contact support for assistance."
                End If
            End With

            btnGetReport.Enabled = False
        Else
            ' Auto-generation happens only on the first load. It calls the click handler directly,
            ' so the same validation and range checks apply as for a manual click.
            If configUserRow.AutoGenReports And Not IsPostBack Then
                btnGetReport_Click(Me, New ImageClickEventArgs(0, 0))
                If Request.QueryString("SubReportName").StartsWith("Recent Visitor") Then
                    ' The date panel is hidden for sub-reports whose name starts with "Recent
                    ' Visitor".
                    pnlDate.Visible = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resolves the row count, stores the dates in the session, renders the report HTML into
    ''' lblResultsTable and, when needed, saves the resolved row count as the user's new default.
    ''' numRows = -1 means use the user default, 0 means "All", and any other value is capped at
    ''' getMaxRowOption.
    ''' </summary>
    Private Sub showReport(ByVal reportName As String, Optional ByVal startDate As String = "", Optional ByVal endDate As String = "", Optional ByVal numRows As Integer = -1, Optional ByVal custom As Boolean = False)
        'output variables
        Dim subRow As New ConfigReport
        Dim configSetting As ConfigSettings
        Dim custReportCheck As Boolean
        Dim rowOption As String
        Dim defaultRows As Integer
        Dim html As StringBuilder
        Dim defaultRange As Integer
        Dim dtToday As Date
        Dim origStartDate As Date
        Dim overrideRows As Boolean

        Dim CurrentLoginInfo As LoggedInUserInfo = [Global].CurrentUser

        configSetting = AppConfigFile.Settings

        'grab the rows from the configuration settings file
        Dim rows() As String = Split(configSetting.RowOptionsList, ",")

        'get the available user settings
        Dim configUserRow As ConfigUser = ConfigUser.GetOne(CurrentLoginInfo.siteID, CurrentLoginInfo.userName, CurrentLoginInfo.isAdmin)

        'default range --> user default range value
        defaultRange = configUserRow.DefaultReportRangeDays

        dtToday = Date.Today
        ' With a 7-day default range and today the 10th, origStartDate is the 3rd. It is used only
        ' when no startDate is passed.
        origStartDate = DateAdd(DateInterval.Day, -defaultRange, dtToday)

        'default rows --> user default row count
        defaultRows = configUserRow.DefaultRowCount

        html = New StringBuilder

        custReportCheck = False

        'get the date range info
        getStatsDates(configUserRow.SiteID)
        Dim stDate As Date = Session("statsStartDate")
        Dim edDate As Date = Session("statsEndDate")

        'set the start and end dates
        If startDate = "" Then
            ' When startDate is empty, both calendars are reset to the user's default range.
            ' Otherwise the given endDate is used as it stands.
            calStartDate.DateValue = origStartDate
            calEndDate.DateValue = dtToday
        Else
            calStartDate.DateValue = startDate
            calEndDate.DateValue = endDate
        End If
        ' These are the keys Page_Load reads to restore the calendar dates on a later first
        ' request.
        Session("StartDate") = calStartDate.DateValue
        Session("EndDate") = calEndDate.DateValue

        'get the date range info
        Dim dtLogStartDate As Date = calStartDate.DateValue
        Dim dtLogEndDate As Date = calEndDate.DateValue

        ' With the options "10,25,50,0" and a saved default of 30, no option matches. defaultRows
        ' becomes 10, the first option, and that value is saved back to the user.
        If numRows = -1 Then
            For Each rowOption In rows
                If Val(rowOption) = configUserRow.DefaultRowCount Then
                    defaultRows = configUserRow.DefaultRowCount
                    overrideRows = True
                    Exit For
                End If
            Next
            If Not overrideRows Then
                defaultRows = CInt(Val(rows(0)))
                custReportCheck = True
            End If
        ElseIf numRows = 0 Then
            'a row value of 0 in the config file is the "all" option so grab the
            ' maximum count value for the "all" option
            defaultRows = rows(rows.Length - 1)
            custReportCheck = True
        Else
            ' An explicit count is kept only if it is below the maximum option. For example, with
            ' a maximum of 200, a request for 500 or for exactly 200 becomes 200 and is saved as
            ' the new default.
            Dim actMaxRows As Integer = getMaxRowOption()

            'check to see if the selected rows value is more than the max rows for the report.  If it is then
            'change it to be inline with the max report number
            If numRows < actMaxRows Then
                defaultRows = numRows
            Else
                defaultRows = actMaxRows
                custReportCheck = True
            End If
        End If

        ' Saving here changes the item that Page_Load preselects in the row dropdown next time.
        If custReportCheck Then
            configUserRow.DefaultRowCount = defaultRows
            configUserRow.Save()
        End If

        'try getting the report from the stats server
        Try
            ' Any exception from the lookup or the rendering below is handled by the single catch,
            ' which treats it as the statistics service being down.
            subRow = ConfigReport.GetReport(reportName, custom, configUserRow)

            Dim emailLink As String

            emailLink = "frmEmailThisReport.aspx?ReportName=" & reportName & "&ReportType=" & custom & "&StartDate=" & dtLogStartDate & "&EndDate=" & dtLogEndDate & "&NumToShow=" & defaultRows

            'check if the sub-report name contains 'Hour'.  if so then toss hour into the sproc, otherwise send defaultrows
            If subRow.subReportName.IndexOf("Hour") > -1 Then
                html.Append("<table border=0 cellpadding=0 cellspacing=0 align=center>")
                html.Append("<tr><td align=center>")

                'generate the report
                Dim returnString As String
                returnString = ReportRenderer.generateReport(subRow, dtLogStartDate, dtLogEndDate, configUserRow.SiteID, 24, configUserRow)

                html.Append(returnString)
                html.Append("&nbsp;<br><a href='#top' class='normalblack'><font size=1>Top of Page</font></a>")
                html.Append("</td></tr>")

                html.Append("</table>")

                lblResultsTable.Text = html.ToString
            Else
                html.Append("<table border=0 cellpadding=0 cellspacing=0 align=center>")
                html.Append("<tr><td align=center>")

                'generate the report
                Dim returnString As String
                returnString = ReportRenderer.generateReport(subRow, dtLogStartDate, dtLogEndDate, configUserRow.SiteID, defaultRows, configUserRow)
                html.Append(returnString)
                html.Append("&nbsp;<br><a href='#top' class='normalblack'><font size=1>Top of Page</font></a>")
                html.Append("</td></tr>")
                html.Append("</table>")

                lblResultsTable.Text = html.ToString
                ' Clearing the builder has no effect on the label, which already holds the
                ' finished string.
                html.Length = 0
            End If
        Catch ex As Exception
            lblResultsTable.Text = ""
            ErrorText = "The statistics service is down at this time. In the meantime you may use any of the functions in the Config Area. Please contact support for assistance."
            Log.Trace("View Report: " & ex.ToString, "ViewReportsExceptions.log", 1, "", -1)
            pnlDate.Visible = False
            lblRows.Visible = False
            lstRows.Visible = False
            Exit Sub
        End Try

        ' After a successful render, any earlier message is cleared except this exact text. A
        ' message meant to survive a render must match this string character for character.
        If ErrorText <> "" And ErrorText <> "Date was out of the range of available data and was adjusted." Then
            ErrorText = ""
        End If
    End Sub

    ''' <summary>
    ''' Validates the calendar dates, puts them in order, checks them against the imported-log range
    ''' and the per-type day limit, and then calls showReport with the selected row count.
    ''' </summary>
    Private Sub btnGetReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGetReport.Click
        'Done so that if printButtonLabel is shown and button is pressed it will hide it
        PrintButtonLabel.Visible = False
        getStatsDates([Global].CurrentUser.siteID)
        'verify input
        If Not IsDate(calStartDate.DateValue) Then
            ErrorText = "Please select a valid start date"
            Exit Sub
        End If
        If Not IsDate(calEndDate.DateValue) Then
            ErrorText = "Please select a valid end date"
            Exit Sub
        End If

        'Check to see if start date is greater than end date.  If it is then
        'swap them.
        If DateTime.Parse(calStartDate.DateValue) > DateTime.Parse(calEndDate.DateValue) Then
            Dim tempStartDate As String = calEndDate.DateValue
            calEndDate.DateValue = calStartDate.DateValue
            calStartDate.DateValue = tempStartDate
        End If

        '******************************** Error Checking ***************************
        'get the data ranges
        Dim reportType As String = Request.QueryString("ReportType")
        Dim dtEndDate As Date = Session("statsEndDate")
        Dim dtStartDate As Date = Session("statsStartDate")
        Dim dtStartCal As Date = calStartDate.DateValue
        Dim dtEndCal As Date = calEndDate.DateValue

        Dim intLogDiff As Integer = DateDiff(DateInterval.Day, dtStartCal, dtEndCal)

        Dim swapDateBack As Boolean = False

        'Load Arrays from the info files
        Dim configData As ConfigSettings = AppConfigFile.Settings

        'make sure there is data in the database
        If dtStartDate.Date = New Date(1900, 1, 1).Date And dtEndDate.Date = New Date(1900, 1, 1).Date Then
            ErrorText = String.Format("There is no available data yet.  No reports can be run until your log files have been imported.")
            Exit Sub
        End If

        ' The request is rejected only when it misses the imported range entirely. With data from
        ' 1/1 to 3/31, a request for 3/15 to 4/15 still passes.
        If dtEndCal < dtStartDate Or dtStartCal > dtEndDate Then
            ErrorText = String.Format("Date was out of the range of available data.  You should adjust your time range to fall between {0:d} and {1:d}", dtStartDate, dtEndDate)
            Exit Sub
        End If

        ' Only these three ReportType values produce a report. Any other value, or none, does
        ' nothing. "ReportItem" has no day limit.
        Select Case reportType
            Case "ReportItem"
                showReport(Request.QueryString("SubReportName"), calStartDate.DateValue, calEndDate.DateValue, CInt(lstRows.SelectedItem.Value), False)
            Case "Custom"
                Dim actualDiff As Integer
                Dim maxDays As Integer

                ' DateDiff counts day boundaries, so the 1st to the 31st gives 30. With a limit of
                ' 30 this is allowed, because only a difference greater than the limit is refused.
                actualDiff = DateDiff(DateInterval.Day, dtStartCal, dtEndCal)
                maxDays = configData.DefaultCustomReportDayRange

                If actualDiff > maxDays Then
                    ErrorText = "Custom reports are limited to displaying " & CStr(maxDays) & " days of data.  Please adjust your dates accordingly."
                Else
                    ' The True flag makes showReport look the report up as a custom report. The
                    ' "ReportItem" and "Standard" cases pass False.
                    showReport(Request.QueryString("SubReportName"), calStartDate.DateValue, calEndDate.DateValue, CInt(lstRows.SelectedItem.Value), True)
                End If
            Case "Standard"
                Dim actualDiff As Integer
                Dim maxDays As Integer

                actualDiff = DateDiff(DateInterval.Day, dtStartCal, dtEndCal)
                maxDays = configData.DefaultStandardReportDayRange

                If actualDiff > maxDays Then
                    ErrorText = "Standard reports are limited to displaying " & CStr(maxDays) & " days of data.  Please adjust your dates accordingly."
                Else
                    showReport(Request.QueryString("SubReportName"), calStartDate.DateValue, calEndDate.DateValue, CInt(lstRows.SelectedItem.Value), False)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Sends the browser to the email-report page without passing any report parameters.
    ''' Response.Redirect ends the current response.
    ''' </summary>
    Private Sub EmailReportButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Response.Redirect("frmEmailThisReport.aspx")
    End Sub
End Class
End Namespace
