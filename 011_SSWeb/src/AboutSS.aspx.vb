Namespace SSWeb
''' <summary>
''' Aboutss page
''' </summary>
Public Class AboutSS
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' The about page has no code of its own. Page_Load is empty, so all behaviour comes from
    ''' CustomPage, and these controls are filled in markup.
    ''' </summary>
    Protected WithEvents lblVersion As System.Web.UI.WebControls.Label
    Protected WithEvents imgAbout As System.Web.UI.WebControls.Image

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Runs when the page loads
    ''' </summary>
    ''' <remarks>No real implementation here, we just need this to inherit from the custom page</remarks>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

End Class
End Namespace
