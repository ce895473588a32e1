' Runs a three-step wizard where a user edits their site's import settings: time zone, the
' strip-after-semicolon flag, random querystrings, and a list of IP, directory and file exclusions
' and inclusions. On the first request, Page_Load reads the stored ConfigSiteSettings and turns
' the comma lists and Exact import filters into prefixed text lines in one list box. The add
' panels append lines to that list box, and the remove button deletes them. Step 2 compares the
' minute offsets of the old and new time zones to decide which re-process choices to offer, and
' step 3 explains the chosen one. Finish parses the prefixed lines back into the stored lists,
' saves, and notifies the service. Every view is drawn by HideAllPanels followed by a single Show
' method.
Imports System.Net
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Namespace SSWeb

Public Class frmImportSettings
    Inherits CustomPage

    ''' <summary>
    ''' Rebuilt on every request by MENU_Functions.BuildDynamicMenu, with lblAltMenu passed
    ''' alongside.
    ''' </summary>
    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents TimeZoneDropList As DropDownList
    Protected WithEvents ChoosePanel As Panel
    Protected WithEvents VerifyPanel As Panel
    ''' <summary>
    ''' Working list of every exclusion and inclusion, kept as display text with a prefix such as
    ''' "IP Address: " or "Include Directory: ". btnPage3Finish_Click parses these prefixes, so this
    ''' text format is the only carrier of the entries between loading and saving.
    ''' </summary>
    Protected WithEvents lbDynamicExtensions As ListBox
    Protected WithEvents FinishText As Label
    Protected WithEvents FinishUpPanel As Panel
    Protected WithEvents lblAltMenu As Label
    Protected WithEvents btnDynamicRemove As LinkButton
    Protected WithEvents btnPage1Next As LinkButton
    Protected WithEvents btnPage2Back As LinkButton
    Protected WithEvents btnPage2Next As LinkButton
    Protected WithEvents btnPage3Back As LinkButton
    Protected WithEvents btnPage3Finish As LinkButton
    Protected WithEvents DoneText As Label
    Protected WithEvents DonePanel As Panel
    Protected WithEvents Label2 As Label
    Protected WithEvents Linkbutton1 As LinkButton
    Protected WithEvents Listbox1 As ListBox
    Protected WithEvents Linkbutton2 As LinkButton
    Protected WithEvents Label3 As Label
    Protected WithEvents Linkbutton3 As LinkButton
    Protected WithEvents Listbox2 As ListBox
    Protected WithEvents Linkbutton4 As LinkButton
    ''' <summary>
    ''' Its selected value, compared in lower case, picks which add panel AddExclusionButton_Click
    ''' opens: ip, iprange, directory, filename, incdirectory or incfilename.
    ''' </summary>
    Protected WithEvents ExclusionType As DropDownList
    Protected WithEvents Radiobuttonlist1 As RadioButtonList
    Protected WithEvents ExcludeIPPanel As Panel
    Protected WithEvents AddExclusionButton As LinkButton
    Protected WithEvents IPToExclude As TextBox
    Protected WithEvents IPExclusionBack As LinkButton
    Protected WithEvents IPExclusionNext As LinkButton
    Protected WithEvents IPExclusionRangeBack As LinkButton
    Protected WithEvents IPExclusionRangeNext As LinkButton
    Protected WithEvents DirectoryExclusionBack As LinkButton
    Protected WithEvents DirectoryExclusionNext As LinkButton
    Protected WithEvents FilenameExclusionBack As LinkButton
    Protected WithEvents FilenameExclusionNext As LinkButton
    Protected WithEvents Label5 As Label
    Protected WithEvents Label6 As Label
    Protected WithEvents Label1 As Label
    Protected WithEvents ExcludeIPRangePanel As Panel
    Protected WithEvents ExcludeDirectoryPanel As Panel
    Protected WithEvents ExcludeFilenamePanel As Panel
    Protected WithEvents IPRangeStart As TextBox
    Protected WithEvents IPRangeStop As TextBox
    Protected WithEvents DirectoryToExclude As TextBox
    Protected WithEvents FileToExclude As TextBox
    Protected WithEvents IPExclusionButtonsRow As HtmlTableRow
    Protected WithEvents IPExclusionRangeButtonsRow As HtmlTableRow
    Protected WithEvents DirectoryExclusionButtonsRow As HtmlTableRow
    Protected WithEvents FilenameExclusionButtonsRow As HtmlTableRow
    Protected WithEvents Label4 As Label
    Protected WithEvents RandomQuerystringsBox As TextBox
    Protected WithEvents Label7 As Label
    Protected WithEvents chkStripAfterSemi As CheckBox
    Protected WithEvents Label8 As Label
    Protected WithEvents DirectoryInclusionNext As LinkButton
    Protected WithEvents DirectoryInclusionBack As LinkButton
    Protected WithEvents Label9 As Label
    Protected WithEvents FilenameInclusionNext As LinkButton
    Protected WithEvents FilenameInclusionBack As LinkButton
    Protected WithEvents DirectoryToInclude As TextBox
    Protected WithEvents IncludeDirectoryPanel As Panel
    Protected WithEvents FileToInclude As TextBox
    Protected WithEvents IncludeFilenamePanel As Panel
    Protected WithEvents DirectoryInclusionButtonsRow As HtmlTableRow
    Protected WithEvents FilenameInclusionButtonsRow As HtmlTableRow
    ''' <summary>
    ''' Filled by ShowPage2 with either one item valued "reprocessing" or two items, the first
    ''' valued as a single space. Later code tests only for the value "reprocessing".
    ''' </summary>
    Protected WithEvents Page2Option As RadioButtonList

#Region " Class Declarations "
    ''' <summary>
    ''' Tip texts, one per wizard view. Each Show method assigns its own text to TipText.
    ''' </summary>
    Const TipText_Page1 As String = "On this page, you may change the time zone your site gets reported in, as well as any resources that are excluded from processing. <font class=tiptextcaution>Please be aware that changing the time zone may require your statistics to be re-processed.  This may take several hours, during which your statistics will be unavailable.</font>  Changes will not be saved until you complete this wizard."
    Const TipText_ExcludeIPAddess As String = "Please enter the IP address below that you wish to completely exclude from your statistics.  Use dotted quad format for the IP address.  (ex: <i>116.33.58.99</i>)  Changes will not be saved until you complete this wizard."
    Const TipText_ExcludeIPAddessRange As String = "Please enter the IP address range below that you wish to completely exclude from your statistics.  Use dotted quad format for the IP addresses.  (ex: <i>116.33.58.99</i>)  Changes will not be saved until you complete this wizard."
    Const TipText_ExcludeDirectory As String = "Please enter the full directory that you wish to completely exclude from your statistics.  The directory must be relative to the root of the site. (ex: <i>/images</i> or <i>/customer/order</i>)  Any subdirectories of the chosen directory will also be excluded."
    Const TipText_ExcludeFilename As String = "Please enter the full path and filename that you wish to completely exclude from your statistics.  The path must be relative to the root of the site. (ex: <i>/images/spacer.gif</i> or <i>/customer/order/about.htm</i>)"
    Const TipText_IncludeDirectory As String = "Please enter the full directory that you wish to include in your statistics.  All other files and directories not specified as Includes will be excluded automatically.  The directory must be relative to the root of the site. (ex: <i>/images</i> or <i>/customer/order</i>)  Any subdirectories of the chosen directory will also be included unless specifically excluded."
    Const TipText_IncludeFilename As String = "Please enter the full path and filename that you wish to include in your statistics.  All other files and directories not specified as Includes will be excluded automatically.  The path must be relative to the root of the site. (ex: <i>/images/spacer.gif</i> or <i>/customer/order/about.htm</i>)"
    Const TipText_Page2 As String = "On this page you may select to re-process your statistics or to not re-process your statistics. The option to not re-process your statistics may not be available depending on what you changed in Step 1."
    Const TipText_Page3 As String = "The changes you have made are about to be finalized.  Please ensure that you have read and understand the text below, as it explains the effects of the changes you are about to make."
    Const TipText_Done As String = "The changes you have made have now been finalized.  If you have chosen to do so, your site may be re-processed and may become unavailable for some time."
