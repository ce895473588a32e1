' Edits the global report settings held in RalveLia.Config.AppConfigFile.Settings: default day
' ranges for custom and standard reports, the custom report item limit, DNS resolving limits and
' the ordered list of row-count options. The first request fills the drop-downs and the row
' options list from the settings, and later requests work on the controls as posted back. Up and
' Down reorder the row options, Add and Remove change them and save at once, and Save writes every
' control back through SaveToXML. Errors go through ErrorText, which Page_Load clears on each
' request and btnSave_Click checks before showing the saved message.
Namespace SSWeb
Public Class frmReportSettings
    Inherits SSWeb.CustomPage

    Private Const TipText_Default As String = "From this page you may set the global values that affect the way end-users view and retreive their reports. You may set the maximum day range for Custom and Standard reports and set the values for number of rows returned. For performance tuning, you may fine tune the DNS resolving."

    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents txtRowsOption As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstRowOptions As System.Web.UI.WebControls.ListBox
    Protected WithEvents btnDown As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lstDefaultCustomReportDayRange As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnUp As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnRowsOptionAdd As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnRowsOptionRemove As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lstDefaultStandardReportDayRange As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstCustReportItemLimit As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstMaxDNSThreads As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstMaxRowsDns As System.Web.UI.WebControls.DropDownList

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
        'Put user code to initialize the page here
        Title = "Report Settings"
        DomainTitle = "Administration Area"
        ErrorText = "" 'MAKES LABEL INVISIBLE

        Call MENU_Functions.BuildAdminMenu(WinXpMenu, Me)

        If Not IsPostBack Then
            TipText = TipText_Default
            CType(btnUp, System.Web.UI.WebControls.Image).ImageUrl = GetTemplateItem("ImagePath") & "BTN-Up.gif"
            CType(btnDown, System.Web.UI.WebControls.Image).ImageUrl = GetTemplateItem("ImagePath") & "BTN-Down.gif"

            ' Loading happens only on the first request because loadInfo appends to lstRowOptions;
            ' running it on a postback would append the stored options again after the posted
            ' ones.
            loadInfo()
        End If
    End Sub

    Private Sub loadInfo()
        btnSave.Visible = True
        Dim config As RalveLia.Config.ConfigSettings
        Try
            config = RalveLia.Config.AppConfigFile.Settings
            ' RowOptionsList is a comma-separated string, e.g. "10,25,0" becomes the items 10, 25
            ' and All, with All keeping the value 0.
            Dim lstRowOpts() As String = config.RowOptionsList.Split(",")
            Dim rO As String
            For Each rO In lstRowOpts
                Dim itm As New ListItem
                If rO = "0" Then
                    itm.Text = "All"
                    itm.Value = 0
                    lstRowOptions.Items.Add(itm)
                Else
                    itm.Text = Val(rO)
                    itm.Value = Val(rO)
                    lstRowOptions.Items.Add(itm)
                End If
            Next


            ' SelectValue adds any stored value missing from a drop-down, so a setting outside the
            ' preset choices is still shown and saved back unchanged.
            SelectValue(lstDefaultCustomReportDayRange, config.DefaultCustomReportDayRange)
            SelectValue(lstCustReportItemLimit, config.DefaultCustomReportItemLimit)
            SelectValue(lstDefaultStandardReportDayRange, config.DefaultStandardReportDayRange)
            SelectValue(lstMaxRowsDns, config.DefaultNumberOfIPToResolve)
            SelectValue(lstMaxDNSThreads, config.MaxThreadsToResolveAtOnce)
        Catch ex As Exception
            ErrorText = "An error occurred while loading the settings."
        End Try
    End Sub

    Private Sub SaveToXML()
        Dim config As RalveLia.Config.ConfigSettings
        Try
            config = RalveLia.Config.AppConfigFile.Settings

            config.DefaultCustomReportItemLimit = lstCustReportItemLimit.SelectedItem.Value
            config.DefaultStandardReportDayRange = lstDefaultStandardReportDayRange.SelectedItem.Value
            config.DefaultCustomReportDayRange = lstDefaultCustomReportDayRange.SelectedItem.Value
            config.DefaultNumberOfIPToResolve = lstMaxRowsDns.SelectedItem.Value
            config.MaxThreadsToResolveAtOnce = lstMaxDNSThreads.SelectedItem.Value

            Dim li As New ListItem
            ' The array is sized to the item count so each option's value lands at its list
            ' position; an empty list gives a zero-length array.
            Dim lst(lstRowOptions.Items.Count - 1) As String
            Dim cnt As Integer = 0
            For Each li In lstRowOptions.Items
                lst(cnt) = li.Value
                cnt = cnt + 1
            Next

            ' Values keep the list order, so items 25, All, 10 are stored as 25, 0 and 10 joined
            ' with commas.
            config.RowOptionsList = Gen_Functions.csvMaker(lst, ",")
            Try
                ' Only a failure in this assignment is reported as a save error; failures reading
                ' the settings or the selected items fall to the outer handler and show the
                ' loading message.
                RalveLia.Config.AppConfigFile.Settings = config
            Catch ex As Exception
                ErrorText = "An error occurred while saving the settings."
                Return
            End Try

        Catch ex As Exception
            ErrorText = "An error occurred while loading the settings."
        End Try
    End Sub

    Private Sub Save()
        Try
            ' SaveToXML catches its own errors and sets ErrorText, so callers learn of a failure
            ' by checking ErrorText, as btnSave_Click does.
            SaveToXML()

        Catch ex As Exception
            ErrorText = "Failed to save settings"
        End Try
    End Sub

    ''' <summary>
    ''' Selects every item whose value equals the given one and clears the rest. When none matches,
    ''' a new item with the value as both text and value is appended and selected, e.g. a stored 45
    ''' with choices 30, 60 and 90 adds a selected 45.
    ''' </summary>
    Private Sub SelectValue(ByVal lst As System.Web.UI.WebControls.DropDownList, ByVal value As String)
        Dim bolIsAvailable As Boolean = False
        Dim itm As ListItem
        For Each itm In lst.Items
            If itm.Value = value Then
                itm.Selected = True
                bolIsAvailable = True
            Else
                itm.Selected = False
            End If
        Next
        If bolIsAvailable = False Then
            itm = New ListItem(value, value)
            itm.Selected = True
            lst.Items.Add(itm)
        End If

    End Sub

    ''' <summary>
    ''' Uses the same matching as SelectValue, but a missing value selects the first item instead of
    ''' adding one.
    ''' </summary>
    Private Sub SelectValueMaxRows(ByVal lst As System.Web.UI.WebControls.DropDownList, ByVal value As String)
        Dim bolIsAvailable As Boolean = False
        Dim itm As ListItem
        For Each itm In lst.Items
            If itm.Value = value Then
                itm.Selected = True
                bolIsAvailable = True
            Else
                itm.Selected = False
            End If
        Next
        If bolIsAvailable = False Then lst.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' RadioButtonList overload with the same rules as the DropDownList SelectValue.
    ''' </summary>
    Private Sub SelectValue(ByVal lst As System.Web.UI.WebControls.RadioButtonList, ByVal value As String)
        Dim bolIsAvailable As Boolean = False
        Dim itm As ListItem
        For Each itm In lst.Items
            If itm.Value = value Then
                itm.Selected = True
                bolIsAvailable = True
            Else
                itm.Selected = False
            End If
        Next
        If bolIsAvailable = False Then
            itm = New ListItem(value, value)
            itm.Selected = True
            lst.Items.Add(itm)
        End If

    End Sub

    ''' <summary>
    ''' Moves the single selected row option up by inserting a copy above it and then removing the
    ''' original, which has shifted down by one.
    ''' </summary>
    Private Sub btnUp_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnUp.Click
        Dim Document As Integer
        Dim li As New ListItem
        Document = lstRowOptions.SelectedIndex

        Dim liSelected As ListItem
        Dim cnt As Integer = 0
        If Document = -1 Then
            ErrorText = "Please select an item to move up."
            Exit Sub
        End If
        ' Every selected item is counted, and the move is refused when more than one is selected.
        For Each liSelected In lstRowOptions.Items
            If liSelected.Selected = True Then
                cnt += 1
            End If
        Next
        If (cnt > 1) Then
            ErrorText = "Please select only one item to move up"
            Exit Sub
        End If
        If lstRowOptions.SelectedIndex > -1 Then
            li.Text = lstRowOptions.Items.Item(Document).Text.ToString
            li.Value = lstRowOptions.Items.Item(Document).Value.ToString
            ' E.g. items 10, 25, 50 with 50 selected: the copy goes in at index 1, giving 10, 50,
            ' 25, 50, and is selected there; removing the original at index 3 leaves 10, 50, 25.
            ' The first item is left where it is.
            If Document > 0 Then
                lstRowOptions.Items.Insert(Document - 1, li)
                lstRowOptions.SelectedIndex = Document - 1
                lstRowOptions.Items.RemoveAt(Document + 1)
            End If
        Else
            ErrorText = "Please select an item to move up"
            Exit Sub
        End If
        ErrorText = ""
    End Sub

    Private Sub btnDown_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnDown.Click
        Dim Document As Integer
        Dim li As New ListItem
        Document = lstRowOptions.SelectedIndex

        Dim liSelected As ListItem
        Dim cnt As Integer = 0
        If Document = -1 Then
            ErrorText = "Please select an item to move down."
            Exit Sub
        End If
        For Each liSelected In lstRowOptions.Items
            If liSelected.Selected = True Then
                cnt += 1
            End If
        Next
        If (cnt > 1) Then
            ErrorText = "Please select only one item to move down"
            Exit Sub
        End If
        li.Text = lstRowOptions.Items.Item(Document).Text.ToString
        li.Value = lstRowOptions.Items.Item(Document).Value.ToString
        ' E.g. items 10, 25, 50 with 10 selected: the copy goes in at index 2, giving 10, 25, 10,
        ' 50, and is selected; removing index 0 leaves 25, 10, 50 with the copy selected at index
        ' 1. The last item is not moved.
        If Not Document = -1 And Document < lstRowOptions.Items.Count - 1 Then
            lstRowOptions.Items.Insert(Document + 2, li)
            lstRowOptions.SelectedIndex = Document + 2
            lstRowOptions.Items.RemoveAt(Document)
            ErrorText = ""
        ElseIf Document = -1 Then
            ErrorText = "Please select an item to move down"
            Exit Sub
        End If
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Save()
        ' Page_Load empties ErrorText on every request, so it is still empty here only if saving
        ' set no error.
        If ErrorText = "" Then
            ResultSuccess = SSWeb.Utility.WebSiteConstants.SavedMessage
        End If
    End Sub

    Private Sub btnRowsOptionAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRowsOptionAdd.Click
        ' Blank input is ignored without a message; other text must pass IsNumeric and is stored
        ' exactly as typed.
        If txtRowsOption.Text.Trim.Length = 0 Then Exit Sub
        If IsNumeric(txtRowsOption.Text) = True Then
            Dim li As New ListItem
            li.Text = txtRowsOption.Text
            li.Value = txtRowsOption.Text
            lstRowOptions.Items.Add(li)
            Try
                ' Saving right away persists the new option together with the current drop-down
                ' selections, without pressing Save.
                Save()
            Catch ex As Exception
            End Try
        Else
            ErrorText = "You must insert a numeric value only"
            Exit Sub
        End If
    End Sub

    Private Sub btnRowsOptionRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRowsOptionRemove.Click
        Try
            ' Removal is refused when only one item remains, so this button never empties the
            ' list.
            If lstRowOptions.Items.Count < 2 Then
                ErrorText = "You must have at least one item in the Row Options list box."
                Exit Sub
            End If
            lstRowOptions.Items.Remove(lstRowOptions.SelectedItem)
            Try
                ' As with Add, the change and all current selections are saved at once.
                Save()
            Catch ex As Exception
            End Try
        Catch
        End Try
    End Sub

End Class
End Namespace
