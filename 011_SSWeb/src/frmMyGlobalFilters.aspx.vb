' Lets the logged-in user list, add, edit and delete their own global filters, each a field and
' pattern pair kept on their ConfigUser record. loadDefault fills lbFilters from the stored
' filters and gives each item the value "FilterField|Filter", the key that the edit, delete and
' save handlers match on. Edit stores the original filter in ViewState under
' "__OldGlobalFilter__", and save then drops the entry with that key, so an edit replaces the
' filter instead of adding a second one; Add clears that key first. setVisible switches between
' the list view and the entry view, and each handler loads the user record again before using it.
Imports RalveLia.Config
Imports System.Web.UI.WebControls
Imports EvbeDex.WebControls
Imports ALSARO.WebControls.Navigation

Namespace SSWeb
    Public Class frmMyGlobalFilters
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

#Region " Declarations "
        ''' <summary>
        ''' Shown as the tip on the first, non-postback load.
        ''' </summary>
        Private Const TipText_Default As String = "Global filters are used to filter out data for all Report Items.  For example, if you filter out an IP address, it will not show in any reports that have a column named ""IP"".  These filters apply only to your user account."

#End Region

#Region " Events "
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim user As LoggedInUserInfo = [Global].CurrentUser
            Dim u As ConfigUser = ConfigUser.GetOne(CInt(user.siteID), user.userName, user.isAdmin)

            Title = "My Global Filters"

            Dim currentindex As Integer
            currentindex = 0

            ' Built on every request, postbacks included, so the menu is there whichever handler
            ' runs next.
            MENU_Functions.BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)

            ' Only the first visit sets list mode and fills the list here; on postbacks the button
            ' handlers choose the mode and reload the list.
            If Not IsPostBack Then
                TipText = TipText_Default
                ErrorText = ""
                setVisible("Show")
                loadDefault()
            End If
        End Sub

        ''' <summary>
        ''' "Add" and "Edit" give the same visibility; any other string changes nothing.
        ''' </summary>
        Private Sub setVisible(ByVal type As String)
            Select Case type
                Case "Add"
                    pnlFieldsFilters.Visible = True
                    btnSave.Visible = True
                    btnCancel.Visible = True
                    pnlReport.Visible = False
                    btnViewAllFilters.Visible = False
                Case "Show"
                    pnlReport.Visible = True
                    pnlFieldsFilters.Visible = False
                    btnSave.Visible = False
                    btnCancel.Visible = False
                    btnViewAllFilters.Visible = True
                Case "Edit"
                    pnlFieldsFilters.Visible = True
                    btnSave.Visible = True
                    btnCancel.Visible = True
                    pnlReport.Visible = False
                    btnViewAllFilters.Visible = False
            End Select
        End Sub
         
        ''' <summary>
        ''' Rebuilds lbFilters from the stored filters, for example field "IP" with pattern "10.*"
        ''' becomes the item value "IP|10.*".
        ''' </summary>
        Private Sub loadDefault()

            Dim cgf As ConfigGlobalFilters
            Dim cgfs() As ConfigGlobalFilters
            Dim user As LoggedInUserInfo = [Global].CurrentUser
            btnEdit.Visible = True
            btnDelete.Visible = True
            Dim u As ConfigUser = ConfigUser.GetOne(CInt(user.siteID), user.userName, user.isAdmin)

            cgfs = u.GlobalFilters
            lbFilters.Items.Clear()

            If u.GlobalFilters IsNot Nothing Then
                For Each cgf In u.GlobalFilters
                    Dim myli As New System.Web.UI.WebControls.ListItem
                    myli.Text = "[" & cgf.FriendlyName & "] - " & cgf.Filter
                    myli.Value = cgf.FilterField & "|" & cgf.Filter
                    lbFilters.Items.Add(myli)
                Next
            End If

            ' With no stored filters, a placeholder with value "-9999" is added and Edit and
            ' Delete are hidden; delete also checks for this value.
            If lbFilters.Items.Count = 0 Then
                Dim myli As New System.Web.UI.WebControls.ListItem
                myli.Text = "No Global Filters Applied"
                myli.Value = "-9999"
                lbFilters.Items.Add(myli)
                btnEdit.Visible = False
                btnDelete.Visible = False
            End If

            ' The list always has at least one item by now, so the first one is always selected
            ' and Edit and Delete start with a selection.
            If lbFilters.Items.Count > 0 Then
                lbFilters.Items(0).Selected = True
            End If

        End Sub

        Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click

            ' A blank filter is rejected before the user record is loaded.
            If txtFilter.Text.Trim = "" Then
                ErrorText = "Please correct the following field(s):<br>Filter Name"
                Exit Sub
            End If

            Dim user As LoggedInUserInfo = [Global].CurrentUser
            Dim u As ConfigUser = ConfigUser.GetOne(CInt(user.siteID), user.userName, user.isAdmin)
            Dim cgf As New ConfigGlobalFilters
            Dim cgfs As ConfigGlobalFilters()
            Dim cgf2 As ConfigGlobalFilters()
            Dim savedGF As ConfigGlobalFilters
            Dim savedGFCollection As String
            Dim tmpGF As ConfigGlobalFilters
            Dim tmpGFCollection As String

            cgfs = u.GlobalFilters

            Dim al As New ArrayList()

            ErrorText = ""

            cgf.FilterField = lstField.SelectedItem.Value
            cgf.FriendlyName = lstField.SelectedItem.Text

            ' The filter type sets where the asterisks go: typing "abc" gives "abc" for 0, "abc*"
            ' for 1, "*abc" for 2 and "*abc*" for 3; any other value leaves Filter unset.
            If CDbl(lstFilterType.SelectedItem.Value) = 0 Then
                cgf.Filter = txtFilter.Text.Trim
            ElseIf CDbl(lstFilterType.SelectedItem.Value) = 1 Then
                cgf.Filter = (txtFilter.Text.Trim) & "*"
            ElseIf CDbl(lstFilterType.SelectedItem.Value) = 2 Then
                cgf.Filter = "*" & txtFilter.Text.Trim
            ElseIf CDbl(lstFilterType.SelectedItem.Value) = 3 Then
                cgf.Filter = "*" & txtFilter.Text.Trim & "*"
            End If

            ' If a stored filter matches on field, name and pattern, nothing is saved and the list
            ' is shown again; otherwise each existing filter is copied in its original order.
            If cgfs IsNot Nothing Then
                For Each cgftmp As ConfigGlobalFilters In cgfs
                    If cgf.FilterField = cgftmp.FilterField AndAlso cgf.FriendlyName = cgftmp.FriendlyName AndAlso cgf.Filter = cgftmp.Filter Then
                        setVisible("Show")
                        loadDefault()
                        Exit Sub
                    Else
                        al.Add(cgftmp)


                    End If
                Next
            End If

            ' The new filter goes at the end of the list.
            al.Add(cgf)

            ' In edit mode, every entry whose "FilterField|Filter" key equals the original
            ' filter's key is left out. For example, editing "IP|10.*" to "IP|*10*" removes the
            ' old entry and keeps the new one.
            If ViewState("__OldGlobalFilter__") IsNot Nothing Then
                cgf2 = CType(al.ToArray(GetType(ConfigGlobalFilters)), ConfigGlobalFilters())

                al.Clear()

                savedGF = CType(ViewState("__OldGlobalFilter__"), ConfigGlobalFilters)

                savedGFCollection = savedGF.FilterField & "|" & savedGF.Filter

                For Each tmpGF In cgf2

                    tmpGFCollection = tmpGF.FilterField & "|" & tmpGF.Filter

                    If savedGFCollection <> tmpGFCollection Then
                        al.Add(tmpGF)
                    End If

                Next
            End If

            u.GlobalFilters = CType(al.ToArray(GetType(ConfigGlobalFilters)), ConfigGlobalFilters())
            al.Clear()

            ' On a failed save the error is shown and logged, and the entry view stays open so the
            ' input is not lost.
            Try
                u.Save()
            Catch ex As Exception
                ErrorText = "An error occurred while saving the filter."
                SSWeb.Utility.Log.Trace("My Global Filters: Site ID = " & [Global].CurrentUser.siteID & "Username = " & [Global].CurrentUser.userName & "ERROR:" & ex.Message, "UserExceptions.log", 1, "", -1)
                Exit Sub
            End Try

            setVisible("Show")
            loadDefault()
        End Sub

        ''' <summary>
        ''' Returns to the list view and clears the input and all status messages.
        ''' </summary>
        Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
            setVisible("Show")
            loadDefault()
            txtFilter.Text = ""
            ErrorText = ""
            ResultFailure = ""
            ResultSuccess = ""
        End Sub

        Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.Click
            ErrorText = ""
            ' Removing the stored original makes the next save count as a new filter, not an edit.
            ViewState.Remove("__OldGlobalFilter__")
            setVisible("Add")
            txtFilter.Text = ""
            Dim get_unique As New System.Collections.SortedList
            lstField.Items.Clear()
            get_unique = RalveLia.Config.SSReportItemConfigFile.GetUniqueFilterFields
            Dim dict As DictionaryEntry

            ' The pairs from GetUniqueFilterFields are reversed into a second SortedList, so the
            ' field list is sorted by display text. A repeated display text keeps only the last
            ' key seen.
            Dim s As New SortedList
            For Each dict In get_unique
                s(dict.Value) = dict.Key
            Next

            ' The item text is the display name and the value is the field key, which save reads
            ' as FriendlyName and FilterField.
            For Each dict In s
                Dim myli As New ListItem
                myli.Value = CStr(dict.Value)
                myli.Text = CStr(dict.Key)
                lstField.Items.Add(myli)
            Next
        End Sub

        Private Sub btnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEdit.Click

            ErrorText = ""
            txtFilter.Text = ""

            ' Stops here when nothing is selected.
            If lbFilters.SelectedIndex = -1 Then
                ErrorText = "Please select a filter to Edit"
                Exit Sub
            End If

            setVisible("Edit")

            Dim get_unique As New System.Collections.SortedList

            Dim dict As DictionaryEntry
            Dim user As LoggedInUserInfo = [Global].CurrentUser
            Dim u As ConfigUser = ConfigUser.GetOne(CInt(user.siteID), user.userName, user.isAdmin)
            Dim cgf As New ConfigGlobalFilters
            Dim length As Integer = lbFilters.SelectedItem.Value.Length
            Dim al As New ArrayList
            Dim selectedGFs() As ConfigGlobalFilters = u.GlobalFilters

            Dim selectedGF As ConfigGlobalFilters
            Dim selectedGFCollection As String

            ' Stores the stored filter whose key matches the selected item, so the save handler
            ' can remove it later.
            For Each selectedGF In selectedGFs
                selectedGFCollection = selectedGF.FilterField & "|" & selectedGF.Filter
                If selectedGFCollection = lbFilters.SelectedItem.Value Then
                    ViewState("__OldGlobalFilter__") = selectedGF
                End If
            Next

            Try
                ' Splits at the first "|". For "IP|10.*" the length is 7 and the bar is at index
                ' 2, so Right takes 4 characters ("10.*") and Left takes 2 ("IP").
                cgf.Filter = Right(lbFilters.SelectedItem.Value, length - (lbFilters.SelectedItem.Value.IndexOf("|") + 1))
                cgf.FilterField = Left(lbFilters.SelectedItem.Value, lbFilters.SelectedItem.Value.IndexOf("|"))
                cgf.FriendlyName = lbFilters.SelectedItem.Text
                cgf.FriendlyName = cgf.FriendlyName.Replace("[", "").Replace("]", "").Replace(" ", "").Replace("-", "").Replace(cgf.Filter, "")

                lstField.Items.Clear()
                get_unique = RalveLia.Config.SSReportItemConfigFile.GetUniqueFilterFields
                ' Same mapping as in Add (display text as text, key as value), but in the source
                ' list's key order and without the reversal.
                For Each dict In get_unique
                    Dim myli As New ListItem
                    myli.Text = CStr(dict.Value)
                    myli.Value = CStr(dict.Key)
                    lstField.Items.Add(myli)
                Next

                For Each li As ListItem In lstField.Items
                    If li.Value = cgf.FilterField Then
                        li.Selected = True
                    Else
                        li.Selected = False
                    End If
                Next

                ' Reverses the save mapping: "*abc*" gives 3, "*abc" gives 2, "abc*" gives 1 and
                ' anything else 0. A lone "*" both starts and ends with an asterisk, so it gives
                ' 3.
                If cgf.Filter.StartsWith("*") Then
                    If cgf.Filter.EndsWith("*") Then
                        lstFilterType.SelectedIndex = 3
                    Else
                        lstFilterType.SelectedIndex = 2
                    End If
                ElseIf cgf.Filter.EndsWith("*") Then
                    lstFilterType.SelectedIndex = 1
                Else
                    lstFilterType.SelectedIndex = 0
                End If

                ' Removes every asterisk, inner ones included, so the text box shows only the bare
                ' value.
                txtFilter.Text = cgf.Filter.Replace("*", "")
            Catch ex As Exception
                ErrorText = "Error getting global filter information."
            End Try

        End Sub

        Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.Click

            Dim user As LoggedInUserInfo = [Global].CurrentUser
            Dim u As ConfigUser = ConfigUser.GetOne(CInt(user.siteID), user.userName, user.isAdmin)
            Dim al As New ArrayList()

            If lbFilters.SelectedIndex = -1 Then
                ErrorText = "Please select a filter to delete"
                Exit Sub
            End If

            ' The "-9999" placeholder stands for an empty list and has nothing to delete.
            If lbFilters.SelectedItem.Value = "-9999" Then
                ErrorText = "There are no filters to delete."
                Exit Sub
            End If

            Dim cgf As ConfigGlobalFilters
            Dim temp As String
            ' Keeps every filter whose key differs from the selection, so all entries with that
            ' key are removed together.
            For Each cgf In u.GlobalFilters
                temp = cgf.FilterField & "|" & cgf.Filter
                If temp <> lbFilters.SelectedItem.Value Then
                    al.Add(cgf)
                End If
            Next

            u.GlobalFilters = CType(al.ToArray(GetType(ConfigGlobalFilters)), ConfigGlobalFilters())
            Try
                u.Save()
            Catch ex As Exception
                ErrorText = "An error occurred while deleting the filter."
                SSWeb.Utility.Log.Trace("My Global Filters: Site ID = " & [Global].CurrentUser.siteID & "Username = " & [Global].CurrentUser.userName & "ERROR:" & ex.Message, "UserExceptions.log", 1, "", -1)
                Exit Sub
            End Try

            ' Delete runs in list mode, so only the list is refreshed and the view is not
            ' switched.
            loadDefault()

        End Sub
        Private Sub btnViewAllFilters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewAllFilters.Click
            ' The Caller parameter tells the target page which page opened it.
            Response.Redirect("frmViewAllFilters.aspx?Caller=myGlobalFilters")
        End Sub



#End Region

    End Class
End Namespace
