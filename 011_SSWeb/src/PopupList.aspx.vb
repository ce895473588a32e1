Namespace SSWeb
Partial Public Class frmPopupList
    Inherits System.Web.UI.Page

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

    ''' <summary>
    ''' The list is filled only on the first request, and later postbacks rely on the ListBox
    ''' keeping its own items.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then

            ' Convert.ToString turns a missing session entry into "", and the IsNot Nothing check
            ' then skips filling the list.
            Dim v As String = Convert.ToString(Session("CurrentSEOPhraseList"))
            Dim keystr As String

            If Session("CurrentSEOPhraseList") IsNot Nothing Then
                Dim keys As String() = v.Split(";"c)
                For Each keystr In keys
                    ' Entries are separated by ';', and a stored @@SC@@ restores a semicolon
                    ' inside an entry. For example, a@@SC@@b;c yields the two items "a;b" and "c".
                    ListBox1.Items.Add(keystr.Replace("@@SC@@", ";"))
                Next
            End If


            If Not Request.QueryString("value") Is Nothing Then
                Me.Value = Request.QueryString("value")
            End If

        End If

        ' Rebuilt on every request from the current selection. Quotes are backslash-escaped so
        ' that the value stays inside the JavaScript string.
        BottomButtons.Text = "<a href=""#"" class=""button"" id=okay onclick=""close_form_ok('" & Value.Replace("""", "\""").Replace("'", "\'") & "')"">OK</a> " & _
            "<a href=""#"" class=""button"" id=cancel onclick=""close_form_cancel()"">Cancel</a> "
    End Sub

    Public Property Value() As String
        Get
            Return ListBox1.SelectedValue
        End Get
        Set(ByVal Value As String)
            ' ListBox.SelectedValue throws when no item has that value, and swallowing the
            ' exception leaves the selection unchanged.
            Try
                ListBox1.SelectedValue = Value
            Catch
            End Try
        End Set
    End Property

End Class
End Namespace
