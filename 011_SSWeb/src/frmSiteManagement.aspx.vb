' Lists the configured sites in a searchable, pageable, sortable grid, filtered by server and by
' search text, and links each row to edit, status and delete pages. Page_Load sets up the admin
' menu and the server picker, probes once per session whether the configuration file can be
' downloaded over HTTP, and then reruns the last search saved in session state or auto-searches
' small site lists. OnGoClick does every search: it reads the row-count and server pickers, tags
' each result row, binds the grid and stores a Search snapshot in session. Grid paging and sort
' state live in ViewState through CurrentPage and SortString, so they persist across postbacks but
' not across fresh visits.
Imports System.Web.UI.WebControls
Imports RalveLia.Config

Namespace SSWeb

    Public Class frmSiteManagement
        Inherits CustomPage

        ''' <summary>
        ''' Shown as the page tip only on a first, non-postback load.
        ''' </summary>
        Private Const TipText_Default As String = "If you need to manage a particular website, type it in to the ""search"" text box below and hit the [go] button. For other administrative tasks, please select an option from the menu above."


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

        Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
        Protected WithEvents lstServers As System.Web.UI.WebControls.DropDownList
        Protected WithEvents Label2 As System.Web.UI.WebControls.Label
        Protected WithEvents txtSearch As System.Web.UI.WebControls.TextBox
        Protected WithEvents Label3 As System.Web.UI.WebControls.Label
        Protected WithEvents lstRows As System.Web.UI.WebControls.DropDownList
        Protected WithEvents dgResults As System.Web.UI.WebControls.DataGrid
        Protected WithEvents lblRowCount As System.Web.UI.WebControls.Label
        Protected WithEvents ServerLabel As System.Web.UI.WebControls.Label
        Protected WithEvents btnGo As System.Web.UI.WebControls.LinkButton
        Protected WithEvents DefaultButton As System.Web.UI.WebControls.ImageButton
        Protected WithEvents pnlFooter As System.Web.UI.WebControls.Panel


        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

            Title = "Manage Sites"
            DomainTitle = "Administration Area"
            ' Registers a hidden __EVENTTARGET field holding "DefaultButton", the field ASP.NET
            ' reads to decide which control raised a postback.
            Me.Page.RegisterHiddenField("__EVENTTARGET", "DefaultButton")

            ' add menu
            MENU_Functions.BuildAdminMenu(WinXpMenu, Me)

            ' only show stuff if necesary
            If Licensing.Functionality = FunctionalityKeyType.Professional Then
                ServerLabel.Visible = False
                lstServers.Visible = False
            Else
                ServerLabel.Visible = True
                lstServers.Visible = True
            End If

            If Not IsPostBack Then
                ' check for redirect back from software page
                Dim sSiteID As Integer = CType(Request.QueryString("SiteID"), Integer)
                Dim sPage As String = Request.QueryString("page")
                If sSiteID > 0 AndAlso sPage IsNot Nothing AndAlso sPage.Length > 0 Then
                    Response.Redirect(Utility.WebSiteConstants.VirtualAppPath & "Default.aspx?SiteID=" & sSiteID & "&page=" & sPage)
                End If

                TipText = TipText_Default
                loadServers()
                ' Start on the first grid page; a saved search restores its own page further down.
                CurrentPage = 0
            End If

            ' Cleared on every request, so a warning of an earlier search doesn't linger.
            ErrorText = ""
            ' get the help url
            Dim helpUri As String = HelpString & "?page=Securing%20RalveLia"
            ' TestedConfigDir works as a tri-state session flag: empty means not yet probed,
            ' "True" means the file was downloadable, "False" means it was not, so the HTTP probe
            ' runs at most once per session.
            If Session("TestedConfigDir") Is Nothing Or Session("TestedConfigDir") = "" Then
                Session("TestedConfigDir") = "False"
                Dim wc As New Net.WebClient
                Dim filepath As String = "http://" & [Global].lastFullAppPath & "/Config/AppSettings.xml"

                Try
                    ' A successful download means the settings file is served publicly; any
                    ' exception, including a 404 or a network failure, is treated as locked down.
                    wc.DownloadData(filepath)
                    Session("TestedConfigDir") = "True"
                    ErrorText = "Your configuration directory is not yet locked down.  Please follow the instructions <a class='ErrorHyperlink' href='" & helpUri & "'>here</a> to ensure that your settings can not be modified by a hacker."
                Catch
                    ' means it is locked down.
                    Session("TestedConfigDir") = "False"
                End Try
            ElseIf Session("TestedConfigDir") = "True" Then
                ErrorText = "Your configuration directory is not yet locked down.  Please follow the instructions <a class='ErrorHyperlink' href='" & helpUri & "'>here</a> to ensure that your settings can not be modified by a hacker."
            End If

            If Not IsPostBack Then
                ' Returning to the page without a postback replays the last search: page, server,
                ' row count and text are restored before OnGoClick runs.
                If Session("currentSearch") IsNot Nothing Then
                    Dim currentSearch As Search = Session("currentSearch")
                    CurrentPage = currentSearch._currentPage
                    SelectValue(lstServers, currentSearch._currentServer)
                    SelectValue(lstRows, currentSearch._Rows)
                    txtSearch.Text = currentSearch._searchString
                    OnGoClick()
                Else
                    ' Without a saved search, results load automatically only when there are
                    ' between 1 and 24 sites; larger lists wait for the user to search.
                    If ConfigSite.GetAll().Length < 25 And ConfigSite.GetAll().Length > 0 Then
                        OnGoClick()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Selects the item whose Value equals value and deselects the rest; if none matches, a new
        ''' item with that value as both text and value is appended and selected, so a restored
        ''' setting such as row count "7" is never lost.
        ''' </summary>
        Private Sub SelectValue(ByVal lst As DropDownList, ByVal value As String)
            Dim _selected As Boolean = False
            For Each item As ListItem In lst.Items
                If item.Value = value Then
                    item.Selected = True
                    _selected = True
                Else
                    item.Selected = False
                End If
            Next
            If Not _selected Then
                Dim dynamicList As New ListItem(value, value)
                dynamicList.Selected = True
                lst.Items.Add(dynamicList)
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the server list with "All Servers" (value 0) first; with no servers configured
        ''' only that entry remains.
        ''' </summary>
        Private Sub loadServers()
            Dim lstItem As New ListItem()
            Dim dataitem As ConfigServer
            Dim dataservers As ConfigServer() = ConfigServer.GetAll()

            lstServers.Items.Clear()

            lstItem.Text = "All Servers"
            lstItem.Value = 0
            lstServers.Items.Add(lstItem)

            For Each dataitem In dataservers

                Dim lst As New ListItem

                lst.Text = dataitem.Name
                lst.Value = dataitem.ID
                lstServers.Items.Add(lst)

                ' Professional mode keeps just the first server and selects it at index 1, right
                ' after "All Servers".
                If Licensing.Functionality = FunctionalityKeyType.Professional Then
                    lstServers.SelectedIndex = 1
                    Exit For
                End If
            Next

        End Sub

        Private Sub OnGoClick()

            Dim iRows As Integer = 0
            ' A row count of 0 means show every result on one page.
            iRows = CType(lstRows.SelectedItem.Value, Integer)
            If iRows = 0 Then
                dgResults.AllowPaging = False
            Else
                dgResults.AllowPaging = True
                dgResults.PageSize = iRows
                dgResults.CurrentPageIndex = CurrentPage
            End If

            Dim dt As DataTable = ConfigSite.Search(Utility.WebSiteConstants.VirtualAppPath, CType(lstServers.SelectedItem.Value, Integer), txtSearch.Text)

            ' The truncation warning appears only when a specific server is chosen and 250 or more
            ' rows come back.
            If dt.Rows.Count >= 250 And CType(lstServers.SelectedItem.Value, Double) <> 0 Then
                ErrorText = "There may be more results that have been excluded.  If you wish to find a specific site, please make your search filter more specific."
            End If

            Dim dr As DataRow
            Dim i As Integer

            dt.Columns.Add("Index")
            dt.Columns.Add("target")

            Dim newTarget As String
            ' One window-target name per session, "_client" plus the session ID, is created once
            ' and reused for every row.
            If (Session("currenttarget") Is Nothing OrElse Session("currenttarget") = "") Then
                newTarget = "_client" & Session.SessionID
                Session("currenttarget") = newTarget
            Else
                newTarget = CType(Session("currenttarget"), String)
            End If

            ' Rows are numbered consecutively starting at 3.
            i = 3
            For Each dr In dt.Rows
                dr("Index") = i
                dr("target") = newTarget
                i += 1
            Next

            iRows = dt.Rows.Count
            ' An empty result gets one blank row so the grid still renders; iRows stays 0 for the
            ' footer, and the cells from index 3 on are hidden after binding.
            If dt.Rows.Count = 0 Then
                dt.Rows.Add(dt.NewRow)
                iRows = 0
            End If

            If SortString IsNot Nothing AndAlso SortString.Length > 0 Then
                dt.DefaultView.Sort = SortString
            End If

            ' Resets a page index that points past the data, e.g. page 5 with PageSize 10 over 30
            ' rows starts at row 50 ≥ 30, so it drops to page 0.
            If dgResults.AllowPaging AndAlso dgResults.CurrentPageIndex * dgResults.PageSize >= dt.Rows.Count Then
                CurrentPage = 0
                dgResults.CurrentPageIndex = 0
            End If

            dgResults.DataSource = dt
            dgResults.Columns(0).FooterText = iRows & " row(s)"
            dgResults.DataBind()

            If iRows = 0 Then
                For i = 3 To dgResults.Items(0).Cells.Count - 1
                    dgResults.Items(0).Cells(i).Visible = False
                Next
            End If

            ' Snapshot of the current filters, read back by Page_Load on the next non-postback
            ' visit.
            Dim s As New Search

            s._currentPage = CurrentPage
            s._currentServer = CType(lstServers.SelectedItem.Value, Integer)
            s._Rows = CType(lstRows.SelectedItem.Value, Integer)
            s._searchString = txtSearch.Text()
            Session("currentSearch") = s

        End Sub

        ''' <summary>
        ''' Deletes the selected server unless "All Servers" (ID 0) is chosen, then reloads the
        ''' list; any exception shows a not-deleted message instead.
        ''' </summary>
        Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)

            Dim dataserver As New ConfigServer

            dataserver.ID = lstServers.SelectedItem.Value

            If dataserver.ID <> 0 Then
                Try

                    ConfigServer.Delete(dataserver.ID)
                    loadServers()

                Catch ex As Exception
                    ErrorText = "Server " & lstServers.SelectedItem.Text & " NOT deleted."
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Command names compare case-insensitively, and the command argument is passed on as
        ''' SiteID to the target page.
        ''' </summary>
        Public Sub btn_Click(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
            Select Case e.CommandName.ToLower
                Case "edit"
                    Response.Redirect("frmAddEditSite.aspx?SiteID=" & e.CommandArgument)
                Case "status"
                    Response.Redirect("frmSiteStatus.aspx?SiteID=" & e.CommandArgument)
                Case "delete"
                    Response.Redirect("frmDeleteSite.aspx?SiteID=" & e.CommandArgument)
                Case Else
                    ErrorText = "Invalid command name: " & e.CommandName
            End Select
        End Sub

        Private Sub btnAddSite_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)
            Response.Redirect("frmAddEditSite.aspx")
        End Sub

        ''' <summary>
        ''' Unset ViewState yields Nothing, which converts to page 0.
        ''' </summary>
        Private Property CurrentPage() As Integer
            Get
                Return Me.ViewState("___PageNum")
            End Get
            Set(ByVal Value As Integer)
                Me.ViewState("___PageNum") = Value
            End Set
        End Property

        ''' <summary>
        ''' Stores the requested page, then reruns the search through the Go handler so the grid
        ''' rebinds at that page.
        ''' </summary>
        Private Sub PageChanged(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgResults.PageIndexChanged

            CurrentPage = e.NewPageIndex
            btnGo_Click(Me, New System.EventArgs())

        End Sub

        ''' <summary>
        ''' Only rewinds to the first page; the new row count takes effect on the next search.
        ''' </summary>
        Private Sub lstRows_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstRows.SelectedIndexChanged

            CurrentPage = 0

        End Sub

        ''' <summary>
        ''' Clicking the same column toggles its direction: "Name" becomes "Name desc", and a
        ''' further click on "Name" no longer matches "Name desc", so it falls back to ascending
        ''' "Name".
        ''' </summary>
        Private Sub DataGrid_OnSort(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgResults.SortCommand

            If SortString = e.SortExpression AndAlso Not SortString.EndsWith(" desc") Then
                SortString &= " desc"
            Else
                SortString = e.SortExpression
            End If
            OnGoClick()

        End Sub

        ''' <summary>
        ''' Sort expression kept in ViewState and applied to the table's DefaultView before binding.
        ''' </summary>
        Private Property SortString() As String
            Get
                Return Me.ViewState("___SortName")
            End Get
            Set(ByVal Value As String)
                Me.ViewState("___SortName") = Value
            End Set
        End Property

        Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
            OnGoClick()
        End Sub

        Private Sub DefaultButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles DefaultButton.Click
            OnGoClick()
        End Sub

        Private Sub dgResults_ItemCreated(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResults.ItemCreated
            ' Per-item setup of the grid is left to GridHelper.
            GridHelper.ItemCreatedHelper(sender, e)
        End Sub

#Region " Current Search Helper "

        ''' <summary>
        ''' Holds the filter values that OnGoClick saves to session state under "currentSearch".
        ''' </summary>
        Public Structure Search
            Public _currentPage As Integer
            Public _searchString As String
            Public _currentServer As Integer
            Public _Rows As Integer
        End Structure

#End Region

    End Class

End Namespace
