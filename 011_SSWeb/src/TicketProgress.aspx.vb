Imports EvbeDex.WebControls
Imports System.Web.UI.WebControls
Imports SSWeb.Utility


Namespace SSWeb
Public Class TicketProgress
    Inherits System.Web.UI.Page
    Public ProgressBarList1 As ProgressBarList


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim ticket_string As String = Request.QueryString("Ticket")
        Dim dot_image As String = "<img align=absmiddle src=""" & WebSiteConstants.VirtualAppPath & "images/waiting.gif"">"

        ' A missing or empty Ticket is treated like a finished or unknown task: only the label for
        ' refreshing the parent is shown.
        If ticket_string = "" Then
            Me.RefreshParentLabel.Visible = True
            Me.RefreshLabel.Visible = False
            Me.ProgressBarList1.Visible = False
        Else
            Try
                ' The status is '|'-separated: tokens(1) must parse as an integer percent, and
                ' tokens(2) is the bar's caption. For example, run|45|Collecting gives a bar
                ' captioned Collecting at 45.
                Dim s As String = ServiceCommunication.GetTaskStatusOnSite([Global].CurrentUser.siteID, ticket_string)

                If s = "" Then
                    Me.RefreshParentLabel.Visible = True
                    Me.RefreshLabel.Visible = False
                    Me.ProgressBarList1.Visible = False
                ElseIf s.StartsWith("true") Then
                    Me.RefreshParentLabel.Visible = True
                    Me.RefreshLabel.Visible = False
                    Me.ProgressBarList1.Visible = True
                    Dim tokens As String() = s.Split(CChar("|"))
                    Me.ProgressBarList1.SetPercents( _
                        "Generating Report - Please Wait", _
                        New String() {tokens(2)}, _
                        New Integer() {Integer.Parse(tokens(1))}, _
                        200, _
                        New String() {"Done"})

                Else
                    ' Any other non-empty status is in progress. The bar shows the waiting image,
                    ' and RefreshLabel is made visible instead.
                    Dim tokens As String() = s.Split(CChar("|"))
                    Me.ProgressBarList1.SetPercents( _
                        "Generating Report - Please Wait", _
                        New String() {tokens(2)}, _
                        New Integer() {Integer.Parse(tokens(1))}, _
                        200, _
                        New String() {dot_image})

                    Me.RefreshParentLabel.Visible = False
                    Me.RefreshLabel.Visible = True
                    Me.ProgressBarList1.Visible = True
                End If

            Catch ex As Exception
                ' Service errors, a status with fewer than three fields or a non-numeric percent
                ' all end here, and the page shows the same view as for an empty ticket.
                Me.RefreshParentLabel.Visible = True
                Me.RefreshLabel.Visible = False
                Me.ProgressBarList1.Visible = False
            End Try

        End If

    End Sub

End Class
End Namespace
