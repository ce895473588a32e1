' Lets the logged-in user list, create, edit and delete named custom reports, each an ordered list
' of report items kept in the CustomReports collection of the user's ConfigUser record. On the
' first request Page_Load fills lstReport, and the Go, Add Report and Back buttons then switch
' between the list view and an item editor through showVisible. In the editor, lbReportItems holds
' the items still available and lbAddedItems holds the chosen ones; the add, remove, up and down
' handlers only rearrange these list boxes and touch no stored data. Save and Delete change the
' user's collections, call cuser.Save and redirect back to this page, so it starts again in list
' view. Each method that reads or writes configuration fetches the user afresh with
' ConfigUser.GetOne from the current site ID, user name and admin flag.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports RalveLia.Config
Imports ALSARO.WebControls.Navigation
Imports SSWeb.Utility

Namespace SSWeb
Public Class frmMyCustomReports

    Inherits CustomPage

    ''' <summary>
    ''' Filled by MENU_Functions.BuildDynamicMenu on every load, with lblAltMenu passed alongside
    ''' it.
    ''' </summary>
    Protected WithEvents WinXpMenu As Global.ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents lblReportName As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Visible only in Add mode; btnSave takes its visibility as the sign that a new report is
    ''' being created.
    ''' </summary>
    Protected WithEvents txtReportName As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Shows the name of the report being edited; when it is visible, btnSave updates that existing
    ''' report instead of creating a new one.
    ''' </summary>
    Protected WithEvents lblRptName As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Left box: catalogue items not yet in the report. Its Value and Text both hold the item name.
    ''' </summary>
    Protected WithEvents lbReportItems As Global.System.Web.UI.WebControls.ListBox
    ''' <summary>
    ''' Right box: items chosen for the report. Its top-to-bottom order is the order btnSave writes
    ''' into reportItems.
    ''' </summary>
    Protected WithEvents lbAddedItems As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents btnDown As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnUp As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblAltMenu As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnGo As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnAddReport As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnDelete As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnSave As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnAdd As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblReportItems As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAddedItems As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Report list. btnGo, btnDelete and showVisible("Edit") all identify the report by the
    ''' selected item's Text.
    ''' </summary>
    Protected WithEvents lstReport As Global.System.Web.UI.WebControls.ListBox
    Protected WithEvents btnRemove As Global.System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' This row and pnlStartRow2 are shown only in Main mode.
    ''' </summary>
    Protected WithEvents pnlStartRow1 As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents pnlStartRow2 As Global.System.Web.UI.HtmlControls.HtmlTableRow
    ''' <summary>
    ''' Editor row, shown in Add and Edit modes and hidden in Main mode.
    ''' </summary>
    Protected WithEvents pnlConfigRow1 As Global.System.Web.UI.HtmlControls.HtmlTableRow
    ''' <summary>
    ''' Set by every loadReports overload to the number of items in the full catalogue, including
    ''' those that were left out of lbReportItems.
    ''' </summary>
    Protected WithEvents lblItemCount As Global.System.Web.UI.WebControls.Label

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

    ''' <summary>
    ''' Tip shown on the first request.
    ''' </summary>
    Private Const TipText_Default As String = "Custom Reports allow you to design reports taylored to fit your needs.  They allow you to make reports for specific uses (ex. ""Monday morning overview"" or ""for the CEO""), or just to see the information you need.  "
    ''' <summary>
    ''' Tip shown after Add Report switches the page into Add mode.
    ''' </summary>
    Private Const TipText_AddReport As String = "You now have the option to add items to your custom report.  Please select report items from the left to add to the box on the right.  You may select more than one to move at a time.  Once you have moved the report items you wish to include, enter a name for your new custom report and click [save]."

    ''' <summary>
    ''' Runs on every request, including postbacks from the buttons below.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Title = "My Custom Reports"
        ' The menu is rebuilt and ResultSuccess cleared on postbacks too, so a saved message does
        ' not carry over into the next request.
        MENU_Functions.BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)
        ResultSuccess = ""
        ' showVisible must run before getReports, because showVisible("Main") makes Go and Delete
        ' visible and getReports hides them again when the user has no custom reports.
        If Not (IsPostBack) Then
            showVisible("Main")
            getReports()
            TipText = TipText_Default
            ErrorText = ""
        End If

    End Sub

    ''' <summary>
    ''' Fills lstReport from the user's CustomReports in collection order. On any failure it sets
    ''' ErrorText and logs the exception, leaving the list as far as it got.
    ''' </summary>
    Private Sub getReports()
        Try
            Dim ip As LoggedInUserInfo = [Global].CurrentUser
            Dim cuser As ConfigUser = ConfigUser.GetOne(CInt(ip.siteID), ip.userName, ip.isAdmin)
            Dim i As Integer = 0
            Dim reportCount As Boolean = False
            ' CustomReports is copied into a typed array, and the loop walks that copy.
            Dim a() As ConfigReport = CType(cuser.CustomReports.ToArray(GetType(ConfigReport)), ConfigReport())

            lstReport.Items.Clear()

            Dim cr As ConfigReport
            For Each cr In a
                Dim listItem As New ListItem
                listItem.Text = cr.subReportName
                ' Value joins the name and the custom flag with "|", while Text holds only the
                ' name, and Text is what the other handlers read.
                listItem.Value = cr.subReportName & "|" & cr.custom
                lstReport.Items.Add(listItem)
                reportCount = True
            Next
            ' With no reports, a placeholder entry with an empty value is shown, and Go and Delete
            ' are hidden so they cannot act on it.
            If reportCount = False Then
                Dim listItem As New ListItem
                listItem.Text = "No Custom Reports"
                listItem.Value = ""
                lstReport.Items.Add(listItem)
                btnGo.Visible = False
                btnDelete.Visible = False
            Else
                ' Selecting the first report means Go and Delete have a SelectedItem without the
                ' user clicking one.
                lstReport.Items(0).Selected = True
            End If

        Catch ex As Exception
            ' The user sees a generic message, and the site, user name and exception message go to
            ' UserExceptions.log.
            ErrorText = "An error occurred while loading the reports."
            Log.Trace("My Custom Reports: Site ID = " & [Global].CurrentUser.siteID & "Username = " & [Global].CurrentUser.userName & "ERROR:" & ex.Message, "UserExceptions.log", 1, "", -1)
        End Try
    End Sub

    ''' <summary>
    ''' Switches the page among "Main" (report list), "Add" (new report, name typed in
    ''' txtReportName) and "Edit" (existing report, name shown in lblRptName). Any other value
    ''' changes nothing. btnSave later relies on which of lblRptName and txtReportName is visible.
    ''' </summary>
    Private Sub showVisible(ByVal action As String)
        'Hiding buttons
        If action = "Main" Then
            pnlConfigRow1.Visible = False
            btnSave.Visible = False
            btnBack.Visible = False
            pnlStartRow1.Visible = True
            pnlStartRow2.Visible = True
            btnGo.Visible = True
            btnAddReport.Visible = True
            btnDelete.Visible = True
        ElseIf action = "Add" Then
            ' Main mode never changes lblRptName or txtReportName, so each editor mode sets both
            ' of them explicitly.
            txtReportName.Text = ""
            lblRptName.Visible = False
            pnlConfigRow1.Visible = True
            btnSave.Visible = True
            btnBack.Visible = True
            txtReportName.Visible = True
            pnlStartRow1.Visible = False
            pnlStartRow2.Visible = False
            btnGo.Visible = False
            btnAddReport.Visible = False
            btnDelete.Visible = False
        ElseIf action = "Edit" Then
            ' Requires a selected report. If there is none, SelectedItem is Nothing and this line
            ' throws.
            lblRptName.Text = lstReport.SelectedItem.Text
            lblRptName.Visible = True
            pnlConfigRow1.Visible = True
            btnSave.Visible = True
            btnBack.Visible = True
            txtReportName.Visible = False
            pnlStartRow1.Visible = False
            pnlStartRow2.Visible = False
            btnGo.Visible = False
            btnAddReport.Visible = False
            btnDelete.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Used for a new report: lists every catalogue item for the user in lbReportItems, sorted.
    ''' lbAddedItems is left alone, so the caller clears it.
    ''' </summary>
    Private Sub loadReports()

        Dim ip As LoggedInUserInfo = [Global].CurrentUser
        Dim cuser As ConfigUser = ConfigUser.GetOne(CInt(ip.siteID), ip.userName, ip.isAdmin)
        Dim i As Integer = 0
        Try
            Dim a() As ConfigReportItem = ConfigReport.GetReportItems(cuser)

            lbReportItems.Items.Clear()
            'load all report items into the ListBox control
            Dim li As ListItem
            ' The sort works on a clone, so the array returned by GetReportItems keeps its order.
            ' Array.Sort relies on ConfigReportItem comparing itself to other items, and if it
            ' cannot, the exception lands in the Catch.
            Dim sorted() As ConfigReportItem = CType(a.Clone, ConfigReportItem())
            Array.Sort(sorted)
            Dim cr As ConfigReportItem
            For Each cr In sorted
                li = New ListItem
                li.Text = cr.reportItemName
                li.Value = cr.reportItemName
                lbReportItems.Items.Add(li)
                i += 1
            Next

            ' i counts every sorted item, so here it equals the number of entries placed in the
            ' box.
            lblItemCount.Text = i
        Catch ex As Exception
            ErrorText = "An error occurred while loading the reports."
            Log.Trace("My Custom Reports: Site ID = " & [Global].CurrentUser.siteID & "Username = " & [Global].CurrentUser.userName & "ERROR:" & ex.Message, "UserExceptions.log", 1, "", -1)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds lbReportItems from the catalogue in GetReportItems order, unsorted, and leaves out
    ''' every item whose name matches the Value of an entry in items. btnRemove uses it to return
    ''' removed items to the left box.
    ''' </summary>
    Private Sub loadReports(ByVal items() As ListItem)

        'Loads items from ReportItems into LBReportItems, except for
        'those sent with the argument ListItems(), here as 'items'

        Dim ip As LoggedInUserInfo = [Global].CurrentUser
        Dim cuser As ConfigUser = ConfigUser.GetOne(CInt(ip.siteID), ip.userName, ip.isAdmin)
        Dim i As Integer = 0
        Dim inItems As Boolean = False

        Try
            'put all the report items into the empty collection
            Dim a() As ConfigReportItem = ConfigReport.GetReportItems(cuser)

            'empty current items in the data grid
            lbReportItems.Items.Clear()

            'create a ListItem variable for the loop
            Dim li As ListItem

            'load all report items into the ListBox control
            Dim cr As ConfigReportItem
            Dim x As ListItem
            ' Each catalogue item is compared by name with each entry of items, so the work grows
            ' with catalogue size times items length.
            For Each cr In a
                inItems = False
                'map configReportItem into ListItem
                li = New ListItem
                li.Text = cr.reportItemName
                li.Value = cr.reportItemName

                'compare ListItem to each item in 'items' ListItem
                For Each x In items
                    'if ListItem is found in 'items', 
                    If li.Value = x.Value Then
                        inItems = True
                        Exit For
                    End If
                Next

                'if ListItem is not found in 'items', put it in the report item 'bin' on the left
                If inItems = False Then
                    lbReportItems.Items.Add(li)
                End If
                ' i counts catalogue items whether or not they were excluded. For example, 10
                ' catalogue items and 3 already added leave 7 in the box, but the label shows 10.
                i += 1
            Next

            lblItemCount.Text = i
        Catch ex As Exception
            ErrorText = "An error occurred while loading the reports."
            Log.Trace("My Custom Reports: Site ID = " & [Global].CurrentUser.siteID & "Username = " & [Global].CurrentUser.userName & "ERROR:" & ex.Message, "UserExceptions.log", 1, "", -1)
        End Try
    End Sub

    'this is a suped up loadReports that check a Report Object for report items.
    Private Sub loadReports(ByRef rpt As ConfigReport)

        ' Loads an existing report into the editor. Its items go to lbAddedItems in their stored
        ' order, and every catalogue item not named in the report goes to lbReportItems.
        Dim ip As LoggedInUserInfo = [Global].CurrentUser
        Dim cuser As ConfigUser = ConfigUser.GetOne(CInt(ip.siteID), ip.userName, ip.isAdmin)
        ' This read and the user lookup sit outside the Try, so a Nothing rpt throws to the
        ' caller. btnGo catches that.
        Dim a() As ConfigReportItem = rpt.reportItems
        Dim i As Integer = 0
        Dim inItems As Boolean = False

        Try
            'put all the report items into the empty collection
            Dim l() As ConfigReportItem = ConfigReport.GetReportItems(cuser)

            'empty current items in the data grid
            lbReportItems.Items.Clear()
            ' Both boxes are emptied first, so items from an earlier edit cannot linger.
            lbAddedItems.Items.Clear()

            'create a ListItem variable for the loop
            Dim li As ListItem

            'load all report items from 'rpt' into the 'Added Items' Listbox control
            Dim cr As ConfigReportItem
            ' Nothing entries in reportItems are skipped here and in the comparison loop below.
            For Each cr In a
                If Not cr Is Nothing Then
                    li = New ListItem
                    li.Text = cr.reportItemName
                    li.Value = cr.reportItemName
                    lbAddedItems.Items.Add(li)
                End If
            Next

            'load all report items not in 'rpt' back into the 'Report Items' ListBox control
            Dim inList As ConfigReportItem
            ' The left box follows catalogue order, with no sorting. Each name is compared with
            ' every report item, and the search stops at the first match.
            For Each inList In l
                inItems = False
                'map configReportItem into ListItem
                li = New ListItem
                li.Text = inList.reportItemName
                li.Value = inList.reportItemName

                'compare ListItem to each report item in 'rpt'
                For Each cr In a
                    'if ListItem is found in 'rpt', Then inItems = true
                    If Not cr Is Nothing Then
                        If li.Value = cr.reportItemName Then
                            inItems = True
                            Exit For
                        End If
                    End If
                Next

                'if ListItem is not found in 'rpt', put it in the report item 'bin' on the left
                If inItems = False Then
                    lbReportItems.Items.Add(li)
                End If
                ' As in the other overloads, i counts all catalogue items, not only those placed
                ' in the left box.
                i += 1
            Next

            lblItemCount.Text = i
        Catch ex As Exception
            ErrorText = "An error occurred while loading the reports."
            Log.Trace("My Custom Reports: Site ID = " & [Global].CurrentUser.siteID & "Username = " & [Global].CurrentUser.userName & "ERROR:" & ex.Message, "UserExceptions.log", 1, "", -1)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the single selected entry of lbAddedItems one place up by inserting a copy above it
    ''' and removing the original.
    ''' </summary>
    Private Sub btnUp_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnUp.Click
        Dim selectedIndex As Integer = lbAddedItems.SelectedIndex
        Dim g As New ListItem
        Dim i As Integer = 0
        ' Selections are counted because SelectedIndex reports only the first selected entry, and
        ' moving several at once is refused.
        For Each L As ListItem In lbAddedItems.Items
            If L.Selected Then
                i += 1
            End If
        Next

        If i > 1 Then
            'too many items selected
            ErrorText = "Please select only one item to move up"
            Exit Sub
        Else
            If lbAddedItems.SelectedIndex > -1 Then
                ' The copy takes Text for both Text and Value. Items in this box are created with
                ' equal Text and Value, so nothing is lost.
                g.Text = lbAddedItems.Items(selectedIndex).Text.ToString
                g.Value = lbAddedItems.Items(selectedIndex).Text.ToString
                If selectedIndex > 0 Then

                    ' For A,B,C with C (index 2) selected: insert the copy at 1 to get A,C',B,C,
                    ' select index 1, then remove index 3 to leave A,C',B with the copy selected.
                    ' At index 0 nothing moves.
                    lbAddedItems.Items.Insert(selectedIndex - 1, g)
                    lbAddedItems.SelectedIndex = selectedIndex - 1
                    lbAddedItems.Items.RemoveAt(selectedIndex + 1)
                End If
            Else
                ErrorText = "Please select an item to move up"
                Exit Sub
            End If
        End If
        ' Reached after a move, or when the top item was selected and nothing moved. In both cases
        ' any earlier message is cleared.
        ErrorText = ""
    End Sub

    ''' <summary>
    ''' Moves the single selected entry of lbAddedItems one place down, using the same
    ''' copy-and-remove approach as btnUp_Click.
    ''' </summary>
    Private Sub btnDown_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnDown.Click
        Dim selectedIndex As Integer = lbAddedItems.SelectedIndex
        Dim g As New ListItem
        Dim i As Integer = 0
        For Each L As ListItem In lbAddedItems.Items
            If L.Selected Then
                i += 1
            End If
        Next

        If i > 1 Then
            'too many items selected
            ErrorText = "Please select only one item to move down"
            Exit Sub
        Else
            ' The move needs a selection that is not already the last entry.
            If selectedIndex <> -1 And selectedIndex < lbAddedItems.Items.Count - 1 Then
                g.Text = lbAddedItems.Items(selectedIndex).Text.ToString
                g.Value = lbAddedItems.Items(selectedIndex).Text.ToString
                ' For A,B,C with A (index 0) selected: insert the copy at 2 to get A,B,A',C,
                ' select index 2, then remove index 0 to leave B,A',C with the copy selected at
                ' index 1.
                lbAddedItems.Items.Insert(selectedIndex + 2, g)
                lbAddedItems.SelectedIndex = selectedIndex + 2
                lbAddedItems.Items.RemoveAt(selectedIndex)
            ElseIf selectedIndex = -1 Then
                ErrorText = "Please select an item to move down"
                Exit Sub
            Else
                ' When the last item is selected, the handler exits without moving anything and
                ' without clearing ErrorText.
                Exit Sub
            End If
        End If
        ErrorText = ""
    End Sub

    ''' <summary>
    ''' Opens the selected report in Edit mode.
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        Dim ip As LoggedInUserInfo = [Global].CurrentUser
        Dim cuser As ConfigUser = ConfigUser.GetOne(CInt(ip.siteID), ip.userName, ip.isAdmin)
        Dim custom As Boolean = False
        Try
            'returns either a default sub report or an object from custom reports
            Dim sRptName As String = lstReport.SelectedItem.Text
            ' Any exception from here on, including a missing selection, the lookup, loadReports
            ' or showVisible, ends in the single Catch below, which tells the user to select a
            ' report.
            Dim cr As ConfigReport = ConfigReport.GetReport(sRptName, True, cuser)

            'loads the list boxes with report items.  configReportItems from cr
            'are placed in lbAddedItems, and configReportItems from cuser from
            'which cr was taken are placed in lbReportItems.
            loadReports(cr)
            ' This comes after loadReports so the editor opens with both boxes already filled.
            showVisible("Edit")
        Catch ex As Exception
            ErrorText = "Please select a custom report before trying to edit it."
        End Try
    End Sub

    ''' <summary>
    ''' Enters Add mode with the full sorted catalogue on the left and an empty right box.
    ''' </summary>
    Private Sub btnAddReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddReport.Click
        loadReports()
        showVisible("Add")
        ' The right box is cleared after loadReports, because that overload does not touch
        ' lbAddedItems.
        lbAddedItems.Items.Clear()
        TipText = TipText_AddReport
    End Sub

    ''' <summary>
    ''' Deletes the report selected in lstReport, along with any scheduled custom reports of the
    ''' same name, then saves the user.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Dim ip As LoggedInUserInfo = [Global].CurrentUser
        Dim cuser As ConfigUser = ConfigUser.GetOne(CInt(ip.siteID), ip.userName, ip.isAdmin)
        ' Both collections are copied to arrays so that entries can be removed from the live
        ' collections while the copies are looped over.
        Dim a() As ConfigReport = CType(cuser.CustomReports.ToArray(GetType(ConfigReport)), ConfigReport())
        Dim c() As ConfigScheduledReport = CType(cuser.ScheduledReports.ToArray(GetType(ConfigScheduledReport)), ConfigScheduledReport())

        Dim cr As ConfigReport
        For Each cr In a
            ' Every custom report whose name equals the selected Text is removed, not only the
            ' first. This relies on lstReport having a selected item.
            If cr.subReportName = lstReport.SelectedItem.Text Then
                cuser.CustomReports.Remove(cr)
            End If
        Next
        Dim cs As ConfigScheduledReport
        For Each cs In c
            ' Only scheduled reports flagged Custom are removed, so a non-custom scheduled report
            ' with the same name is kept.
            If cs.Custom = True Then
                If cs.SubReportName = lstReport.SelectedItem.Text Then
                    cuser.ScheduledReports.Remove(cs)
                End If
            End If
        Next
        Try
            cuser.Save()
        Catch ex As Exception
            ErrorText = "An error occurred while deleting the report."
            Log.Trace("My Custom Reports: Site ID = " & [Global].CurrentUser.siteID & "Username = " & [Global].CurrentUser.userName & "ERROR:" & ex.Message, "UserExceptions.log", 1, "", -1)
            Exit Sub
        End Try
        ' Reached only after a successful save. The redirect makes a fresh request, so Page_Load
        ' restarts the page in Main mode with the updated list.
        Response.Redirect("frmMyCustomReports.aspx")

    End Sub

    ''' <summary>
    ''' Saves the editor contents. The branch is chosen by which name control showVisible left
    ''' visible: lblRptName means an existing report is being edited, and txtReportName means a new
    ''' one.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ErrorText = ""
        Dim ip As LoggedInUserInfo = [Global].CurrentUser
        Dim cuser As ConfigUser = ConfigUser.GetOne(CInt(ip.siteID), ip.userName, ip.isAdmin)
        Dim list As ListItem
        Dim r As ConfigReport
        Dim result() As ConfigReport
        Dim AList As ArrayList = New ArrayList

        ' Edit branch: the report is fetched again by its displayed name, and its item list is
        ' replaced with the current contents of lbAddedItems.
        If lblRptName.Visible Then
            Dim cr As ConfigReport
            cr = ConfigReport.GetReport(lblRptName.Text, True, cuser)
            Dim raList As ArrayList = New ArrayList
            Dim ri As ConfigReportItem

            'clear the report report items from the report,
            'so we have a clean slate
            Array.Clear(cr.reportItems, 0, cr.reportItems.Length)

            For Each list In lbAddedItems.Items
                ri = New ConfigReportItem
                ri.reportItemName = list.Text
                ' Items saved from the edit branch get a 200 by 580 size, while new reports use
                ' 300 by 600 further down.
                ri.tableHeight = 200
                ri.tableWidth = 580
                ri.custom = False
                raList.Add(ri)
            Next
            ' The new array follows the right box order top to bottom and replaces the cleared
            ' one.
            cr.reportItems = CType(raList.ToArray(GetType(ConfigReportItem)), ConfigReportItem())

            'get the configreports that are not 
            'currently being edited
            result = CType(cuser.CustomReports.ToArray(GetType(ConfigReport)), ConfigReport())
            ' The collection is rebuilt from its copy in the same order, with the entry whose name
            ' matches swapped for cr. For reports A,B,C with B edited, the result is A, the edited
            ' B, C.
            cuser.CustomReports.Clear()

            'add the edited report to the configreports array

            For Each r In result
                ' Every entry with a matching name is replaced by the same cr object.
                If r.subReportName = cr.subReportName Then
                    r = cr
                End If
                cuser.CustomReports.Add(r)
            Next

            'save cuser
            Try
                cuser.Save()
            Catch ex As Exception
                ErrorText = "An error occurred while saving the report."
                Log.Trace("My Custom Reports: Site ID = " & [Global].CurrentUser.siteID & "Username = " & [Global].CurrentUser.userName & "ERROR:" & ex.Message, "UserExceptions.log", 1, "", -1)
                Exit Sub
            End Try
        ElseIf txtReportName.Visible Then
            ' Add branch: a blank or whitespace-only name is refused before anything else is
            ' checked.
            If txtReportName.Text.Trim = "" Then
                ErrorText = "Please correct the following field(s):<br>Report Name"
                Exit Sub
            End If
            Dim cr As New ConfigReport
            Dim configitems As ArrayList = New ArrayList
            Dim repExists As Boolean = False
            Dim crItem As ConfigReportItem
            Dim replaceString As String
            ' If Parse_ValidateChar returns False, the name is refused and nothing is saved.
            Dim result2 As Boolean = Gen_Functions.Parse_ValidateChar(txtReportName.Text, replaceString)
            If result2 = False Then
                ErrorText = "Invalid charectors in report name. Please use only A-Z, a-z, 0-9."
                Exit Sub
            End If
            ' The stored name is trimmed, and the duplicate check below compares this trimmed form
            ' with the existing names.
            cr.subReportName = txtReportName.Text.Trim
            cr.tableColumns = 1
            cr.removeSummaryTopResults = False

            Dim rpni As ConfigReport
            ' The duplicate check uses exact string equality against each existing custom report
            ' name and stops at the first match.
            For Each rpni In cuser.CustomReports
                If rpni.subReportName = cr.subReportName Then
                    repExists = True
                    Exit For
                End If
            Next

            If repExists = False Then
                For Each list In lbAddedItems.Items
                    crItem = New ConfigReportItem
                    crItem.reportItemName = list.Text
                    ' New report items get a 300 by 600 size and are marked non-custom, in the
                    ' order they appear in the right box.
                    crItem.tableHeight = 300
                    crItem.tableWidth = 600
                    crItem.custom = False
                    configitems.Add(crItem)
                Next

                cr.reportItems = CType(configitems.ToArray(GetType(ConfigReportItem)), ConfigReportItem())
                ' The new report goes at the end of the collection, and the user is saved only in
                ' this path.
                cuser.CustomReports.Add(cr)
                Try
                    cuser.Save()
                Catch ex As Exception
                    ErrorText = "An error occurred while saving the report."
                    Log.Trace("My Custom Reports: Site ID = " & [Global].CurrentUser.siteID & "Username = " & [Global].CurrentUser.userName & "ERROR:" & ex.Message, "UserExceptions.log", 1, "", -1)
                    Exit Sub
                End Try
            Else
                ErrorText = "Report name already exists in your custom reports. Please choose another name."
                Exit Sub
            End If

            'reload reports after save
        End If
        ' Reached after a successful save, or when neither name control was visible. Failures and
        ' validation errors exit earlier and keep the editor on screen.
        Response.Redirect("frmMyCustomReports.aspx")
    End Sub

    ''' <summary>
    ''' Leaves the editor without saving. The list is reloaded after showVisible so an empty list
    ''' can hide Go and Delete again.
    ''' </summary>
    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        ErrorText = ""
        showVisible("Main")
        getReports()
    End Sub

    Private Sub ShowSuccess()
        If lblReportName.Visible = True Or pnlStartRow1.Visible = True Then
            'Success
            ResultSuccess = WebSiteConstants.SavedMessage
        Else
            ResultSuccess = WebSiteConstants.SavedMessage
        End If

    End Sub

    ''' <summary>
    ''' Moves the selected catalogue items into the report, limited by DefaultCustomReportItemLimit
    ''' from the application settings.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnAdd.Click

        Dim repPtrsAll As Integer
        Dim addProblem As Boolean = False
        Dim numSelected As Integer = 0
        Dim numToAdd As Integer = 0
        Dim itemsCollection As New ArrayList

        ' Create an Config Settings Object
        Dim cs As ConfigSettings = AppConfigFile.Settings
        'get the number of report items selected for transfer to the custom report
        'get the number of report items already present in the custom report
        repPtrsAll = lbAddedItems.Items.Count()
        ' For example, a limit of 10 with 8 items already added leaves 2 open places. Selecting 3
        ' refuses the whole move, while selecting 2 moves both.
        Dim numAllowed As Integer = cs.DefaultCustomReportItemLimit - repPtrsAll

        'if there are slots open in the custom report items box
        'and if the number selcted for transfer is not greater than
        'the number of slots open in custom report items box.
        If numAllowed > 0 Then


            If lbReportItems.SelectedIndex = -1 Then
                ErrorText = "Please select a Report Item to add to your report"
                Exit Sub
            Else
                Dim ReportItems As ListItem
                For Each ReportItems In lbReportItems.Items
                    If ReportItems.Selected Then
                        numSelected += 1
                    End If
                Next
                ' The limit is checked against the number selected before any item moves, so a
                ' move is either complete or not started.
                If numSelected <= numAllowed Then
                    Dim ReportItem As ListItem
                    For Each ReportItem In lbReportItems.Items
                        If ReportItem.Selected Then
                            itemsCollection.Add(ReportItem)
                            numToAdd += 1
                        End If
                    Next
                    Dim selectedItems As ListItem()
                    ' The selected items are copied to an array because adding to or removing from
                    ' the boxes while enumerating lbReportItems.Items would break that
                    ' enumeration.
                    selectedItems = CType(itemsCollection.ToArray(GetType(ListItem)), ListItem())
                    For Each ReportItem In selectedItems
                        addProblem = False
                        Try
                            Dim item As ListItem
                            For Each item In lbAddedItems.Items
                                ' Items are matched by Value, so an item already on the right is
                                ' not added twice and stays in the left box.
                                If ReportItem.Value = item.Value Then
                                    addProblem = True
                                    Exit For
                                End If
                            Next
                        Catch ex As Exception
                            Throw ex
                        End Try
                        If Not addProblem Then
                            ' The same ListItem object is moved, so it arrives on the right with
                            ' Selected still True.
                            lbAddedItems.Items.Add(ReportItem)
                            lbReportItems.Items.Remove(ReportItem)
                        End If
                    Next
                    ErrorText = ""
                Else
                    ErrorText = "You can only have " & cs.DefaultCustomReportItemLimit & " report items per custom report. You have chosen too many report items to add to your custom report."
                    Exit Sub
                End If
            End If
        Else
            ErrorText = "You can only have " & cs.DefaultCustomReportItemLimit & " report items per custom report. To add more report items, either remove some existing items or create a new custom report to add the excess items to."
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Removes the selected items from the report and rebuilds the left box so they become
    ''' available again.
    ''' </summary>
    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnRemove.Click
        Dim addedReportItems() As ListItem
        Dim itemsToRemoveCollection As New ArrayList
        Dim itemsNotToRemoveCollection As New ArrayList
        If lbAddedItems.SelectedIndex = -1 Then
            ErrorText = "Please select a Report Item to remove from your report"
            Exit Sub
        Else
            Dim reportItem As ListItem
            For Each reportItem In lbAddedItems.Items
                If reportItem.Selected = True Then
                    itemsToRemoveCollection.Add(reportItem)
                Else
                    itemsNotToRemoveCollection.Add(reportItem)
                End If
            Next
            'ListItems to remove
            Dim selectedItemsToRemove As ListItem()
            ' The selected items are collected first, so lbAddedItems is not changed while it is
            ' being enumerated.
            selectedItemsToRemove = CType(itemsToRemoveCollection.ToArray(GetType(ListItem)), ListItem())
            'Report items NOT to remove (and add back into left ListBox)
            addedReportItems = CType(itemsNotToRemoveCollection.ToArray(GetType(ListItem)), ListItem())

            ' After the removals, loadReports(addedReportItems) fills the left box with every
            ' catalogue item not still on the right, in unsorted catalogue order. Removed items
            ' therefore reappear, and any earlier left-box selection is lost.
            For Each reportItem In selectedItemsToRemove
                lbAddedItems.Items.Remove(reportItem)
            Next
            'reload report items in the ListBox
            loadReports(addedReportItems)

            ErrorText = ""
        End If

    End Sub



End Class

End Namespace
