Option Explicit On

Imports System.Drawing
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports EvbeDex.WebControls

Namespace SSWeb
Public Class ProgressBarList
    Inherits System.Web.UI.UserControl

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

    Public Sub SetPercents(ByVal HeaderLabelText As String, ByVal BarNames() As String, ByVal BarValues() As Integer, ByVal InWidth As Integer, ByVal BarPostText As String())
        HeaderLabel.Text = HeaderLabelText

        Dim R As HtmlTableRow = New HtmlTableRow()
        Dim C As HtmlTableCell = New HtmlTableCell()
        C.Attributes("class") = "normalblack"
        C.InnerHtml = ""
        C.ColSpan = 3
        R.Height = "5"
        R.Cells.Add(C)
        Me.TheTable.Rows.Add(R)

        Dim i As Integer
        For i = 0 To BarNames.Length - 1

            Dim PB As ProgressBar = New ProgressBar()
            R = New HtmlTableRow()

            PB.Percentage = BarValues(i)

            PB.BackColor = Color.LightGoldenrodYellow
            PB.ForeColor = Color.LightSteelBlue
            PB.Width = Unit.Pixel(InWidth)
            PB.Height = Unit.Pixel(10)
            PB.BorderColor = Color.Black
            PB.FillImageUrl = (SSWeb.Utility.WebSiteConstants.VirtualAppPath & "images/1pix.gif")
            C = New HtmlTableCell()
            C.Attributes("class") = "normalblack"
            C.InnerHtml = "&nbsp;" & BarNames(i)
            R.Cells.Add(C)
            C = New HtmlTableCell()
            c.Controls.Add(PB)
            R.Cells.Add(C)
            C = New HtmlTableCell()
            C.Attributes("class") = "normalblack"
            C.InnerHtml = BarPostText(i) & "&nbsp;"
            R.Cells.Add(C)
            Me.TheTable.Rows.Add(R)
            Me.TheTable.Visible = True

        Next

        R = New HtmlTableRow()
        C = New HtmlTableCell()
        C.Attributes("class") = "normalblack"
        C.InnerHtml = ""
        C.ColSpan = 3
        R.Height = "5"
        R.Cells.Add(C)
        Me.TheTable.Rows.Add(R)


    End Sub
End Class
End Namespace
