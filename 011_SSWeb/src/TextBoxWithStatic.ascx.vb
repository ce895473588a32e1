Option Strict On
Option Explicit On

Namespace SSWeb
Public Class TextBoxWithStatic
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


    End Sub

    Public Property Text() As String
        Get
            Return Me.txtValue.Text
        End Get
        Set(ByVal Value As String)
            Me.txtValue.Text = Value
            Me.lblValue.Text = Value
        End Set
    End Property
    Public Property CssClass() As String
        Get
            Return Me.txtValue.CssClass
        End Get
        Set(ByVal Value As String)
            Me.txtValue.CssClass = Value
            Me.lblValue.CssClass = Value
        End Set
    End Property
    Public Property MaxLength() As Integer
        Get
            Return Me.txtValue.MaxLength
        End Get
        Set(ByVal Value As Integer)
            Me.txtValue.MaxLength = Value
        End Set
    End Property
    Public Property Width() As System.Web.UI.WebControls.Unit
        Get
            Return Me.txtValue.Width
        End Get
        Set(ByVal Value As System.Web.UI.WebControls.Unit)
            Me.txtValue.Width = Value
        End Set
    End Property
    Public Property Enabled() As Boolean
        Get
            Return Me.txtValue.Visible
        End Get
        Set(ByVal Value As Boolean)
            Me.txtValue.Visible = Value
            Me.lblValue.Visible = Not Value
        End Set
    End Property
End Class
End Namespace