#End Region

#Region " Script "

    ''' <summary>
    ''' Status caption. It is set only inside Page_Load's first-request branch, and the field
    ''' initializer runs on every request, so on postbacks it reads "Step 1 of 3".
    ''' </summary>
    Public currentAction As String = "Step 1 of 3"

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
    ''' Runs on every request but loads stored settings only on the first GET. On postbacks the
    ''' controls keep the user's unsaved edits rather than being overwritten.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Set the page title for display
        Me.Title = "Site Import Settings"
        ' Cleared at the start of each request so only a message set by this request's event
        ' handlers is shown.
        Me.ErrorText = ""

        Dim clsUser As LoggedInUserInfo = [Global].CurrentUser

        'Build the Menu
        MENU_Functions.BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)

        If Not (IsPostBack) Then
            'Retrieve the default ID for the timezone
            Dim defaultTimeId As Object = RalveLia.Config.TimeZoneList.GetDefaultID

            ' A stored TimeZoneID of 0 means the site has no zone of its own, so the list default
            ' is kept.
            Dim currentSetting As RalveLia.Config.ConfigSiteSettings = RalveLia.Config.ConfigSiteSettings.GetOne(CInt(clsUser.siteID))
            If currentSetting.TimeZoneID <> 0 Then
                defaultTimeId = currentSetting.TimeZoneID
            End If

            ' CurrentAction is compared case-insensitively. Only "reimporting" and "moving" mark
            ' the site as busy, and both hide Next so the wizard cannot advance past step 1.
            If currentSetting.CurrentAction.ToLower = "reimporting" Then
                currentAction = "Currently Re-processing"

                HideAllPanels()
                ShowPage1()

                btnPage1Next.Visible = False
            ElseIf currentSetting.CurrentAction.ToLower = "moving" Then
                currentAction = "Currently Moving Site"

                HideAllPanels()
                ShowPage1()

                btnPage1Next.Visible = False
            Else
                currentAction = "Step 1 of 3"

                btnPage1Next.Visible = True
            End If

            ' hide main panels and display the first one
            HideAllPanels()
            ' ShowPage1 may make Next visible again, so the check below has to come after it.
            ShowPage1()
            If currentAction <> "Step 1 of 3" Then
                btnPage1Next.Visible = False
            End If

            Dim aTimeZoneEntry As RalveLia.Config.TimeZoneEntry
            Dim aListItem As ListItem
            For Each aTimeZoneEntry In RalveLia.Config.TimeZoneList.GetAll
                ' Each item's value is the zone ID as a string, which ShowPage2 and the Finish
                ' handler read back with Integer.Parse.
                aListItem = New ListItem(aTimeZoneEntry.ToString, aTimeZoneEntry.ID.ToString)
                TimeZoneDropList.Items.Add(aListItem)

                ' defaultTimeId is an Object, so this equality is late-bound. It selects the
                ' stored zone, or the list default when the site has none.
                If aTimeZoneEntry.ID = defaultTimeId Then aListItem.Selected = True
            Next

            'Set the strip after semicolon settings
            chkStripAfterSemi.Checked = currentSetting.StripAfterSemicolon

            'Populate the exclusion list
            Dim tmpResourceList() As String
            Dim tmpResourceString As String
            Dim tmpParsedIPs() As String
            lbDynamicExtensions.Items.Clear()
            tmpResourceList = currentSetting.IPExcludeList.Split(","c)
            System.Array.Sort(tmpResourceList)
            For Each tmpResourceString In tmpResourceList
                If tmpResourceString.Length > 0 Then
                    If tmpResourceString.IndexOf("-") > 0 Then
                        tmpParsedIPs = tmpResourceString.Split("-"c)
                        Me.lbDynamicExtensions.Items.Add("IP Range: " & tmpParsedIPs(0).Trim & " - " & tmpParsedIPs(1).Trim)
                    Else
                        Me.lbDynamicExtensions.Items.Add("IP Address: " & tmpResourceString.Trim)
                    End If
                End If
            Next

            tmpResourceList = currentSetting.DirectoryExcludeList.Split(","c)
            System.Array.Sort(tmpResourceList)
            For Each tmpResourceString In tmpResourceList
                If tmpResourceString.Length > 0 Then
                    ' Include directories are stored wrapped as ">>path<<". The length test needs
                    ' more than four characters, so ">>/<<" (length 5) shows as "Include
                    ' Directory: /". Substring(2, length - 4) strips the two markers from each
                    ' end.
                    If tmpResourceString.Trim.StartsWith(">>") And tmpResourceString.Trim.EndsWith("<<") And tmpResourceString.Length > 4 Then
                        Me.lbDynamicExtensions.Items.Add("Include Directory: " & tmpResourceString.Trim.Substring(2, tmpResourceString.Trim.Length - 4))
                    Else
                        Me.lbDynamicExtensions.Items.Add("Directory: " & tmpResourceString.Trim)
                    End If
                End If
            Next

            ' File masks are kept as the site's Exact import filters, includes as InclusiveMatchingOnly.
            For Each aFilter As RalveLia.Config.ImportFilters.ImportFilterBase In currentSetting.importFilterList
                ' Only Exact filters are listed. Filters of other types are never shown here, and
                ' Finish leaves them in place.
                If aFilter.type = RalveLia.Config.ImportFilters.ImportFilterType.Exact Then
                    If aFilter.matchBehavior = RalveLia.Config.ImportFilters.ImportFilterMatchBehaviorType.InclusiveMatchingOnly Then
                        Me.lbDynamicExtensions.Items.Add("Include File: " & aFilter.filterValue)
                    Else
                        Me.lbDynamicExtensions.Items.Add("File: " & aFilter.filterValue)
                    End If
                End If
            Next

            RandomQuerystringsBox.Text = currentSetting.RandomQuerystrings
        End If
    End Sub

    ''' <summary>
    ''' Hides every step panel, add panel, add-panel button row and step button. Each Show method
    ''' calls this first and then turns on only its own controls. DonePanel is not touched here.
    ''' </summary>
    Private Sub HideAllPanels()
        Me.FinishUpPanel.Visible = False
        Me.ChoosePanel.Visible = False
        Me.VerifyPanel.Visible = False

        Me.btnPage1Next.Visible = False
        Me.btnPage2Back.Visible = False
        Me.btnPage2Next.Visible = False
        Me.btnPage3Back.Visible = False
        Me.btnPage3Finish.Visible = False

        Me.IPExclusionButtonsRow.Visible = False
        Me.IPExclusionRangeButtonsRow.Visible = False
        Me.DirectoryExclusionButtonsRow.Visible = False
        Me.FilenameExclusionButtonsRow.Visible = False
        Me.DirectoryInclusionButtonsRow.Visible = False
        Me.FilenameInclusionButtonsRow.Visible = False

        Me.ExcludeIPPanel.Visible = False
        Me.ExcludeIPRangePanel.Visible = False
        Me.ExcludeDirectoryPanel.Visible = False
        Me.ExcludeFilenamePanel.Visible = False
        Me.IncludeDirectoryPanel.Visible = False
        Me.IncludeFilenamePanel.Visible = False
    End Sub

    ''' <summary>
    ''' Reloads the site settings on every call, so Next visibility follows the current stored
    ''' CurrentAction rather than the state at first load.
    ''' </summary>
    Private Sub ShowPage1()
        HideAllPanels()

        Me.ChoosePanel.Visible = True
        TipText = TipText_Page1

        Dim currentSetting As RalveLia.Config.ConfigSiteSettings = RalveLia.Config.ConfigSiteSettings.GetOne(CInt([Global].CurrentUser.siteID))
        Me.btnPage1Next.Visible = Not (currentSetting.CurrentAction.ToLower = "reimporting" Or currentSetting.CurrentAction.ToLower = "moving")
    End Sub

    ''' <summary>
    ''' Picks the re-process choices by comparing the stored zone's MinuteOffset with that of the
    ''' zone selected in the drop-down.
    ''' </summary>
    Private Sub ShowPage2()
        'Check if the time zone changed
        'Retrieve the default ID for the timezone
        Dim defaultTimeId As Object
        Dim clsUser As LoggedInUserInfo = [Global].CurrentUser
        defaultTimeId = RalveLia.Config.TimeZoneList.GetDefaultID

        Dim currentSetting As RalveLia.Config.ConfigSiteSettings = RalveLia.Config.ConfigSiteSettings.GetOne(CInt(clsUser.siteID))
        If currentSetting.TimeZoneID <> 0 Then
            defaultTimeId = currentSetting.TimeZoneID
        End If

        Dim defaultTimeOffset As RalveLia.Config.TimeZoneEntry = RalveLia.Config.TimeZoneList.GetOne(CInt(defaultTimeId))
        Dim newTimeOffset As RalveLia.Config.TimeZoneEntry = RalveLia.Config.TimeZoneList.GetOne(Integer.Parse(TimeZoneDropList.SelectedItem.Value))

        ' The list is rebuilt only when its item count doesn't fit the case: two items when the
        ' offsets match, one when they differ. Going Back and Next without changing the case
        ' therefore keeps the user's earlier choice. For example, if the stored offset is -300 and
        ' the new one is 60, a two-item list is cleared and only "reprocessing" is added.
        If (defaultTimeOffset.MinuteOffset = newTimeOffset.MinuteOffset And (Me.Page2Option.Items.Count <> 2)) _
        Or (defaultTimeOffset.MinuteOffset <> newTimeOffset.MinuteOffset And (Me.Page2Option.Items.Count <> 1)) Then
            Me.Page2Option.Items.Clear()
            ' The no-re-process option exists only when the offset is unchanged. Its value is a
            ' single space, which later code treats as "not reprocessing".
            If defaultTimeOffset.MinuteOffset = newTimeOffset.MinuteOffset Then
                Me.Page2Option.Items.Add(New ListItem("Do not re-process: Will not re-process your statistics, but will make the setting changes you have requested take effect from this moment on. This option will not result in any statistic downtime.<br>", " "))
            End If
            Me.Page2Option.Items.Add(New ListItem("Re-process statistics: Will re-process all of your statistics to reflect the changes you have made. Please be aware that this option may take several hours to complete depending on the size of your site.  Your statistics will be unavailable while the site re-processes.", "reprocessing"))
            ' Item 0 is the no-re-process option when it exists, otherwise the only item,
            ' "reprocessing".
            Me.Page2Option.Items(0).Selected = True
        End If

        TipText = TipText_Page2

        HideAllPanels()

        Me.btnPage2Back.Visible = True
        Me.btnPage2Next.Visible = True
        Me.VerifyPanel.Visible = True
    End Sub

    ''' <summary>
    ''' Reads Page2Option.SelectedItem without a null check. This relies on btnPage2Next_Click
    ''' refusing to advance when nothing is selected.
    ''' </summary>
    Private Sub ShowPage3()
        HideAllPanels()

        Me.btnPage3Back.Visible = True
        Me.btnPage3Finish.Visible = True
        Me.FinishUpPanel.Visible = True

        If Page2Option.SelectedItem.Value = "reprocessing" Then
            FinishText.Text = "<p align=justify>" & _
            "When you click on finish, your site will begin re-processing statistics so that they incorporate the changes you have " & _
            "made to your settings.  This may take several hours (depending on the size of your site), but in the end your data " & _
            "will accurately take into account the changes you have made." & _
            "</p>" & _
            "<p align=justify>" & _
            "While your site is re-processed it will be unavailable for statistics reporting.  Please make sure you have " & _
            "generated and printed any reports you may need while the server is unavailable.  Email reports will also be unavailable until the process is complete." & _
            "</p>"
        Else
            FinishText.Text = "<p align=justify>" & _
            "When you click on finish, your settings will be saved and the statistics processor will begin to use your new " & _
            "settings.  Old data will not be changed to reflect these changes, but your statistics will continue to be available." & _
            "</p>"
        End If

        TipText = TipText_Page3
    End Sub

    ''' <summary>
    ''' Each add panel clears its text box when opened, so a value typed earlier and abandoned with
    ''' Back does not reappear.
    ''' </summary>
    Private Sub ShowExcludeIPAddressPanel()
        HideAllPanels()
        Me.ExcludeIPPanel.Visible = True
        Me.IPExclusionButtonsRow.Visible = True
        Me.IPToExclude.Text = ""
        TipText = TipText_ExcludeIPAddess
    End Sub

    Private Sub ShowExcludeIPAddressRangePanel()
        HideAllPanels()
        Me.ExcludeIPRangePanel.Visible = True
        Me.IPExclusionRangeButtonsRow.Visible = True
        Me.IPRangeStart.Text = ""
        Me.IPRangeStop.Text = ""
        TipText = TipText_ExcludeIPAddessRange
    End Sub

    Private Sub ShowExcludeDirectoryPanel()
        HideAllPanels()
        Me.ExcludeDirectoryPanel.Visible = True
        Me.DirectoryExclusionButtonsRow.Visible = True
        Me.DirectoryToExclude.Text = ""
        TipText = TipText_ExcludeDirectory
    End Sub

    Private Sub ShowExcludeFilemaskPanel()
        HideAllPanels()
        Me.ExcludeFilenamePanel.Visible = True
        Me.FilenameExclusionButtonsRow.Visible = True
        Me.FileToExclude.Text = ""
        TipText = TipText_ExcludeFilename
    End Sub

    Private Sub ShowIncludeDirectoryPanel()
        HideAllPanels()
        Me.IncludeDirectoryPanel.Visible = True
        Me.DirectoryInclusionButtonsRow.Visible = True
        Me.DirectoryToInclude.Text = ""
        TipText = TipText_IncludeDirectory
    End Sub

    Private Sub ShowIncludeFilemaskPanel()
        HideAllPanels()
        Me.IncludeFilenamePanel.Visible = True
        Me.FilenameInclusionButtonsRow.Visible = True
        Me.FileToInclude.Text = ""
        TipText = TipText_IncludeFilename
    End Sub

    Private Sub btnDynamicRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDynamicRemove.Click
        Try
            ' SelectedItem is the lowest-index selected item, or Nothing when none is selected.
            ' Any failure from Remove is swallowed. The change affects only the list box until
            ' Finish saves.
            Me.lbDynamicExtensions.Items.Remove(Me.lbDynamicExtensions.SelectedItem)
        Catch
            'In case it is an invalid selection, just ignore it and don't bomb
        End Try
    End Sub

    Private Sub btnPage1Next_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPage1Next.Click
        HideAllPanels()
        ShowPage2()
    End Sub

    Private Sub btnPage2Back_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPage2Back.Click
        HideAllPanels()
        ShowPage1()
    End Sub

    Private Sub btnPage2Next_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPage2Next.Click
        ' SelectedIndex -1 means no option is chosen, so the wizard stays on step 2.
        If Not (Page2Option.SelectedIndex = -1) Then
            HideAllPanels()
            ShowPage3()
        End If
    End Sub

    Private Sub btnPage3Back_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPage3Back.Click
        HideAllPanels()
        ShowPage2()
    End Sub

    ''' <summary>
    ''' Both stored lists and the Exact (file) import filters are rebuilt from the list box from
    ''' scratch, so entries removed on step 1 drop out. Only items with the six prefixes tested
    ''' below are written.
    ''' </summary>
    Private Sub btnPage3Finish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPage3Finish.Click
        Dim clsUser As LoggedInUserInfo = [Global].CurrentUser

        'Save the data
        Dim currentSetting As RalveLia.Config.ConfigSiteSettings = RalveLia.Config.ConfigSiteSettings.GetOne(CInt(clsUser.siteID))
        Dim timeSetting As RalveLia.Config.TimeZoneEntry = RalveLia.Config.TimeZoneList.GetOne(Integer.Parse(TimeZoneDropList.SelectedItem.Value))
        currentSetting.TimeZoneID = timeSetting.ID
        ' CurrentAction is changed only when re-processing is chosen. Otherwise the stored value
        ' is left as it was.
        If Page2Option.SelectedItem.Value = "reprocessing" Then
            currentSetting.CurrentAction = "reprocessing"
        End If
        currentSetting.StripAfterSemicolon = chkStripAfterSemi.Checked
        currentSetting.IPExcludeList = ""
        currentSetting.DirectoryExcludeList = ""
        ' Walks backwards so RemoveAt doesn't shift entries not yet visited. For example, [Exact,
        ' Other, Exact] becomes [Other].
        For intIdx As Integer = currentSetting.importFilterList.Count - 1 To 0 Step -1
            If currentSetting.importFilterList(intIdx).type = RalveLia.Config.ImportFilters.ImportFilterType.Exact Then
                currentSetting.importFilterList.RemoveAt(intIdx)
            End If
        Next
        currentSetting.RandomQuerystrings = RandomQuerystringsBox.Text
        Dim anItem As ListItem
        Dim aFilter As RalveLia.Config.ImportFilters.FileImportFilter
        ' The six prefixes don't overlap; for instance, "include file: " does not start with
        ' "file: ". The order of the ElseIf tests therefore doesn't change which branch matches.
        For Each anItem In Me.lbDynamicExtensions.Items
            If anItem.Text.Trim.Length > 0 Then
                ' The Substring offsets are the prefix lengths: 12 for "ip address: ", 10 for "ip
                ' range: ", 11 for "directory: ", 19 for "include directory: ", 6 for "file: " and
                ' 14 for "include file: ".
                If anItem.Text.Trim.ToLower.StartsWith("ip address: ") Then
                    If currentSetting.IPExcludeList.Length <> 0 Then
                        currentSetting.IPExcludeList += "," + anItem.Text.Trim.Substring(12).Trim
                    Else
                        currentSetting.IPExcludeList = anItem.Text.Trim.Substring(12).Trim
                    End If
                ElseIf anItem.Text.Trim.ToLower.StartsWith("ip range: ") Then
                    If currentSetting.IPExcludeList.Length <> 0 Then
                        currentSetting.IPExcludeList += "," + anItem.Text.Trim.Substring(10).Trim
                    Else
                        currentSetting.IPExcludeList = anItem.Text.Trim.Substring(10).Trim
                    End If
                ElseIf anItem.Text.Trim.ToLower.StartsWith("directory: ") Then
                    If currentSetting.DirectoryExcludeList.Length <> 0 Then
                        currentSetting.DirectoryExcludeList += "," + anItem.Text.Trim.Substring(11).Trim
                    Else
                        currentSetting.DirectoryExcludeList = anItem.Text.Trim.Substring(11).Trim
                    End If
                ElseIf anItem.Text.Trim.ToLower.StartsWith("include directory: ") Then
                    If currentSetting.DirectoryExcludeList.Length <> 0 Then
                        ' Include directories share DirectoryExcludeList with excluded ones. The
                        ' >> and << markers are what Page_Load uses to tell them apart.
                        currentSetting.DirectoryExcludeList += ",>>" + anItem.Text.Trim.Substring(19).Trim + "<<"
                    Else
                        currentSetting.DirectoryExcludeList = ">>" + anItem.Text.Trim.Substring(19).Trim + "<<"
                    End If
                ElseIf anItem.Text.Trim.ToLower.StartsWith("file: ") Then
                    ' "File: " lines get a new FileImportFilter with its default match behavior.
                    ' "Include File: " lines below also set InclusiveMatchingOnly.
                    aFilter = New RalveLia.Config.ImportFilters.FileImportFilter
                    aFilter.filterValue = anItem.Text.Trim.Substring(6).Trim
                    currentSetting.importFilterList.Add(aFilter)
                ElseIf anItem.Text.Trim.ToLower.StartsWith("include file: ") Then
                    aFilter = New RalveLia.Config.ImportFilters.FileImportFilter
                    aFilter.matchBehavior = RalveLia.Config.ImportFilters.ImportFilterMatchBehaviorType.InclusiveMatchingOnly
                    aFilter.filterValue = anItem.Text.Trim.Substring(14).Trim
                    currentSetting.importFilterList.Add(aFilter)
                End If
            End If
        Next
        ' If Save throws, the error message is shown and the handler returns before the service is
        ' notified and before the success view. Step 3 stays on screen so the user can try again.
        Try
            currentSetting.Save()
        Catch ex As Exception
            Me.ErrorText = "An error occurred while saving the site settings."
            Exit Sub
        End Try

        ' Called only after a successful save, with the saved site's ID.
        ServiceCommunication.updateOneSite(currentSetting.SiteID)

        ShowSuccess()
    End Sub

    ''' <summary>
    ''' Does not call HideAllPanels. Instead it hides FinishUpPanel and every step button itself,
    ''' then shows DonePanel. The text depends on the same "reprocessing" value that ShowPage3
    ''' tested.
    ''' </summary>
    Private Sub ShowSuccess()
        TipText = TipText_Done
        If Page2Option.SelectedItem.Value = "reprocessing" Then
            DoneText.Text = "<p align=justify>" & _
            "Your site has begun re-processing statistics so that they incorporate the changes you have " & _
            "made to your settings.  This may take several hours (depending on the size of your site), but in the end your data " & _
            "will accurately take into account the changes you have made." & _
            "</p>" & _
            "<p align=justify>" & _
            "While your site is re-processed it will be unavailable for statistics reporting." & _
            "</p>"
        Else
            DoneText.Text = "<p align=justify>" & _
            "Your settings have been saved and the statistics processor will begin to use your new " & _
            "settings.  Old data will not be changed to reflect these changes, but your statistics will continue to be available." & _
            "</p>"
        End If
        Me.DonePanel.Visible = True
        Me.FinishUpPanel.Visible = False
        Me.btnPage1Next.Visible = False
        Me.btnPage2Back.Visible = False
        Me.btnPage2Next.Visible = False
        Me.btnPage3Back.Visible = False
        Me.btnPage3Finish.Visible = False
    End Sub

    Private Sub AddExclusionButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddExclusionButton.Click
        ' Lower-cased with the invariant culture so the match doesn't depend on the server's
        ' locale. An unknown value matches no Case and leaves the view unchanged.
        Select Case ExclusionType.SelectedValue.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Case "ip"
                ShowExcludeIPAddressPanel()
            Case "iprange"
                ShowExcludeIPAddressRangePanel()
            Case "directory"
                ShowExcludeDirectoryPanel()
            Case "filename"
                ShowExcludeFilemaskPanel()
            Case "incdirectory"
                ShowIncludeDirectoryPanel()
            Case "incfilename"
                ShowIncludeFilemaskPanel()
        End Select
    End Sub

    ''' <summary>
    ''' Returns to step 1 without adding anything.
    ''' </summary>
    Private Sub IPExclusionBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles IPExclusionBack.Click
        ShowPage1()
    End Sub

    Private Sub IPExclusionRangeBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles IPExclusionRangeBack.Click
        ShowPage1()
    End Sub

    Private Sub DirectoryExclusionBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DirectoryExclusionBack.Click
        ShowPage1()
    End Sub

    Private Sub FilenameExclusionBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FilenameExclusionBack.Click
        ShowPage1()
    End Sub

    Private Sub IPExclusionNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles IPExclusionNext.Click
        Dim tmpIP As IPAddress
        Dim tmpCheckString As String
        Try
            ' The address must pass both the regular expression and IPAddress.Parse. Any exception
            ' from either check gives the same message.
            If Not (GeneralRegularExpressions.rxIPAddress.IsMatch(Me.IPToExclude.Text.Trim)) Then
                Me.ErrorText = "IP address entered is not valid."
                Exit Sub
            End If
            tmpIP = IPAddress.Parse(Me.IPToExclude.Text.Trim)
        Catch
            Me.ErrorText = "IP address entered is not valid."
            Exit Sub
        End Try
        tmpCheckString = "IP Address: " & Me.IPToExclude.Text.Trim
        If Me.lbDynamicExtensions.Items.FindByText(tmpCheckString) Is Nothing Then
            Me.lbDynamicExtensions.Items.Add(tmpCheckString)
        End If
        ShowPage1()
    End Sub

    Private Sub IPExclusionRangeNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles IPExclusionRangeNext.Click
        Dim tmpIP As IPAddress
        Dim tmpIP2 As IPAddress
        Dim tmpCheckString As String
        Try
            ' Both ends are checked the same way as a single address before they are compared.
            If Not (GeneralRegularExpressions.rxIPAddress.IsMatch(Me.IPRangeStart.Text.Trim)) Then
                Me.ErrorText = "IP address entered is not valid."
                Exit Sub
            End If
            If Not (GeneralRegularExpressions.rxIPAddress.IsMatch(Me.IPRangeStop.Text.Trim)) Then
                Me.ErrorText = "IP address entered is not valid."
                Exit Sub
            End If
            tmpIP = IPAddress.Parse(Me.IPRangeStart.Text.Trim)
            tmpIP2 = IPAddress.Parse(Me.IPRangeStop.Text.Trim)
            ' Ends are compared as numbers, not strings. An equal start and stop is accepted as a
            ' one-address range.
            If IPAddressToNumber(tmpIP) > IPAddressToNumber(tmpIP2) Then
                Me.ErrorText = "Range is not valid.  Start of range must be lower than the end of the range."
                Exit Sub
            End If
        Catch
            Me.ErrorText = "IP address entered is not valid."
            Exit Sub
        End Try
        tmpCheckString = "IP Range: " & Me.IPRangeStart.Text.Trim & " - " & Me.IPRangeStop.Text.Trim
        If Me.lbDynamicExtensions.Items.FindByText(tmpCheckString) Is Nothing Then
            Me.lbDynamicExtensions.Items.Add(tmpCheckString)
        End If
        ShowPage1()
    End Sub

    Private Function IPAddressToNumber(ByVal address As IPAddress) As Long
        Dim result As Long = 0
        For Each addressByte As Byte In address.GetAddressBytes()
            result = result * 256 + addressByte
        Next
        Return result
    End Function

    Private Sub DirectoryExclusionNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DirectoryExclusionNext.Click
        Dim tmpCheckString As String
        ' Backslashes become slashes, and each "//" pair collapses once. For example, "\images\"
        ' becomes "/images/". The normalized text is written back into the box so the user sees it
        ' if a check then fails.
        Me.DirectoryToExclude.Text = Me.DirectoryToExclude.Text.Trim.Replace("\", "/").Replace("//", "/")
        If Me.DirectoryToExclude.Text.Length = 0 Then
            Me.ErrorText = "Please enter a directory name."
            Exit Sub
        End If
        If Not (Me.DirectoryToExclude.Text.StartsWith("/")) Then
            Me.ErrorText = "The directory name should be relative to the root of the site, and therefore should start with a slash (""/"")."
            Exit Sub
        End If
        ' Only exclusion rejects the root. The include handler further down accepts "/".
        If Me.DirectoryToExclude.Text = "/" Then
            Me.ErrorText = "You may not exclude the root directory of the site."
            Exit Sub
        End If
        tmpCheckString = "Directory: " & Me.DirectoryToExclude.Text
        ' A trailing slash is added so "/images" and "/images/" both become "Directory: /images/",
        ' and the duplicate check catches the second.
        If Not (tmpCheckString.EndsWith("/")) Then
            tmpCheckString += "/"
        End If
        If Me.lbDynamicExtensions.Items.FindByText(tmpCheckString) Is Nothing Then
            Me.lbDynamicExtensions.Items.Add(tmpCheckString)
        End If
        ShowPage1()
    End Sub

    Private Sub FilenameExclusionNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FilenameExclusionNext.Click
        Dim tmpCheckString As String
        ' File masks are only checked for being non-empty. Their format is not validated.
        If Me.FileToExclude.Text.Trim.Length = 0 Then
            Me.ErrorText = "Please enter a file mask."
            Exit Sub
        End If
        tmpCheckString = "File: " & Me.FileToExclude.Text.Trim
        If Me.lbDynamicExtensions.Items.FindByText(tmpCheckString) Is Nothing Then
            Me.lbDynamicExtensions.Items.Add(tmpCheckString)
        End If
        ShowPage1()
    End Sub

    Private Sub DirectoryInclusionNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DirectoryInclusionNext.Click
        Dim tmpCheckString As String
        ' Uses the same normalization and leading-slash rule as the exclusion handler, but without
        ' the root check.
        Me.DirectoryToInclude.Text = Me.DirectoryToInclude.Text.Trim.Replace("\", "/").Replace("//", "/")
        If Me.DirectoryToInclude.Text.Length = 0 Then
            Me.ErrorText = "Please enter a directory name."
            Exit Sub
        End If
        If Not (Me.DirectoryToInclude.Text.StartsWith("/")) Then
            Me.ErrorText = "The directory name should be relative to the root of the site, and therefore should start with a slash (""/"")."
            Exit Sub
        End If
        tmpCheckString = "Include Directory: " & Me.DirectoryToInclude.Text
        ' A trailing slash is added as for exclusions, so "/blog" is stored as "Include Directory:
        ' /blog/".
        If Not (tmpCheckString.EndsWith("/")) Then
            tmpCheckString += "/"
        End If
        If Me.lbDynamicExtensions.Items.FindByText(tmpCheckString) Is Nothing Then
            Me.lbDynamicExtensions.Items.Add(tmpCheckString)
        End If
        ShowPage1()
    End Sub

    Private Sub DirectoryInclusionBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DirectoryInclusionBack.Click
        ShowPage1()
    End Sub

    Private Sub FilenameInclusionNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FilenameInclusionNext.Click
        Dim tmpCheckString As String
        ' Include masks, like exclude masks, are only checked for being non-empty.
        If Me.FileToInclude.Text.Trim.Length = 0 Then
            Me.ErrorText = "Please enter a file mask."
            Exit Sub
        End If
        tmpCheckString = "Include File: " & Me.FileToInclude.Text.Trim
        If Me.lbDynamicExtensions.Items.FindByText(tmpCheckString) Is Nothing Then
            Me.lbDynamicExtensions.Items.Add(tmpCheckString)
        End If
        ShowPage1()
    End Sub

    Private Sub FilenameInclusionBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FilenameInclusionBack.Click
        ShowPage1()
    End Sub

#End Region


End Class
End Namespace
