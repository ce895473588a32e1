' Lists the configured servers in a sortable, pageable DataGrid in the administration area.
' Page_Load sets the page state on the first request and calls PopulateServers, which loads every
' server, copies it into a DataTable, sorts the table's default view by the sort string kept in
' ViewState and binds the grid. The sort and page-change handlers first update their
' ViewState-backed properties and then call PopulateServers again. The add and delete buttons only
' redirect to other pages.
Imports System.Web.UI.WebControls

Imports RalveLia

Imports ALSARO.WebControls.Navigation
Imports EvbeDex.WebControls

Namespace SSWeb


Public Class frmServerManagement
    Inherits CustomPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents dgResults As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents txtSearch As System.Web.UI.WebControls.TextBox

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Constants"
    Private Const TipText_Default As String = "Below is a list of the servers that have been setup in RalveLia.  " & _
    "Before a server can properly support RalveLia, it must have the RalveLia Service installed on it."

    Private Const ErrorText_Server As String = "An error occurred while getting the servers."

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Title = "Manage Servers"
        DomainTitle = "Administration Area"

        MENU_Functions.BuildAdminMenu(WinXpMenu, Me)

        If Not IsPostBack Then
            CurrentPage = 0
            SortString = "Name"
            TipText = TipText_Default
            ErrorText = ""


            ' The grid is filled here only on the first request; each post-back handler calls
            ' PopulateServers itself.
            PopulateServers()

            ' The FlagSuccess query value is HTML-encoded before it is added, so text in the query
            ' string shows as text and is not read as markup.
            If Request.QueryString("FlagSuccess") <> "" Then
                TipText &= "<br><br><font class=""tiptextsuccess"">" & _
                Server.HtmlEncode(Request.QueryString("FlagSuccess")) & "</font>"
            End If

        End If
    End Sub

    Private Sub PopulateServers()

        Try
            Dim mySource As DataTable
            Dim myDataView As DataView
            Dim MyConfigServers() As Config.ConfigServer
            Dim ServerCount As Integer

            MyConfigServers = Config.ConfigServer.GetAll
            ServerCount = MyConfigServers.Length


            mySource = MakeDataTableFromArray(MyConfigServers)
            myDataView = mySource.DefaultView
            ' The sort expression has to name one of the columns built in MakeDataTableFromArray,
            ' such as "Name" or "Name desc".
            myDataView.Sort = CStr(SortString)
            dgResults.DataSource = myDataView

            dgResults.Columns(0).FooterText = CStr(ServerCount) & " server(s)"

            ' Column 5 is removed before column 4. Removing column 4 first would shift the old
            ' column 5 down to index 4, and the second call would then remove the wrong column.
            If Functionality = FunctionalityKeyType.Professional Then
                dgResults.Columns.RemoveAt(5)
                dgResults.Columns.RemoveAt(4)
            End If
            dgResults.DataBind()

            If Functionality = FunctionalityKeyType.Professional Then
                ' With no servers, the grid is bound to the single blank placeholder row. The
                ' second control in each action cell of that row is hidden so that the empty row
                ' shows no command.
                If ServerCount = 0 Then
                    dgResults.Items(0).Cells(3).Controls(1).Visible = False
                End If
            Else
                If ServerCount = 0 Then
                    dgResults.Items(0).Cells(3).Controls(1).Visible = False
                    dgResults.Items(0).Cells(4).Controls(1).Visible = False
                    dgResults.Items(0).Cells(5).Controls(1).Visible = False
                End If
            End If
        Catch ex As Exception
            ' Any exception ends up here, including a failing lookup of a placeholder-row control,
            ' and only the error text is set.
            Me.ErrorText = ErrorText_Server
        End Try
    End Sub
    Private Property SortString() As Object
        Get
            Return ViewState("___SortString")
        End Get
        Set(ByVal Value As Object)
            ViewState("___SortString") = Value
        End Set
    End Property
    Private Property CurrentPage() As Object
        Get
            Return ViewState("___CurrentPage")
        End Get
        Set(ByVal Value As Object)
            ' The setter also pushes the index into the grid, so the next DataBind shows that
            ' page.
            dgResults.CurrentPageIndex = CType(Value, Integer)
            ViewState("___CurrentPage") = Value
        End Set
    End Property
    Private Sub DataGrid_Sort(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs) Handles dgResults.SortCommand
        ' Clicking the same column again toggles the direction. If "Name" is stored, a click on
        ' Name stores "Name desc". The next click compares "Name desc" with "Name", finds them
        ' unequal and stores "Name" again.
        If SortString = e.SortExpression Then
            SortString = e.SortExpression & " desc"
        Else
            SortString = e.SortExpression
        End If
        PopulateServers()
    End Sub
    Private Function MakeDataTableFromArray(ByVal arr() As Config.ConfigServer) As DataTable
        Dim dt As New DataTable("data")
        ' Column headers
        Dim myNewRow As DataRow
        ' The columns are added without a type, so they hold strings, and sorting on ID would
        ' order them as text.
        dt.Columns.Add("Name")
        dt.Columns.Add("ID")
        dt.Columns.Add("IP")
        dt.Columns.Add("IDsort")

        For Each dtItem As Config.ConfigServer In arr
            myNewRow = dt.NewRow
            myNewRow("Name") = dtItem.Name
            myNewRow("ID") = dtItem.ID
            myNewRow("IP") = dtItem.IP
            ' Zero-padding to ten digits makes text order match number order. ID 7 becomes
            ' "0000000007" and sorts before "0000000012", while the plain strings "7" and "12"
            ' would sort the other way.
            myNewRow("IDsort") = dtItem.ID.ToString("0000000000")
            dt.Rows.Add(myNewRow)
        Next
        ' One blank row is added so the grid still renders its layout and footer when there are no
        ' servers.
        If dt.Rows.Count = 0 Then
            dt.Rows.Add(dt.NewRow)
        End If
        MakeDataTableFromArray = dt
    End Function
    Private Sub btnAddServer_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Response.Redirect("frmAddEditServer.aspx")
    End Sub
    Sub btnDGDelete_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        ' The command name is matched case-insensitively, and the command argument carries the
        ' server ID to the delete page.
        If e.CommandName.ToLower = "delete" Then
            Response.Redirect("frmDeleteServer.aspx?ServerID=" & e.CommandArgument)
        End If
    End Sub
    Private Sub dgResults_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgResults.PageIndexChanged
        CurrentPage = e.NewPageIndex
        PopulateServers()
    End Sub
    Private Sub lstRows_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub
    Private Sub dgResults_ItemCreated(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResults.ItemCreated
        GridHelper.ItemCreatedHelper(sender, e)
    End Sub
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        PopulateServers()
    End Sub
End Class

End Namespace
