' Shows and edits four lists of file extensions (dynamic page, download, document and image) that
' are kept in the application's configuration settings. On the first request, loadInfo copies each
' settings list, sorted, into its own list box; on postbacks the list boxes keep their items
' through view state. Each add or remove handler changes one list box, then calls Save, which
' rebuilds all four settings lists from the list boxes and assigns the settings back, and then
' calls loadInfo so the lists show sorted again. Failures are reported by setting ErrorText rather
' than by throwing.
Imports RalveLia.Config
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports ALSARO.WebControls.Navigation
Imports System.Web.UI.WebControls

Namespace SSWeb
    Public Class frmExtensionSettings
        Inherits SSWeb.CustomPage

        ''' <summary>
        ''' Shown as the page tip only on the first, non-postback request.
        ''' </summary>
        Private Const TipText_Default As String = "Extensions outline the categories that each type of file falls into.  Many extensions come pre-configured in RalveLia, but if needed, more can be added.  Changes made to this page will be saved on [add]."

#Region " Web Form Designer Generated Code "

        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()

        End Sub

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#End Region

        ''' <summary>
        ''' Title and admin menu are rebuilt on every request, but the tip and list contents are set
        ''' only when IsPostBack is False, so list edits made during postbacks are not overwritten
        ''' here.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Title = "Extension Settings"
            DomainTitle = "Administration Area"

            MENU_Functions.BuildAdminMenu(Me.WinXpMenu, Me)

            If Not IsPostBack Then
                TipText = TipText_Default
                loadInfo()
            End If
        End Sub

        ''' <summary>
        ''' Each category follows the same steps: take the ArrayList from settings, sort it with its
        ''' default comparer, clear the list box, then add every entry. For example, a list holding
        ''' ".pdf" and ".doc" shows ".doc" first. If an exception is raised, the remaining boxes are
        ''' not filled, the boxes already filled keep their items, and only ErrorText is set.
        ''' </summary>
        Private Sub loadInfo()
            Try
                Dim cs As ConfigSettings = AppConfigFile.Settings
                Dim List As ArrayList
                Dim tt As String

                ' The variable List is reused for each category, so only one settings list is
                ' handled at a time.
                List = cs.DynamicPageExtensions
                List.Sort()
                lbDynamicExtensions.Items.Clear()
                For Each tt In List
                    lbDynamicExtensions.Items.Add(tt)
                Next

                List = cs.DownloadExtensions
                List.Sort()
                lbDownloadExtensions.Items.Clear()
                For Each tt In List
                    lbDownloadExtensions.Items.Add(tt)
                Next

                List = cs.DocumentExtensions
                List.Sort()
                lbDocumentExtensions.Items.Clear()
                For Each tt In List
                    lbDocumentExtensions.Items.Add(tt)
                Next

                List = cs.ImageExtensions
                List.Sort()
                lbImageExtensions.Items.Clear()
                For Each tt In List
                    lbImageExtensions.Items.Add(tt)
                Next
            Catch e As Exception
                ErrorText = "An error occurred while loading the settings."
            End Try
        End Sub

        ''' <summary>
        ''' All four settings lists are cleared before they are refilled, so the list boxes fully
        ''' replace the stored lists. An item missing from a box is dropped from settings, and an
        ''' item that appears twice in a box is stored twice.
        ''' </summary>
        Private Sub SaveToXML()
            Try
                Dim cs As ConfigSettings = AppConfigFile.Settings
                Dim li As ListItem

                cs.DynamicPageExtensions.Clear()
                cs.DownloadExtensions.Clear()
                cs.DocumentExtensions.Clear()
                cs.ImageExtensions.Clear()

                For Each li In lbDocumentExtensions.Items
                    cs.DocumentExtensions.Add(li.Text)
                Next

                For Each li In lbDownloadExtensions.Items
                    cs.DownloadExtensions.Add(li.Text)
                Next

                For Each li In lbDynamicExtensions.Items
                    cs.DynamicPageExtensions.Add(li.Text)
                Next

                For Each li In lbImageExtensions.Items
                    cs.ImageExtensions.Add(li.Text)
                Next

                ' The assignment has its own Try so that a failure while storing the settings
                ' gives a different message from a failure while building the lists.
                Try
                    AppConfigFile.Settings = cs
                Catch ex As Exception
                    ErrorText = "An error occurred while saving the settings."
                    Exit Sub
                End Try
            Catch ex As Exception
                ErrorText = "An error occurred while loading the settings."
            End Try
        End Sub

        ''' <summary>
        ''' Every add and remove handler saves through this method, so each single edit writes all
        ''' four categories.
        ''' </summary>
        Private Sub Save()
            Try
                SaveToXML()
            Catch ex As Exception
                ErrorText = "Failed to save settings"
            End Try
        End Sub

        ''' <summary>
        ''' Selects every item whose Value equals value and clears the selection on all others. When
        ''' no item matches, a new item is added with value as both its text and its value, and that
        ''' item is selected. For example, with items "10" and "20" and value "15", both are
        ''' deselected and "15" is added as the selection.
        ''' </summary>
        Private Sub SelectValue(ByVal lst As DropDownList, ByVal value As String)
            Dim li As ListItem
            Dim FoundIt As Boolean = False
            For Each li In lst.Items
                If li.Value = value Then
                    li.Selected = True
                    FoundIt = True
                Else
                    li.Selected = False
                End If
            Next
            If Not FoundIt Then
                li = New ListItem(value, value)
                li.Selected = True
                lst.Items.Add(li)
            End If
        End Sub

        ''' <summary>
        ''' Matches the same way as SelectValue, but when nothing matches it selects the first item
        ''' by index instead of adding a new one.
        ''' </summary>
        Private Sub SelectValueMaxRows(ByVal lst As DropDownList, ByVal value As String)
            Dim li As ListItem
            Dim FoundIt As Boolean = False
            For Each li In lst.Items
                If li.Value = value Then
                    li.Selected = True
                    FoundIt = True
                Else
                    li.Selected = False
                End If
            Next
            If Not FoundIt Then
                lst.SelectedIndex = 0
            End If
        End Sub

        ''' <summary>
        ''' Same matching and add-if-missing behaviour as the DropDownList overload, applied to a
        ''' RadioButtonList.
        ''' </summary>
        Private Sub SelectValue(ByVal lst As RadioButtonList, ByVal value As String)
            Dim li As ListItem
            Dim FoundIt As Boolean = False
            For Each li In lst.Items
                If li.Value = value Then
                    li.Selected = True
                    FoundIt = True
                Else
                    li.Selected = False
                End If
            Next
            If Not FoundIt Then
                li = New ListItem(value, value)
                li.Selected = True
                lst.Items.Add(li)
            End If
        End Sub

        ''' <summary>
        ''' The success message is set only when ErrorText is still empty after Save, so any error
        ''' reported by SaveToXML suppresses it.
        ''' </summary>
        Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Save()
            If ErrorText = "" Then
                ResultSuccess = Utility.WebSiteConstants.SavedMessage
            End If
        End Sub

        ''' <summary>
        ''' Input that is empty or only whitespace is ignored. A single leading "*" is removed, then
        ''' "." is added if it is missing: "*.jpg" becomes ".jpg", "png" becomes ".png", and "*png"
        ''' becomes ".png". An extension that is already listed is added again.
        ''' </summary>
        Private Sub btnDynamicAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDynamicAdd.Click
            If txtDynamicAdd.Text.Trim.Length = 0 Then Exit Sub

            If txtDynamicAdd.Text.StartsWith("*") Then
                txtDynamicAdd.Text = txtDynamicAdd.Text.Substring(1)
            End If

            If Not txtDynamicAdd.Text.StartsWith(".") Then
                txtDynamicAdd.Text = "." & txtDynamicAdd.Text
            End If

            ' The new item goes to the end of the box. The loadInfo call after Save reloads the
            ' lists from settings, which puts the items back in sorted order.
            lbDynamicExtensions.Items.Add(txtDynamicAdd.Text)

            ' The text box is cleared before saving so it is empty after the postback whether or
            ' not the save succeeds.
            txtDynamicAdd.Text = ""
            Save()
            loadInfo()
        End Sub

        ''' <summary>
        ''' When nothing is selected, SelectedItem is Nothing. Any exception from Remove is ignored,
        ''' and Save still runs, writing all four lists back unchanged.
        ''' </summary>
        Private Sub btnDynamicRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDynamicRemove.Click
            Try
                lbDynamicExtensions.Items.Remove(lbDynamicExtensions.SelectedItem)
            Catch
            End Try
            Save()
            loadInfo()
        End Sub

        ''' <summary>
        ''' Uses the same blank check and "*" and "." normalization as the dynamic-page handler.
        ''' CStr on the already-String Text leaves it as it is.
        ''' </summary>
        Private Sub btnDownloadAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownloadAdd.Click
            If txtDownloadAdd.Text.Trim.Length = 0 Then Exit Sub

            If CStr(txtDownloadAdd.Text).StartsWith("*") Then
                txtDownloadAdd.Text = CStr(txtDownloadAdd.Text).Substring(1)
            End If
            If Not CStr(txtDownloadAdd.Text).StartsWith(".") Then
                txtDownloadAdd.Text = "." & txtDownloadAdd.Text
            End If

            lbDownloadExtensions.Items.Add(txtDownloadAdd.Text)

            txtDownloadAdd.Text = ""
            Save()
            loadInfo()
        End Sub

        ''' <summary>
        ''' Removes the selected download extension, ignores any exception from Remove, and then
        ''' saves and reloads all lists.
        ''' </summary>
        Private Sub btnDownloadRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownloadRemove.Click
            Try
                lbDownloadExtensions.Items.Remove(lbDownloadExtensions.SelectedItem)
            Catch
            End Try
            Save()
            loadInfo()
        End Sub

        ''' <summary>
        ''' Uses the same normalization as the other add handlers, here for the document list.
        ''' </summary>
        Private Sub btnDocumentAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDocumentAdd.Click
            If txtDocumentAdd.Text.Trim.Length = 0 Then Exit Sub

            If CStr(txtDocumentAdd.Text).StartsWith("*") Then
                txtDocumentAdd.Text = CStr(txtDocumentAdd.Text).Substring(1)
            End If
            If Not CStr(txtDocumentAdd.Text).StartsWith(".") Then
                txtDocumentAdd.Text = "." & txtDocumentAdd.Text
            End If

            lbDocumentExtensions.Items.Add(txtDocumentAdd.Text)

            txtDocumentAdd.Text = ""
            Save()
            loadInfo()
        End Sub

        ''' <summary>
        ''' Removes the selected document extension, ignores any exception from Remove, and then
        ''' saves and reloads all lists.
        ''' </summary>
        Private Sub btnDocumentRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDocumentRemove.Click
            Try
                lbDocumentExtensions.Items.Remove(lbDocumentExtensions.SelectedItem)
            Catch
            End Try
            Save()
            loadInfo()
        End Sub

        ''' <summary>
        ''' Uses the same normalization as the other add handlers, here for the image list.
        ''' </summary>
        Private Sub btnImageAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImageAdd.Click
            If txtImageAdd.Text.Trim.Length = 0 Then Exit Sub

            If CStr(txtImageAdd.Text).StartsWith("*") Then
                txtImageAdd.Text = CStr(txtImageAdd.Text).Substring(1)
            End If
            If Not CStr(txtImageAdd.Text).StartsWith(".") Then
                txtImageAdd.Text = "." & txtImageAdd.Text
            End If

            lbImageExtensions.Items.Add(txtImageAdd.Text)

            txtImageAdd.Text = ""
            Save()
            loadInfo()
        End Sub


        ''' <summary>
        ''' Removes the selected image extension, ignores any exception from Remove, and then saves
        ''' and reloads all lists.
        ''' </summary>
        Private Sub btnImageRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImageRemove.Click
            Try
                lbImageExtensions.Items.Remove(lbImageExtensions.SelectedItem)
            Catch
            End Try
            Save()
            loadInfo()
        End Sub

    End Class
End Namespace
