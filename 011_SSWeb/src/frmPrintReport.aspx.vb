Imports System.Text
Imports RalveLia.Config

Namespace SSWeb
Public Class frmPrintReport
    Inherits CustomPage

    Protected WithEvents lblResultsTable As System.Web.UI.WebControls.Label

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
        'get the value passed in
        Dim reportName As String = Request.QueryString("ReportName")
        Dim startDate As String = Request.QueryString("StartDate")
        Dim endDate As String = Request.QueryString("EndDate")
        Dim reportType As Boolean = Request.QueryString("ReportType")
        Dim numToGenerate As String = Request.QueryString("numToShow")

        'output variables
        Dim subRow As New ConfigReport

        Dim html As New StringBuilder

        Dim CurrentLoginInfo As LoggedInUserInfo = [Global].CurrentUser

        'default rows -> from the users table
        Dim configUserRow As ConfigUser = ConfigUser.GetOne(CurrentLoginInfo.siteID, CurrentLoginInfo.userName, CurrentLoginInfo.isAdmin)

        'try getting the report from the stats server
        Try
            subRow = ConfigReport.GetReport(reportName, reportType, configUserRow)

            'check if the sub-report name contains 'Hour'.  if so then toss hour into the sproc, otherwise send defaultrows
            If subRow.subReportName.IndexOf("Hour") > -1 Then
                html.Append("<a name='top'>")

                'generate the report
                Dim returnString As String
                returnString = ReportRenderer.generatePrintReport(subRow, configUserRow, startDate, endDate, configUserRow.SiteID, 24)
                html.Append(returnString)

                html.Append("<p align='center'><a href='#top' class='normalblack'><font size=1>Top of Page</font></a></p>")

                lblResultsTable.Text = html.ToString
            Else
                html.Append("<a name='top'>")

                'generate the report
                Dim returnString As String
                returnString = ReportRenderer.generatePrintReport(subRow, configUserRow, startDate, endDate, configUserRow.SiteID, CInt(numToGenerate))
                html.Append(returnString)

                html.Append("<p align='center'><a href='#top' class='normalblack'><font size=1>Top of Page</font></a></p>")

                lblResultsTable.Text = html.ToString
                html.Length = 0
            End If
        Catch ex As Exception
            ErrorText = "There was a problem retrieving the information from the remote web server. Please contact support."
            TipText = ""
        End Try
    End Sub

End Class
End Namespace
