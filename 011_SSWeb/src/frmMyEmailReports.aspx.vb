' Shows and saves the signed-in user's emailed-report settings: up to three email addresses and,
' for each report the user can access, daily, weekly or monthly delivery plus a show-charts
' option. Page_Load routes on the Action query value. "Add" turns the posted checkbox keys into
' new scheduled-report entries, validates the addresses, saves the user and redirects to "Saved".
' "Saved" shows a success message, and any other value just draws the form. buildForm reloads the
' user from storage and writes the whole form as HTML into lblResults, naming each checkbox with
' the same prefix, frequency and report-name pattern that Page_Load parses. Frequencies are stored
' as the day counts 1, 7 and 30 in both directions.
Imports System
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Windows.Forms
Imports EvbeDex.Common
Imports nsoftware.IPWorks
Imports EvbeDex.Licensing
Imports EvbeDex.Web.Controls
Imports System.Web
Imports System.Web.HttpServerUtility
Imports RalveLia.Config
Imports SSWeb.Utility


Namespace SSWeb
    ''' <summary>
    ''' Page class that relies on the inherited TipText, ErrorText and ResultSuccess members to show
    ''' messages around the generated form.
    ''' </summary>
    Public Class frmMyEmailReports
        Inherits CustomPage

        ''' <summary>
        ''' Menu control that MENU_Functions.BuildDynamicMenu fills on every request.
        ''' </summary>
        Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
        ''' <summary>
        ''' Label passed to BuildDynamicMenu together with the menu.
        ''' </summary>
        Protected WithEvents lblAltMenu As System.Web.UI.WebControls.Label
        Protected WithEvents LinkButton1 As System.Web.UI.WebControls.LinkButton
        ''' <summary>
        ''' Receives the complete form markup that buildForm builds, so the email boxes and report
        ''' checkboxes exist only as this generated HTML.
        ''' </summary>
        Protected WithEvents lblResults As System.Web.UI.WebControls.Label

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub
        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Handles the save round trip and the plain display, driven by the Action query value
        ''' rather than by IsPostBack.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Title = "My Email Reports"
            ' Only Enterprise functionality may use the page; any other licence level is
            ' redirected before user data is read.
            If Licensing.Functionality <> FunctionalityKeyType.Enterprise Then Response.Redirect("../../frmCustomerWelcome.aspx")


            Dim sUserName As String = Request.QueryString("UserName")
            Dim customReportNumber As Integer
            Dim fullReportBuilder As StringBuilder
            ' The user record, looked up by the signed-in user's site ID, name and admin flag; on
            ' "Add" its email fields and ScheduledReports are overwritten and saved.
            Dim user As ConfigUser = ConfigUser.GetOne(CType([Global].CurrentUser.siteID, Integer), [Global].CurrentUser.userName, [Global].CurrentUser.isAdmin)
            customReportNumber = 0
            fullReportBuilder = New StringBuilder
            Dim aScheduledReports As New ArrayList


            ' The menu is rebuilt on every request, postback or not.
            MENU_Functions.BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)

            ' Tip and error text are reset only on first load, so messages set during a postback
            ' are not cleared.
            If Not IsPostBack Then
                TipText = "You may select as many Standard Reports or Custom Reports as you wish to have emailed to you. Email reports are sent on either a Daily, Weekly, or Monthly basis. "
                ErrorText = ""
            End If

            Try
                ' The schedule is rebuilt entirely from the posted form, and nothing from the
                ' previously saved schedule carries over, so a report stays scheduled only if it
                ' is ticked again on each save.
                If Request.QueryString("Action") = "Add" Then
                    ' The same report list that buildForm draws, so every checkbox on the form has
                    ' a report to match against here.
                    Dim reports() As ConfigReport = ConfigReport.GetAllReports(user)
                    Dim addedScheduledReport As Boolean = False

                    For Each report As ConfigReport In reports
                        ' Spaces are removed to match the checkbox names. buildForm
                        ' attribute-encodes the name, but browsers decode attribute values before
                        ' posting, so the posted key carries the plain name.
                        Dim reportName As String = Replace(report.subReportName, " ", "")
                        '"chkCust" & reportName & Frequency
                        For Each reportNameInput As String In Request.Form.Keys
                            If (reportNameInput.StartsWith("chkCust")) Then
                                ' IndexOf is only a substring test. For reports "Sales" and
                                ' "SalesTotal", the key "chkCustDailySalesTotal" passes for both,
                                ' and the exact comparisons below keep only the SalesTotal match.
                                ' ShowChart keys also pass here but equal none of the three
                                ' frequency names, so their entry is discarded.
                                If (reportNameInput.IndexOf(reportName) > -1) Then
                                    ' A fresh entry is created per key, so a report ticked both
                                    ' daily and weekly produces two separate entries. A key can
                                    ' equal at most one of the three names below, so each entry is
                                    ' added at most once.
                                    Dim ascheduledreport As New ConfigScheduledReport
                                    ascheduledreport.SubReportName = report.subReportName

                                    ' Daily is stored as Frequency 1, with Day set to today and
                                    ' Custom True. For example, custom report "Daily Sales" ticked
                                    ' daily posts "chkCustDailyDailySales" with value "ON".
                                    If (reportNameInput = "chkCustDaily" & reportName AndAlso Request.Form("chkCustDaily" & reportName) = "ON") Then
                                        ascheduledreport.Frequency = 1
                                        ascheduledreport.Day = DateTime.Today
                                        ascheduledreport.Custom = True
                                        ' Show Charts is a single box per report, so its state is
                                        ' copied onto every frequency entry created for that
                                        ' report.
                                        If (Request.Form("chkCustShowChart" & reportName) = "ON") Then
                                            ascheduledreport.ShowCharts = True
                                        Else
                                            ascheduledreport.ShowCharts = False
                                        End If
                                        aScheduledReports.Add(ascheduledreport)
                                        addedScheduledReport = True
                                    End If
                                    ' Weekly is stored as Frequency 7, which buildForm maps back
                                    ' to the weekly box.
                                    If (reportNameInput = "chkCustWeekly" & reportName AndAlso Request.Form("chkCustWeekly" & reportName) = "ON") Then
                                        ascheduledreport.Frequency = 7
                                        ascheduledreport.Day = DateTime.Today
                                        ascheduledreport.Custom = True
                                        If (Request.Form("chkCustShowChart" & reportName) = "ON") Then
                                            ascheduledreport.ShowCharts = True
                                        Else
                                            ascheduledreport.ShowCharts = False
                                        End If
                                        aScheduledReports.Add(ascheduledreport)
                                        addedScheduledReport = True
                                    End If
                                    ' Monthly is stored as Frequency 30, which buildForm maps back
                                    ' to the monthly box.
                                    If (reportNameInput = "chkCustMonthly" & reportName AndAlso Request.Form("chkCustMonthly" & reportName) = "ON") Then
                                        ascheduledreport.Frequency = 30
                                        ascheduledreport.Day = DateTime.Today
                                        ascheduledreport.Custom = True
                                        If (Request.Form("chkCustShowChart" & reportName) = "ON") Then
                                            ascheduledreport.ShowCharts = True
                                        Else
                                            ascheduledreport.ShowCharts = False
                                        End If
                                        aScheduledReports.Add(ascheduledreport)
                                        addedScheduledReport = True
                                    End If
                                End If
                            ElseIf (reportNameInput.StartsWith("chkStd")) Then
                                ' Standard reports use the same matching as custom ones, with the
                                ' "chkStd" prefix and Custom False; Today here is the same date
                                ' value as DateTime.Today above.
                                If (reportNameInput.IndexOf(reportName) > -1) Then
                                    Dim ascheduledreport As New ConfigScheduledReport
                                    ascheduledreport.SubReportName = report.subReportName
                                    If (reportNameInput = "chkStdDaily" & reportName AndAlso Request.Form("chkStdDaily" & reportName) = "ON") Then
                                        ascheduledreport.Frequency = 1
                                        ascheduledreport.Day = Today
                                        ascheduledreport.Custom = False

                                        If (Request.Form("chkStdShowChart" & reportName) = "ON") Then
                                            ascheduledreport.ShowCharts = True
                                        Else
                                            ascheduledreport.ShowCharts = False
                                        End If
                                        aScheduledReports.Add(ascheduledreport)
                                        addedScheduledReport = True
                                    End If
                                    If (reportNameInput = "chkStdWeekly" & reportName AndAlso Request.Form("chkStdWeekly" & reportName) = "ON") Then
                                        ascheduledreport.Frequency = 7
                                        ascheduledreport.Day = Today
                                        ascheduledreport.Custom = False

                                        If (Request.Form("chkStdShowChart" & reportName) = "ON") Then
                                            ascheduledreport.ShowCharts = True
                                        Else
                                            ascheduledreport.ShowCharts = False
                                        End If
                                        aScheduledReports.Add(ascheduledreport)
                                        addedScheduledReport = True
                                    End If
                                    If (reportNameInput = "chkStdMonthly" & reportName AndAlso Request.Form("chkStdMonthly" & reportName) = "ON") Then
                                        ascheduledreport.Frequency = 30
                                        ascheduledreport.Day = Today
                                        ascheduledreport.Custom = False

                                        If (Request.Form("chkStdShowChart" & reportName) = "ON") Then
                                            ascheduledreport.ShowCharts = True
                                        Else
                                            ascheduledreport.ShowCharts = False
                                        End If
                                        aScheduledReports.Add(ascheduledreport)
                                        addedScheduledReport = True
                                    End If
                                End If
                            End If
                        Next
                    Next
                    ' Addresses are checked only when at least one report was ticked. On a failure
                    ' the message is set and the form is redrawn from the stored settings, so
                    ' nothing is saved and the posted ticks and addresses are not shown again.
                    If (addedScheduledReport) Then
                        ' Address 1 is required and is tested for emptiness before its format;
                        ' addresses 2 and 3 are optional but are validated when non-empty.
                        If (Request.Form("txtEmail1") = "") Then
                            ErrorText = "No email address entered. Please enter an email address to send the report(s) to."
                            buildForm()
                            Exit Sub
                        End If
                        Dim sEmail1 As String = Request.Form("txtEmail1")
                        Dim sEmail2 As String = Request.Form("txtEmail2")
                        Dim sEmail3 As String = Request.Form("txtEmail3")
                        If Not (Gen_Functions.validateEmail(sEmail1)) Then
                            ErrorText = "Email address 1 was not a valid email address. Please enter a valid email address to send the report(s) to."
                            buildForm()
                            Exit Sub
                        End If
                        If sEmail2 <> "" AndAlso Not (Gen_Functions.validateEmail(sEmail2)) Then
                            ErrorText = "Email address 2 was not a valid email address. Please enter a valid email address to send the report(s) to."
                            buildForm()
                            Exit Sub
                        End If
                        If sEmail3 <> "" AndAlso Not (Gen_Functions.validateEmail(sEmail3)) Then
                            ErrorText = "Email address 3 was not a valid email address. Please enter a valid email address to send the report(s) to."
                            buildForm()
                            Exit Sub
                        End If

                        user.Email1 = Request.Form("txtEmail1")
                        user.Email2 = Request.Form("txtEmail2")
                        user.Email3 = Request.Form("txtEmail3")
                        ' The posted list fully replaces the stored schedule.
                        user.ScheduledReports.Clear()
                        user.ScheduledReports = aScheduledReports
                    Else
                        ' With no report ticked, addresses and schedules are cleared even if
                        ' addresses were typed, so submitting an empty selection unsubscribes the
                        ' user completely.
                        user.Email1 = ""
                        user.Email2 = ""
                        user.Email3 = ""
                        user.ScheduledReports.Clear()
                    End If
                    ' The user is saved and then redirected with Action=Saved, so refreshing the
                    ' browser repeats a GET instead of reposting the form.
                    user.Save()
                    Response.Redirect("frmMyEmailReports.aspx?Action=Saved&UserName=" & [Global].CurrentUser.userName)
                    Exit Sub
                ElseIf Request.QueryString("Action") = "Saved" Then

                    ' After a successful save, the success message is shown above the form redrawn
                    ' from the freshly stored data.
                    ShowSuccess()
                    buildForm()
                    Exit Sub
                Else
                    buildForm()
                End If

            Catch ex As Exception
                ' Any exception becomes the page's error text, and the form is not drawn for that
                ' request.
                ErrorText = Gen_Functions.generateErrorMessage(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Builds the email table, a custom-report table and a standard-report table, and places
        ''' them in lblResults; callers ignore the return value.
        ''' </summary>
        Private Function buildForm() As StringBuilder
            Dim displayBuilder As New StringBuilder
            Dim addHeader As Boolean
            Dim customReportBuilder As New StringBuilder
            Dim showCustomReportTable As Boolean = False

            'Build my EmailBoxes
            Dim displayBuilderStandardReports As New StringBuilder

            ' The user is loaded again rather than taken from Page_Load, so the form always
            ' reflects what is stored.
            Dim user As ConfigUser = ConfigUser.GetOne(CType([Global].CurrentUser.siteID, Integer), [Global].CurrentUser.userName, [Global].CurrentUser.isAdmin)
            Dim reports() As ConfigReport = ConfigReport.GetAllReports(user)

            ' Email values go into single-quoted value attributes and are passed through
            ' EncodeAttribute; a missing address shows as an empty box.
            displayBuilder.Append("<Table border=0 cellpadding=0 cellspacing=0 align=center class=datatable width=600>")
            displayBuilder.Append("<tr><th class='datatable'>Email Address(es)</th></tr>")
            displayBuilder.Append("<tr><td valign=top align=left class='datatable'>")
            displayBuilder.Append("<Table border=0 cellpadding=5 cellspacing=2>")
            displayBuilder.Append("<tr><td align=left class=datatable>Email Address #1</td><td><INPUT type='text' id='txtEmail1' name='txtEmail1' value='" & EncodeAttribute(user.Email1) & "'></td></tr>")
            displayBuilder.Append("<tr><td align=left class=datatable>Email Address #2</td><td><INPUT type='text' id='txtEmail2' name='txtEmail2' value='" & EncodeAttribute(user.Email2) & "'></td></tr>")
            displayBuilder.Append("<tr><td align=left class=datatable>Email Address #3</td><td><INPUT type='text' id='txtEmail3' name='txtEmail3' value='" & EncodeAttribute(user.Email3) & "'></td></tr>")
            displayBuilder.Append("</table></td></tr></table><br>")

            ' Both report tables get their headers up front; the custom table is emitted only if a
            ' custom report turns up in the loop.
            displayBuilderStandardReports.Append("<Table border=0 cellpadding=0 cellspacing=0 align=center class=datatable width=600>")
            displayBuilderStandardReports.Append("<tr><th class='datatable'>Standard Report Options</th></tr>")
            displayBuilderStandardReports.Append("<tr><td valign=top align=center>")
            displayBuilderStandardReports.Append("<Table border=0 cellpadding=2 cellspacing=0 align=center width=600>")
            displayBuilderStandardReports.Append("<tr><td class='innerdatatable' align='left' nowrap>Report Name</td><td class='innerdatatable' align='center'>")
            displayBuilderStandardReports.Append("Daily</td><td class='innerdatatable' align='center'>Weekly</td><td class='innerdatatable' align='center'>Monthly</td>")
            displayBuilderStandardReports.Append("<td class='innerdatatable' align='center'>Show Charts</td></tr>")

            customReportBuilder.Append("<Table border=0 cellpadding=0 cellspacing=0 align=center class=datatable width=600>")
            customReportBuilder.Append("<tr><th class='datatable'>Custom Report Options</th></tr>")
            customReportBuilder.Append("<tr><td valign=top align=center>")
            customReportBuilder.Append("<Table border=0 cellpadding=2 cellspacing=0 align=center width=600>")
            customReportBuilder.Append("<tr><td class='innerdatatable' align='left' nowrap>Report Name</td><td class='innerdatatable' align='center'>")
            customReportBuilder.Append("Daily</td><td class='innerdatatable' align='center'>Weekly</td><td class='innerdatatable' align='center'>Monthly</td>")
            customReportBuilder.Append("<td class='innerdatatable' align='center'>Show Charts</td></tr>")


            ' The stored ArrayList is turned into a typed array so each entry can be read as a
            ' ConfigScheduledReport.
            Dim savedScheduledReports() As ConfigScheduledReport = CType(user.ScheduledReports.ToArray(GetType(ConfigScheduledReport)), ConfigScheduledReport())

            For Each aReport As ConfigReport In reports
                Dim strCheckedValue As String
                Dim showChart As String
                Dim weekly, monthly As String
                Dim displayBuilderHold, customDisplayBuilderHold As StringBuilder
                Dim reportName As String

                customDisplayBuilderHold = New StringBuilder
                displayBuilderHold = New StringBuilder
                ' The encoded name is used inside id and name attributes, and posts back as the
                ' plain name without spaces, which Page_Load matches.
                reportName = EncodeAttribute(Replace(aReport.subReportName, " ", ""))
                addHeader = False
                strCheckedValue = ""
                weekly = ""
                monthly = ""
                showChart = ""
                addHeader = False

                ' The report's custom flag picks the table and the "chkCust" or "chkStd" prefix;
                ' one custom report is enough to make the custom table appear.
                If (aReport.custom) Then
                    showCustomReportTable = True
                    customReportBuilder.Append("<TR>")
                    customReportBuilder.Append("<TD width='400' class=datatable>" & HttpUtility.HtmlEncode(aReport.subReportName) & "</TD>")
                    ' Every stored entry for this report is scanned. Each entry ticks the box for
                    ' its frequency, and any entry with ShowCharts ticks Show Charts. A frequency
                    ' other than 1, 7 or 30 ticks nothing.
                    For Each savedScheduledReport As ConfigScheduledReport In savedScheduledReports
                        If aReport.subReportName = savedScheduledReport.SubReportName Then
                            addHeader = True

                            Select Case savedScheduledReport.Frequency
                                Case 1
                                    strCheckedValue = "checked"
                                Case 7
                                    weekly = "checked"
                                Case 30
                                    monthly = "checked"
                            End Select

                            If savedScheduledReport.ShowCharts Then
                                showChart = "checked"
                            End If
                        End If

                    Next
                    ' Appending ">" closes each input tag either way, giving "value='ON' checked>"
                    ' when ticked or "value='ON' >" when not.
                    strCheckedValue = strCheckedValue & ">"
                    weekly = weekly & ">"
                    monthly = monthly & ">"
                    showChart = showChart & ">"
                    'Build the display HTML for the reports
                    customReportBuilder.Append("<td align='center' class=datatable><INPUT type='checkbox' id='chkCustDaily" & reportName & "' name='chkCustDaily" & reportName & "' value='ON' " & strCheckedValue)
                    ' These names follow the prefix + frequency + name pattern that Page_Load
                    ' compares against exactly, so changing one side requires changing the other.
                    customReportBuilder.Append("</td><td align='center' class=datatable><INPUT type='checkbox' id='chkCustWeekly" & reportName & "' name='chkCustWeekly" & reportName & "' value='ON' " & weekly)
                    customReportBuilder.Append("</td><td align='center' class=datatable><INPUT type='checkbox' id='chkCustMonthly" & reportName & "' name='chkCustMonthly" & reportName & "' value='ON' " & monthly)
                    customReportBuilder.Append("</td><td align='center' class=datatable><INPUT type='checkbox' id='chkCustShowChart" & reportName & "' name='chkCustShowChart" & reportName & "' value='ON' " & showChart)
                    customReportBuilder.Append("</td></tr>")
                Else
                    ' Standard reports get the same row layout as custom ones, only with the
                    ' "chkStd" prefix.
                    displayBuilderStandardReports.Append("<TR>")
                    displayBuilderStandardReports.Append("<TD width='400' class=datatable>" & HttpUtility.HtmlEncode(aReport.subReportName) & "</TD>")
                    ' Same saved-entry scan as for custom reports, matched on subReportName alone.
                    For Each savedScheduledReport As ConfigScheduledReport In savedScheduledReports
                        If aReport.subReportName = savedScheduledReport.SubReportName Then
                            addHeader = True

                            Select Case savedScheduledReport.Frequency
                                Case 1
                                    strCheckedValue = "checked"
                                Case 7
                                    weekly = "checked"
                                Case 30
                                    monthly = "checked"
                            End Select

                            If savedScheduledReport.ShowCharts Then
                                showChart = "checked"
                            End If
                        End If

                    Next
                    strCheckedValue = strCheckedValue & ">"
                    weekly = weekly & ">"
                    monthly = monthly & ">"
                    showChart = showChart & ">"
                    'Build the display HTML for the reports
                    displayBuilderStandardReports.Append("<td align='center' class=datatable><INPUT type='checkbox' id='chkStdDaily" & reportName & "' name='chkStdDaily" & reportName & "' value='ON' " & strCheckedValue)
                    displayBuilderStandardReports.Append("</td><td align='center' class=datatable><INPUT type='checkbox' id='chkStdWeekly" & reportName & "' name='chkStdWeekly" & reportName & "' value='ON' " & weekly)
                    displayBuilderStandardReports.Append("</td><td align='center' class=datatable><INPUT type='checkbox' id='chkStdMonthly" & reportName & "' name='chkStdMonthly" & reportName & "' value='ON' " & monthly)
                    displayBuilderStandardReports.Append("</td><td align='center' class=datatable><INPUT type='checkbox' id='chkStdShowChart" & reportName & "' name='chkStdShowChart" & reportName & "' value='ON' " & showChart)
                    displayBuilderStandardReports.Append("</td></tr>")

                End If
            Next

            ' Output order is email table, then the custom table only when a custom report exists,
            ' then the standard table.
            If Not showCustomReportTable Then
                displayBuilderStandardReports.Append("</Table></td></tr></table>")

                lblResults.Text = displayBuilder.ToString() & displayBuilderStandardReports.ToString()

                displayBuilder.Length = 0
                displayBuilderStandardReports.Length = 0
            Else
                customReportBuilder.Append("</Table></td></tr></table><br>")
                displayBuilderStandardReports.Append("</Table></td></tr></table>")
                ' With custom reports present, their table sits between the email table and the
                ' standard table.
                lblResults.Text = displayBuilder.ToString() & customReportBuilder.ToString() & displayBuilderStandardReports.ToString()
                displayBuilder.Length = 0
                displayBuilderStandardReports.Length = 0
                customReportBuilder.Length = 0
            End If
        End Function

        ''' <summary>
        ''' Returns an empty string for Nothing, otherwise HTML-encodes the value and makes sure
        ''' apostrophes become &amp;#39;, because every attribute this page writes is single-quoted.
        ''' </summary>
        Private Shared Function EncodeAttribute(ByVal value As String) As String
            If value Is Nothing Then Return ""
            Return HttpUtility.HtmlEncode(value).Replace("'", "&#39;")
        End Function

        ''' <summary>
        ''' Sets the stored saved-message text as the success result and clears any error text so
        ''' the two do not show together.
        ''' </summary>
        Private Sub ShowSuccess()
            ResultSuccess = WebSiteConstants.SavedMessage
            ErrorText = ""
        End Sub

    End Class
End Namespace
