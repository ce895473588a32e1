Option Explicit On 

Imports System.Web.UI.WebControls
Imports EvbeDex.Common.FTP

Namespace SSWeb
Public Class FtpBrowseForm
    Inherits System.Web.UI.Page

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
        Me.RegisterRequiresViewStateEncryption()
    End Sub

#End Region

    Public Property FtpServer() As String
        Get
            If Me.ViewState(Me.UniqueID & "___FtpServer___") Is Nothing Or Me.ViewState(Me.UniqueID & "___FtpServer___") = "" Then
                Me.ViewState(Me.UniqueID & "___FtpServer___") = ""
            End If
            Return CStr(Me.ViewState(Me.UniqueID & "___FtpServer___"))
        End Get
        Set(ByVal Value As String)
            Me.ViewState(Me.UniqueID & "___FtpServer___") = Value
        End Set
    End Property
    Public Property FtpPort() As String
        Get
            If Me.ViewState(Me.UniqueID & "___FtpPort___") Is Nothing Or Me.ViewState(Me.UniqueID & "___FtpPort___") = "" Then
                Me.ViewState(Me.UniqueID & "___FtpPort___") = ""
            End If
            Return CStr(Me.ViewState(Me.UniqueID & "___FtpPort___"))
        End Get
        Set(ByVal Value As String)
            Me.ViewState(Me.UniqueID & "___FtpPort___") = Value
        End Set
    End Property
    Public Property FtpUsername() As String
        Get
            If Me.ViewState(Me.UniqueID & "___FtpUsername___") Is Nothing Or Me.ViewState(Me.UniqueID & "___FtpUsername___") = "" Then
                Me.ViewState(Me.UniqueID & "___FtpUsername___") = ""
            End If
            Return CStr(Me.ViewState(Me.UniqueID & "___FtpUsername___"))
        End Get
        Set(ByVal Value As String)
            Me.ViewState(Me.UniqueID & "___FtpUsername___") = Value
        End Set
    End Property
    Public Property FtpPassword() As String
        Get
            If Me.ViewState(Me.UniqueID & "___FtpPassword___") Is Nothing Or Me.ViewState(Me.UniqueID & "___FtpPassword___") = "" Then
                Me.ViewState(Me.UniqueID & "___FtpPassword___") = ""
            End If
            Return CStr(Me.ViewState(Me.UniqueID & "___FtpPassword___"))
        End Get
        Set(ByVal Value As String)
            Me.ViewState(Me.UniqueID & "___FtpPassword___") = Value
        End Set
    End Property
    Public Property Path() As String
        Get
            If Me.ViewState(Me.UniqueID & "___Path___") Is Nothing Or Me.ViewState(Me.UniqueID & "___Path___") = "" Then
                Me.ViewState(Me.UniqueID & "___Path___") = ""
            End If
            Return CStr(Me.ViewState(Me.UniqueID & "___Path___"))
        End Get
        Set(ByVal Value As String)
            Me.ViewState(Me.UniqueID & "___Path___") = Value
        End Set
    End Property
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Builds the OK and Cancel links on every request from the current Path, so the OK link
        ' always returns the last folder shown. The path is escaped for a single-quoted JavaScript
        ' string and then HTML-encoded for the onclick attribute. For example, a\b'c becomes
        ' a\\b\'c before encoding.
        BottomButtons.Text = "<a href=""#"" class=""button"" id=okay onclick=""close_form_ok('" & Server.HtmlEncode(Path.Replace("\", "\\").Replace("""", "\""").Replace("'", "\'")) & "')"">OK</a> <a href=""#"" class=""button"" id=cancel onclick=""close_form_cancel()"">Cancel</a> "
        If IsPostBack = False Then
            ' The folder label is only set when a path is supplied. Without one, Path stays "" and
            ' the listing below still runs.
            If Request.QueryString("path") IsNot Nothing Then
                Path = Request.QueryString("path")
                FullPathLabel.Text = Server.HtmlEncode(Path.Replace("\", "\ "))
            End If

            ' These values are only copied from the query string on the first request. Later
            ' postbacks read them back from ViewState through the properties above.
            FtpServer = Request.QueryString("FtpServer")
            FtpPort = Request.QueryString("FtpPort")
            FtpUsername = Request.QueryString("FtpUsername")
            FtpPassword = Request.QueryString("FtpPassword")
            ' Builds the first listing. After that, only a selection in ListBox1 changes the
            ' folder.
            ChangeDir(Path)
        End If
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        ' Each list item's value is a folder path, so choosing a file entry lists its containing
        ' folder again, and choosing "[ROOT_DIRECTORY]" lists "/".
        Path = ListBox1.SelectedValue
        ChangeDir(Path)
    End Sub


    Public Sub ChangeDir(ByVal newdir As String)
        ' A new client is created, logged on and disposed on every call, so no FTP connection
        ' lasts between requests.
        Dim client As nsoftware.IPWorks.Ftp = New nsoftware.IPWorks.Ftp()

        Try
            ListBox1.Items.Clear()

            client.RemoteHost = FtpServer
            ' An empty or non-numeric port makes Integer.Parse throw. The Catch block below then
            ' shows the error instead of a listing.
            client.RemotePort = Integer.Parse(FtpPort)
            client.User = FtpUsername
            client.Password = FtpPassword

            client.Logon()
            client.RemotePath = newdir
            ' Reading RemotePath back after setting it stores the folder as the client reports it,
            ' not the raw requested string. This matters when the request was a relative entry
            ' such as "..".
            Path = client.RemotePath
            FullPathLabel.Text = Server.HtmlEncode(Path.Replace("\", "\ "))
            ' The OK link is rebuilt here because Path may have changed since Page_Load built it.
            BottomButtons.Text = "<a href=""#"" class=""button"" id=okay onclick=""close_form_ok('" & Server.HtmlEncode(Path.Replace("\", "\\").Replace("""", "\""").Replace("'", "\'")) & "')"">OK</a> <a href=""#"" class=""button"" id=cancel onclick=""close_form_cancel()"">Cancel</a> "

            Dim fileGetter As New FTPDirectoryGetter()
            ' The client has to be assigned to the WithEvents field before ListDirectoryLong runs.
            ' Otherwise the OnDirList events fired during the listing would not reach alFiles.
            fileGetter.client = client
            fileGetter.alFiles.Clear()
            fileGetter.client.ListDirectoryLong()
            Dim fItems As FtpFileInfo

            ' The root shortcut is left out when the listing is already at "/".
            If Path <> "/" Then
                ListBox1.Items.Add(New ListItem("[ROOT_DIRECTORY]", "/"))
            End If

            For Each g As nsoftware.IPWorks.FtpDirListEventArgs In fileGetter.alFiles
                fItems = New FtpFileInfo()
                fItems.Parse(g.DirEntry)
                ' Only "." is skipped, so ".." appears as "[..]" with a value such as "/pub/..".
                ' That entry is resolved when it is chosen.
                If fItems.IsDirectory = True AndAlso fItems.FileName <> "." Then

                    ' Appending "/" and collapsing "//" keeps the separator single. "/" plus
                    ' "docs" gives "/docs", and "/pub" plus "docs" gives "/pub/docs".
                    ListBox1.Items.Add(New ListItem("[" & fItems.FileName & "]", (Path & "/").Replace("//", "/") & fItems.FileName))
                End If
            Next

            ' A second pass over the same entries adds the files, so every folder is listed before
            ' any file.
            For Each g As nsoftware.IPWorks.FtpDirListEventArgs In fileGetter.alFiles
                fItems = New FtpFileInfo()
                fItems.Parse(g.DirEntry)
                If fItems.IsDirectory = False Then
                    ListBox1.Items.Add(New ListItem(fItems.FileName, (Path & "/").Replace("//", "/")))
                End If
            Next

        Catch ex As Exception
            ' On any failure the list is hidden and only Cancel is offered, so no folder can be
            ' confirmed.
            ListBox1.Visible = False
            FullPathLabel.Text = "Unable to communicate with FTP server to get folder list.<br><br>" & Server.HtmlEncode(ex.Message)
            BottomButtons.Text = "<a href=""#"" class=""button"" id=cancel onclick=""close_form_cancel()"">Cancel</a> "
        Finally
            ' Logoff and Dispose run whether or not Logon or the listing succeeded.
            client.Logoff()
            client.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Collects the raw entries raised by the client's OnDirList event during ListDirectoryLong, in
    ''' the order they arrive.
    ''' </summary>
    Private Class FTPDirectoryGetter
        Public WithEvents client As nsoftware.IPWorks.Ftp
        Public alFiles As New ArrayList()
        Private Sub client_OnDirList(ByVal sender As Object, ByVal e As nsoftware.IPWorks.FtpDirListEventArgs) Handles client.OnDirList
            alFiles.Add(e)
        End Sub
    End Class


End Class
End Namespace
