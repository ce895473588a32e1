Imports System.Web.UI.WebControls

Namespace SSWeb
Public Class BrowseForm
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

    Public Property ServerIP As String
        Get
            If ViewState(Me.UniqueID & "___ServerIP___") Is Nothing Or ViewState(Me.UniqueID & "___ServerIP___") = "" Then ViewState(Me.UniqueID & "___ServerIP___") = ""
            Return CStr(ViewState(Me.UniqueID & "___ServerIP___"))
        End Get
        Set(ByVal Value As String)
            ViewState(Me.UniqueID & "___ServerIP___") = Value
        End Set
    End Property
    Public Property Path As String
        Get
            If ViewState(Me.UniqueID & "___Path___") Is Nothing Or ViewState(Me.UniqueID & "___Path___") = "" Then ViewState(Me.UniqueID & "___Path___") = ""
            Return CStr(ViewState(Me.UniqueID & "___Path___"))
        End Get
        Set(ByVal Value As String)
            ViewState(Me.UniqueID & "___Path___") = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs before any change event, so on a postback these buttons still carry the Path held in
    ''' ViewState from the previous request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Backslashes are doubled first so that the escape backslashes added for quotes are not
        ' doubled again. For example, C:\a'b becomes C:\\a\'b inside the JavaScript string, and
        ' the result is then HTML-encoded for the attribute.
        BottomButtons.Text = "<a href=""#"" class=""button"" id=okay onclick=""close_form_ok('" & Server.HtmlEncode(Path.Replace("\", "\\").Replace("""", "\""").Replace("'", "\'")) & "')"">OK</a> " & _
            "<a href=""#"" class=""button"" id=cancel onclick=""close_form_cancel()"">Cancel</a> "

        If Not IsPostBack Then
            ' The query keys path and server match the URL that BrowseButton's popup script opens.
            If Not Request.QueryString("path") Is Nothing Then
                Me.Path = Request.QueryString("path")
                ' Adds a space after each backslash for display only, so C:\a\b shows as C:\ a\ b.
                FullPathLabel.Text = Server.HtmlEncode(Me.Path.Replace("\", "\ "))
            End If
            ' An absent server parameter stores Nothing, which the ServerIP getter then turns into
            ' "".
            ServerIP = Request.QueryString("server")
            ChangeDir(Path)
        End If
    End Sub

    ''' <summary>
    ''' Selecting a folder navigates into it: the item's value is the row's path column, so it
    ''' becomes the new Path. The OK button is rebuilt because Page_Load already rendered it with
    ''' the old Path.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        Me.Path = ListBox1.SelectedValue
        FullPathLabel.Text = Server.HtmlEncode(Me.Path.Replace("\", "\ "))
        BottomButtons.Text = "<a href=""#"" class=""button"" id=okay onclick=""close_form_ok('" & Server.HtmlEncode(Path.Replace("\", "\\").Replace("""", "\""").Replace("'", "\'")) & "')"">OK</a> " & _
            "<a href=""#"" class=""button"" id=cancel onclick=""close_form_cancel()"">Cancel</a> "
        ChangeDir(Path)
    End Sub

    ''' <summary>
    ''' The query is built from the Path property, so callers set Path before calling. The server is
    ''' the last configured entry whose IP equals ServerIP. Any exception from the lookup, the query
    ''' or the rows ends in the Catch.
    ''' </summary>
    Sub ChangeDir(ByVal newdir As String)
        Try
            Dim server As RalveLia.Config.ConfigServer
            Dim servers As RalveLia.Config.ConfigServer() = RalveLia.Config.ConfigServer.GetAll()
            For Each s As RalveLia.Config.ConfigServer In servers
                If s.IP = ServerIP Then
                    server = s
                End If
            Next

            ' The list is cleared before querying, so a failure leaves no stale folders behind.
            ListBox1.Items.Clear()
            ' Quotes are doubled so that the path stays inside the SQL string literal, and spaces
            ' become '?' before the path is sent.
            Dim work As String = Path.Replace(" ", "?").Replace("'", "''")

            Dim tables As Data.DataTable = ServiceCommunication.ExecuteQuery( _
                server.IP, "select * from get_directory_list_with_files('" & server.ServiceKey & "', '" & work & "')", 10000)

            For Each data_row As Data.DataRow In tables.Rows
                ' Each row is shown by its folder column, while its path column is kept as the
                ' value that a later selection navigates to.
                ListBox1.Items.Add(New ListItem(CStr(data_row("folder")), CStr(data_row("path"))))
            Next

        Catch ex As Exception
            ' On failure the list is hidden and only Cancel is offered, so no path can be
            ' confirmed.
            ListBox1.Visible = False
            Me.FullPathLabel.Text = "Unable to communicate with service to get folder list"

            BottomButtons.Text = "<a href=""#"" class=""button"" id=cancel onclick=""close_form_cancel()"">Cancel</a> "

        End Try

    End Sub

End Class
End Namespace
