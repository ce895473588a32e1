' Lets an Enterprise-licensed user email a single report to up to three addresses. On the first
' request, Page_Load fills the three address boxes from the stored user record. The send button
' reads the report name, dates, type and count from the query string and looks up the user, site
' and report. It then hands all of this to reportRenderer.generateSingleEmailReport. Every exit
' path of the send handler shows one of lblTip and lblError and hides the other, so the page
' always reports the outcome of the last attempt.
Namespace SSWeb
Public Class frmEmailThisReport
    Inherits CustomPage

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

    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents txtEmail1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEmail2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEmail3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblTip As System.Web.UI.WebControls.Label
    Protected WithEvents lblError As System.Web.UI.WebControls.Label
    Protected WithEvents btnSendReport As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label

#Region " Page Load "

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'validate Licensing
        If Licensing.Functionality <> FunctionalityKeyType.Enterprise Then
            ' Any licence other than Enterprise is sent to the welcome page before the form is
            ' filled or used.
            Response.Redirect("../frmCustomerWelcome.aspx")
        End If

        ' Prefill only on the first request; Load runs before the click handler, so refilling on
        ' postback would overwrite addresses the user typed.
        If Not IsPostBack Then

            ' load user information
            Dim objCurrentUser As LoggedInUserInfo = [Global].CurrentUser
            Dim objUser As RalveLia.Config.ConfigUser

            Try
                ' The user is found by site ID, user name and admin flag from the logged-in
                ' session; the send handler repeats this same lookup.
                objUser = RalveLia.Config.ConfigUser.GetOne(CInt(objCurrentUser.siteID), objCurrentUser.userName, objCurrentUser.isAdmin)

                Me.txtEmail1.Text = objUser.Email1
                Me.txtEmail2.Text = objUser.Email2
                Me.txtEmail3.Text = objUser.Email3

            Catch ex As Exception

            End Try

        End If
    End Sub

#End Region

    ''' <summary>
    ''' Builds and sends the email from the query-string parameters and the three address boxes as
    ''' they stand at postback.
    ''' </summary>
    Private Sub btnSendReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendReport.Click

        Dim successfulGeneration As Boolean = False

        Dim reportName As String = Request.QueryString("ReportName")
        Dim startDate As String = Request.QueryString("StartDate")
        Dim endDate As String = Request.QueryString("EndDate")
        ' ReportType arrives as query-string text and is converted to Boolean, so it must hold a
        ' value such as True or False.
        Dim reportType As Boolean = CType(Request.QueryString("ReportType"), Boolean)
        Dim numToShow As String = Request.QueryString("numToShow")

        ' intialize an empty report
        Dim objReport As New RalveLia.Config.ConfigReport()

        ' load user information
        Dim objCurrentUser As LoggedInUserInfo = [Global].CurrentUser
        Dim objUser As RalveLia.Config.ConfigUser
        Dim objSite As RalveLia.Config.ConfigSite

        Try
            objUser = RalveLia.Config.ConfigUser.GetOne(CInt(objCurrentUser.siteID), objCurrentUser.userName, objCurrentUser.isAdmin)
            ' The site supplies the subject prefix and, through GetServer, the server ID the
            ' renderer needs.
            objSite = RalveLia.Config.ConfigSite.GetOne(objUser.SiteID)
        Catch ex As Exception
            lblError.Text = "Error occurred while gathering user information. Please contact support."
            lblError.Visible = True
            lblTip.Visible = False
            ' Stop here, because the report step below needs both the user and the site record.
            Exit Sub
        End Try

        Dim subject As String

        ' get report
        Try
            objReport = RalveLia.Config.ConfigReport.GetReport(reportName, reportType, objUser)
            ' With a site named Main and a sub-report named Top Pages, the subject is "Main -
            ' [User Sent] Top Pages".
            subject = String.Concat(objSite.Name, " - [User Sent] ", objReport.subReportName)

            ' Sub-reports whose name contains Hour (case-sensitive match) get a fixed count of 24
            ' in place of numToShow; every other report uses numToShow converted to an integer.
            If objReport.subReportName.IndexOf("Hour") > -1 Then
                successfulGeneration = reportRenderer.generateSingleEmailReport(objSite.GetServer.ID, objReport, objUser, startDate, endDate, objUser.SiteID, 24, Me.txtEmail1.Text, Me.txtEmail2.Text, Me.txtEmail3.Text, objUser.ShowCharts, subject)
            Else
                successfulGeneration = reportRenderer.generateSingleEmailReport(objSite.GetServer.ID, objReport, objUser, startDate, endDate, objUser.SiteID, CInt(numToShow), Me.txtEmail1.Text, Me.txtEmail2.Text, Me.txtEmail3.Text, objUser.ShowCharts, subject)
            End If

        Catch ex As Exception
            SSWeb.Utility.Log.Trace("Email report error: " + ex.ToString(), "SSLog.log", 1, "", -1)
            ' The full exception is logged first. Failures whose message contains unresponsive get
            ' a retry-later message, and every other failure gets the generic support message.
            Dim idx As Integer = ex.Message.IndexOf("unresponsive")

            If idx > -1 Then
                Me.lblError.Text = "Server is currently unavailable. Please try again later"
                Me.lblError.Visible = True
                Me.lblTip.Visible = False
                Exit Sub
            Else
                Me.lblError.Text = "There was a problem sending email report. Please contact support."
                Me.lblError.Visible = True
                Me.lblTip.Visible = False
                Exit Sub
            End If
        End Try

        ' A False result from the renderer, without any exception, still shows the generic error.
        If successfulGeneration Then
            Me.lblTip.Text = "Report Sent"
            Me.lblTip.Visible = True
            Me.lblError.Visible = False
        Else
            Me.lblError.Text = "There was a problem sending email report. Please contact support."
            Me.lblError.Visible = True
            Me.lblTip.Visible = False
        End If

    End Sub

End Class
End Namespace
