Namespace SSWeb
Public Class frmShowMenu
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            lblResults.Text = LoadMenuItem(Request.QueryString("MenuItem"))
        Catch ex As Exception
            Utility.Log.Trace(ex)
            lblResults.Text = "<font color=Red><b>The requested menu could not be displayed.</b></font>"
        End Try
    End Sub

    Function LoadMenuItem(ByVal menu As String) As String
        Dim sb As New System.Text.StringBuilder
        sb.Append(MenuConfig.RenderFromFile("Config/MenuClient.xml", Me, menu))
        Return sb.ToString
    End Function

End Class
End Namespace
