' Lets the signed-in user list, add, edit and delete report item filters. Each filter is a field
' and value pair kept in the user's ReportItemFilters array and stored through ConfigUser.Save. On
' the first request, loadDefault fills lstDefault with the report items from
' SSReportItemConfig.xml that have at least one filterable field. btnDefault then calls
' getDefaultFilters, which lists that item's filters and refills lstField with its fields. btnSave
' builds the new filter, removes the one being edited (remembered in ViewState under
' "__OldFilter__") and saves the whole array. Everywhere, a filter is matched by the key
' ReportName|FilterField|FilterQuery, which is also the value of each lbFilters entry.
Imports System
Imports System.Data
Imports System.IO
Imports RalveLia.Config
Imports System.Collections
Imports EvbeDex.Common

Namespace SSWeb

	''' <summary>
	''' Add/Edit/Delete Report Item Filter
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Class frmMyFilters
		Inherits CustomPage

#Region " Web Form Designer Generated Code "

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        End Sub

		Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
			'CODEGEN: This method call is required by the Web Form Designer
			'Do not modify it using the code editor.
			InitializeComponent()
		End Sub

#End Region

		Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
		Protected WithEvents lblField As System.Web.UI.WebControls.Label
		''' <summary>
		''' Filled by loadFilterField, so it holds the fields of whichever report item that function
		''' last read. Each item's text is the column name, saved as FriendlyName, and its value is
		''' the DataField, saved as FilterField.
		''' </summary>
		Protected WithEvents lstField As System.Web.UI.WebControls.DropDownList
		Protected WithEvents lblFilter As System.Web.UI.WebControls.Label
		Protected WithEvents txtFilter As System.Web.UI.WebControls.TextBox
		Protected WithEvents pnlFieldsFilters As System.Web.UI.WebControls.Panel
		Protected WithEvents lblReportName As System.Web.UI.WebControls.Label
		''' <summary>
		''' Each entry's value is the ReportName|FilterField|FilterQuery key that edit and delete
		''' use to find the stored filter. A placeholder with an empty value stands in when the item
		''' has no filters.
		''' </summary>
		Protected WithEvents lbFilters As System.Web.UI.WebControls.ListBox
		Protected WithEvents pnlReport As System.Web.UI.WebControls.Panel
		''' <summary>
		''' btnSave reads item values 0 to 3 as exact, begins-with, ends-with and contains. btnEdit
		''' selects by position, so the items must stay in value order.
		''' </summary>
		Protected WithEvents lstFilterType As System.Web.UI.WebControls.DropDownList
		Protected WithEvents lblFilterType As System.Web.UI.WebControls.Label
		Protected WithEvents lblAltMenu As System.Web.UI.WebControls.Label
		Protected WithEvents btnDefault As System.Web.UI.WebControls.LinkButton
        Protected WithEvents btnViewAllFilters As System.Web.UI.WebControls.LinkButton
		Protected WithEvents btnSave As System.Web.UI.WebControls.LinkButton
		Protected WithEvents btnAdd As System.Web.UI.WebControls.LinkButton
		Protected WithEvents btnEdit As System.Web.UI.WebControls.LinkButton
		Protected WithEvents pnlMain As System.Web.UI.WebControls.Panel
		Protected WithEvents btnCancelAddEdit As System.Web.UI.WebControls.LinkButton
		Protected WithEvents btnCancel As System.Web.UI.WebControls.LinkButton
		''' <summary>
		''' Report item names loaded by loadDefault. The selected value is the ReportName that
		''' getDefaultFilters lists and btnSave stores.
		''' </summary>
		Protected WithEvents lstDefault As System.Web.UI.WebControls.ListBox
		Protected WithEvents btnDelete As System.Web.UI.WebControls.LinkButton


#Region "Declare Variables"
		''' <summary>
		''' Shown as the tip only on the first, non-postback request.
		''' </summary>
		Private Const TipText_Default As String = "Report Item Filters allow you to select a field and value to exclude from report tables.  Unlike changing import settings, adding filters does not require that your statistics be re-processed.  Note that only table elements can be filtered, and that the underlying data does not change."
#End Region


		''' <summary>
		''' Pre-page load.
		''' </summary>
		''' <param name="sender">Sender control.</param>
		''' <param name="e">Event data.</param>
		''' <remarks>
		''' </remarks>
		Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
			Dim loggedInUser As LoggedInUserInfo = [Global].CurrentUser
			Dim user As ConfigUser = ConfigUser.GetOne(CInt(loggedInUser.siteID), loggedInUser.userName, loggedInUser.isAdmin)
			Title = "My Report Item Filters"
			' The menu is rebuilt on every request, postbacks included. The lists and the view
			' below are set up only on the first request, and later handlers rely on the controls
			' keeping their items across postbacks.
			MENU_Functions.BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)
			If Not IsPostBack Then
				TipText = TipText_Default
				ErrorText = ""
				loadDefault()
				setVisible("Load")
			End If
		End Sub

		''' <summary>
		''' Sets the visible controls for a given action.
		''' </summary>
		''' <remarks>
		''' </remarks>
		Private Sub setVisible(ByVal action As String)

			' Clears any error first, so a caller that wants an error shown must set ErrorText
			' after calling this.
			ErrorText = ""

			' "List" shows the filters of one report item, with a Cancel link back to the main
			' view.
			If action = "List" Then
				pnlFieldsFilters.Visible = False
				pnlReport.Visible = True
				pnlMain.Visible = False
				Title = "My Report Item Filters"
				btnSave.Visible = False
				btnCancel.Visible = True
				btnCancelAddEdit.Visible = False
				btnViewAllFilters.Visible = False
			ElseIf action = "Add" Then
				pnlFieldsFilters.Visible = True
				pnlReport.Visible = False
				pnlMain.Visible = False
				Title = "Add a Report Item Filter"
				btnSave.Visible = True
				btnCancel.Visible = False
				btnCancelAddEdit.Visible = True
				btnViewAllFilters.Visible = False
			ElseIf action = "Edit" Then
				pnlFieldsFilters.Visible = True
				pnlReport.Visible = False
				pnlMain.Visible = False
				Title = "Edit a Report Item Filter"
				btnSave.Visible = True
				btnCancel.Visible = False
				btnCancelAddEdit.Visible = True
				btnViewAllFilters.Visible = False
			Else
				pnlFieldsFilters.Visible = False
				pnlReport.Visible = False
				pnlMain.Visible = True
				Title = "My Report Item Filters"
				btnSave.Visible = False
				btnCancel.Visible = False
				btnCancelAddEdit.Visible = False
				btnViewAllFilters.Visible = True
			End If
		End Sub

		''' <summary>
		'''<para>
		''' Gets the default report item names from the xml file and populates the 
		''' drop down box.
		''' </para>
		''' </summary>
		''' <remarks>
		''' </remarks>
		Private Sub loadDefault()

			Dim loggedInUser As LoggedInUserInfo = [Global].CurrentUser
			Dim user As ConfigUser = ConfigUser.GetOne(CInt(loggedInUser.siteID), loggedInUser.userName, loggedInUser.isAdmin)
			Dim reportItemFilter As New ConfigReportItemFilter()
			Dim xmlDataset As New DataSet("SSReportItemConfig")
			Dim definitionTable As DataTable

			Dim configFilePath As String
			Dim xsdFilePath As String

			' The file names are appended directly to PhysicalConfigPath, with no separator added
			' between them.
			xsdFilePath = Utility.WebSiteConstants.PhysicalConfigPath & "SSReportItemConfig.xsd"
			configFilePath = Utility.WebSiteConstants.PhysicalConfigPath & "SSReportItemConfig.xml"

			' The schema is read before the data, so the tables and column types come from the XSD
			' rather than being inferred from the XML.
			xmlDataset.ReadXmlSchema(xsdFilePath)
			xmlDataset.ReadXml(configFilePath)

			definitionTable = xmlDataset.Tables("ReportItemDefinition")

			Dim ArrayofReportItemNames As New ArrayList()

			lstDefault.Items.Clear()

			' loadFilterField is used here as a test, but each call also clears and refills
			' lstField. Afterwards lstField holds the fields of the last row read, so
			' getDefaultFilters reloads it for the chosen item. Only report items with at least
			' one filterable field are kept.
			For Each oRow As DataRow In definitionTable.Rows
				If loadFilterField(CStr(oRow("ReportItemName"))) Then
					ArrayofReportItemNames.Add(oRow("ReportItemName").ToString)
				End If
			Next

			'Sort the array in alphabetical order
			ArrayofReportItemNames.Sort()

			Dim lstRow As ListItem
			For Each reportItemName As String In ArrayofReportItemNames
				lstRow = New ListItem()
				lstRow.Value = reportItemName
				lstRow.Text = reportItemName
				lstDefault.Items.Add(lstRow)
			Next

			' The first item is preselected, so getDefaultFilters finds a SelectedItem when
			' btnDefault is used right after the first load.
			If lstDefault.Items.Count > 0 Then
				lstDefault.Items(0).Selected = True
			End If

			' The table is no longer needed once its names have been copied into the list, so it
			' is cleared and disposed.
			If Not definitionTable Is Nothing Then
				definitionTable.Clear()
				definitionTable.Dispose()
				definitionTable = Nothing
			End If

		End Sub

		''' <summary>
		''' Gets config file and loads the filters for the object to be filtered.
		''' </summary>
		''' <remarks>
		''' </remarks>
		Private Sub getDefaultFilters()

			' Requires a selected report item; loadDefault preselects the first one.
			Dim report As String = lstDefault.SelectedItem.Value
			Dim loggedInUser As LoggedInUserInfo = [Global].CurrentUser
			Dim user As ConfigUser = ConfigUser.GetOne(CInt(loggedInUser.siteID), loggedInUser.userName, loggedInUser.isAdmin)
			Dim i As ConfigReportItemFilter
			Dim count As Integer = 0
			Dim tmpList As ListItem
			Dim hasFields As Boolean = False
			' Edit and Delete start out visible and are hidden again below only when no stored
			' filter belongs to this item.
			btnEdit.Visible = True
			btnDelete.Visible = True

			' Besides the test, this refills lstField with this report item's filterable fields,
			' which the Add and Edit forms then offer.
			hasFields = loadFilterField(report)

			If Not hasFields Then
				ErrorText = "The report item you selected has no filterable fields, please select another report item."
				setVisible("Load")
				Return
			End If

			' Only filters whose ReportName equals the selected item are listed. Filters of other
			' items stay in the array untouched.
			Dim filters() As ConfigReportItemFilter = user.ReportItemFilters
			lbFilters.Items.Clear()
			For Each i In filters
				If i.ReportName = report Then

					tmpList = New ListItem
					' Example: FriendlyName "Name", ReportName "R", FilterField "F" and
					' FilterQuery "abc*" display as "[Name] abc*", with the value "R|F|abc*".
					tmpList.Text = "[" & i.FriendlyName & "]" & " " & i.FilterQuery
					tmpList.Value = i.ReportName & "|" & i.FilterField & "|" & i.FilterQuery

					lbFilters.Items.Add(tmpList)
					count = count + 1
				End If
			Next

			' The list view is shown before the placeholder check. setVisible does not touch
			' btnEdit or btnDelete, so the settings below still apply.
			setVisible("List")

			'No filters for the object
			If count = 0 Then
				' btnDelete checks for this placeholder's empty value and refuses to delete it.
				Dim item As New ListItem
				item.Text = "No Filters Applied"
				item.Value = ""
				lbFilters.Items.Add(item)
				btnEdit.Visible = False
				btnDelete.Visible = False
			Else
				' Selecting the first filter gives Edit and Delete a selection by default.
				lbFilters.Items(0).Selected = True
			End If

			'Name the Filters
			lblReportName.Text = "Viewing filters for: " & report

		End Sub

		''' <summary>
		'''<para>
		''' Populates the dropdown list box of fields to filter for a report object.
		''' </para>
		''' </summary>
		''' <param name="report"> string: The object to be filtered by ralvelia.</param>
		''' <returns> boolean: A value indicating whether fields are to be filtered or not.</returns>
		''' <remarks>
		''' </remarks>
		Private Function loadFilterField(ByVal report As String) As Boolean
			Dim loggedInUser As LoggedInUserInfo = [Global].CurrentUser
			Dim user As ConfigUser = ConfigUser.GetOne(CInt(loggedInUser.siteID), loggedInUser.userName, loggedInUser.isAdmin)
			Dim fieldRow As DataRow
			Dim fields() As DataRow
			Dim canFilter As Boolean = False
			ErrorText = ""
			Dim isCustom As Boolean = False
			Dim objectName As String = CStr(report)

			' Returns the report item's field rows, with isCustom passed as False.
			fields = ConfigReportItemFilter.getFields(objectName, isCustom, user)

			lstField.Items.Clear()
			Dim listingItem As ListItem
			For Each fieldRow In fields
				' A field is offered only when its Expression is empty and its isFilter column is
				' present and equals the string "true". Fields with an Expression are never
				' listed.
				If fieldRow("Expression") = "" AndAlso Not IsDBNull(fieldRow("isFilter")) Then

					If fieldRow("isFilter") = "true" Then
						listingItem = New ListItem
						listingItem.Text = fieldRow("TableColumnName")
						listingItem.Value = fieldRow("DataField")

						lstField.Items.Add(listingItem)
						canFilter = True
					End If
				End If
			Next
			' True when at least one field was added; otherwise lstField is left empty.
			Return canFilter
		End Function

		''' <summary>
		''' Shows the filters of the selected report item.
		''' </summary>
		''' <remarks>
		''' </remarks>
		Private Sub btnDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefault.Click
			getDefaultFilters()

		End Sub

		''' <summary>
		''' Redirects to frmViewAllFilters.
		''' </summary>
		''' <remarks>
		''' </remarks>
		Private Sub btnViewAllFilters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewAllFilters.Click
			'Display all filters
			Response.Redirect("frmViewAllFilters.aspx?Caller=myFilters")
		End Sub

		''' <summary>
		'''<para>
		''' Saves all the filters for the report item (object). Note that in this page,
		''' a report item corresponds to an object. For example, a report item can refer to
		''' PageViews even though it is explicitely referred to a GeoLocation object.
		''' </para>
		''' </summary>
		''' <remarks>
		''' </remarks>
		Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
            ' A blank or spaces-only value is rejected before the user's settings are loaded.
            If txtFilter.Text.Trim = "" Then
                ErrorText = "Please correct the following field(s):<br>" &
                            "Filter Name"
                Return
            End If
			Dim loggedInUser As LoggedInUserInfo = [Global].CurrentUser
			Dim user As ConfigUser = ConfigUser.GetOne(CInt(loggedInUser.siteID), loggedInUser.userName, loggedInUser.isAdmin)
			Dim i As ConfigReportItemFilter
			Dim report As New ConfigReportItemFilter
			Dim filterName As String
			Dim reportItemFilters() As ConfigReportItemFilter = user.ReportItemFilters
			Dim itemFilterArray As New ArrayList
			' When Parse_ValidateChar returns False, the save stops with the message. The filter
			' itself is built from txtFilter.Text below, not from filterName.
			If Not Gen_Functions.Parse_ValidateChar(txtFilter.Text, filterName) Then
                ErrorText = "Invalid charactors in Filter. Please use only A-Z, a-z, 0-9."
                Return
			End If

			ErrorText = ""
			report.FilterField = lstField.SelectedItem.Value
			report.FriendlyName = lstField.SelectedItem.Text
			' Example: " abc " is trimmed and stored as "abc" for type 0, "abc*" for 1, "*abc" for
			' 2 and "*abc*" for 3. btnEdit reads the asterisks back to pick the type.
			If CDbl(lstFilterType.SelectedItem.Value) = 0 Then
				report.FilterQuery = txtFilter.Text.Trim
			ElseIf CDbl(lstFilterType.SelectedItem.Value) = 1 Then
				report.FilterQuery = txtFilter.Text.Trim & "*"
			ElseIf CDbl(lstFilterType.SelectedItem.Value) = 2 Then
				report.FilterQuery = "*" & txtFilter.Text.Trim
			ElseIf CDbl(lstFilterType.SelectedItem.Value) = 3 Then
				report.FilterQuery = "*" & txtFilter.Text.Trim & "*"
			End If
			' ReportName comes from lstDefault, which is expected to still select the item whose
			' fields lstField holds.
			report.ReportName = lstDefault.SelectedItem.Value

            ' If a filter with the same key already exists, nothing is saved and the list is
            ' simply redisplayed. This includes saving an edit with no changes, which leaves the
            ' original in place.
            For Each i In reportItemFilters
                If report.ReportName = i.ReportName AndAlso report.FilterField = i.FilterField AndAlso report.FilterQuery = i.FilterQuery Then
                    getDefaultFilters()
                    setVisible("List")
                    Return
                End If
                itemFilterArray.Add(i)
            Next

            'If we are editing
            itemFilterArray.Add(report)
            ' btnEdit sets this and btnAdd removes it, so its presence means this save replaces an
            ' existing filter. Keeping the object in ViewState requires its type to be
            ' serializable.
            If Not ViewState("__OldFilter__") Is Nothing Then
                Dim o() As ConfigReportItemFilter, tmp As String, old As ConfigReportItemFilter
                ' The array, with the new filter appended, is copied out and rebuilt without every
                ' entry whose key matches the old filter. While the old filter is still stored, a
                ' new one with the same key has already returned at the duplicate check, so the
                ' new one survives this step.
                o = DirectCast(itemFilterArray.ToArray(GetType(ConfigReportItemFilter)), ConfigReportItemFilter())
                itemFilterArray.Clear()
                old = DirectCast(ViewState("__OldFilter__"), ConfigReportItemFilter)
                tmp = old.ReportName & "|" & old.FilterField & "|" & old.FilterQuery
                For Each f As ConfigReportItemFilter In o
                    Dim str As String = f.ReportName & "|" & f.FilterField & "|" & f.FilterQuery
                    If tmp <> str Then
                        itemFilterArray.Add(f)
                    End If
                Next
            End If
            ' The whole array is replaced, which is why filters of every report item were carried
            ' over in the loop above.
            user.ReportItemFilters = DirectCast(itemFilterArray.ToArray(GetType(ConfigReportItemFilter)), ConfigReportItemFilter())

            Try
                ' If the save fails, the error is shown and the site ID, user name and exception
                ' message are logged, and the form stays open.
                user.Save()
            Catch ex As Exception
                ErrorText = "An error occurred while saving the filter."
                Utility.Log.Trace("My Report Item Filters: Site ID = " & [Global].CurrentUser.siteID & "Username = " & [Global].CurrentUser.userName & "ERROR:" & ex.Message, "UserExceptions.log", 1, "", -1)
                Return
            End Try
            ' Reloads lstField and the list for the selected report item, so the saved filter
            ' appears.
            getDefaultFilters()
            setVisible("List")
		End Sub

		''' <summary>
		''' Cancels and redirects to the main page.
		''' </summary>
		''' <remarks>
		''' </remarks>
		Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
			' Clears the result messages before returning to the main view.
			ResultSuccess = ""
			ResultFailure = ""
			setVisible("Load")
		End Sub

		''' <summary>
		'''<para>
		''' Sets visibility of controls and displays the add filter form.
		''' </para>
		''' </summary>
		''' <remarks>
		''' </remarks>
		Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
			Dim loggedInUser As LoggedInUserInfo = [Global].CurrentUser
			Dim user As ConfigUser = ConfigUser.GetOne(CInt(loggedInUser.siteID), loggedInUser.userName, loggedInUser.isAdmin)
			' Only the text is cleared. The field and type lists keep their current selections,
			' and lstField holds the fields loaded by the last getDefaultFilters.
			txtFilter.Text = ""
			'A new filter replaces no earlier one
			ViewState.Remove("__OldFilter__")
			setVisible("Add")
		End Sub

		''' <summary>
		'''<para>
		''' Activates the edit form using the selected filter from the list to pre-populate 
		''' the inputs and drop down list of fields to edit.
		''' </para>
		''' </summary>
		''' <remarks>
		''' </remarks>
		Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click
			Dim loggedInUser As LoggedInUserInfo = [Global].CurrentUser
			Dim user As ConfigUser = ConfigUser.GetOne(CInt(loggedInUser.siteID), loggedInUser.userName, loggedInUser.isAdmin)
			Dim editReport As New ConfigReportItemFilter
			Dim i As ConfigReportItemFilter
			Dim itemFilterArray As New ArrayList
			Dim reportItemFilters() As ConfigReportItemFilter
			Dim item As ListItem
			Dim found As Boolean = False

			' With no filter selected there is nothing to prefill the form from.
			If lbFilters.SelectedIndex = -1 Then
                ErrorText = "Please select a filter to edit."
                Return
            End If

            reportItemFilters = user.ReportItemFilters
            ' Finds the stored filter by rebuilding each one's key and comparing it with the
            ' selected list value. A copy goes into ViewState so that btnSave can remove the
            ' original.
            For Each i In reportItemFilters
                Dim reportKey As String = i.ReportName & "|" & i.FilterField & "|" & i.FilterQuery
                If lbFilters.SelectedItem.Value = reportKey Then
                    editReport.FilterField = i.FilterField
                    editReport.FilterQuery = i.FilterQuery
                    editReport.FriendlyName = i.FriendlyName
                    editReport.ReportName = i.ReportName
                    'Save current value to view state
                    ViewState("__OldFilter__") = editReport
                    found = True
                End If
            Next

            ' If no stored filter has the selected key, the list is rebuilt from the current array
            ' and the form is not shown. ErrorText is set after getDefaultFilters so that its
            ' setVisible call does not clear it.
            If Not found Then
                getDefaultFilters()
                ErrorText = "The selected filter no longer exists. Please select another filter."
                Return
            End If

            Try
                ' Selects the filter's report item and deselects the items before it, because
                ' btnSave later reads ReportName from this list.
                For Each item In lstDefault.Items
                    If item.Value = editReport.ReportName Then
                        item.Selected = True
                        Exit For
                    Else
                        item.Selected = False
                    End If
                Next

                ' The type is inferred from the wildcards: "*abc*" gives 3, "*abc" gives 2, "abc*"
                ' gives 1 and "abc" gives 0, matching the values btnSave uses.
                If editReport.FilterQuery.StartsWith("*") Then
                    If editReport.FilterQuery.EndsWith("*") Then
                        'Active is a 'contains'
                        lstFilterType.SelectedIndex = 3
                    Else
                        'Active is a 'ends with'
                        lstFilterType.SelectedIndex = 2
                    End If
                Else
                    If editReport.FilterQuery.EndsWith("*") Then
                        'Active is a 'begins with'
                        lstFilterType.SelectedIndex = 1
                    Else
                        'Active is a 'exact match'
                        lstFilterType.SelectedIndex = 0
                    End If
                End If

                ' Selects the stored field among those loaded by the last getDefaultFilters.
                For Each item In lstField.Items
                    If editReport.FilterField = item.Value Then
                        item.Selected = True
                        Exit For
                    Else
                        item.Selected = False
                    End If
                Next
                ' Every asterisk is removed, so the text box shows the bare value while the type
                ' list carries the wildcard.
                txtFilter.Text = editReport.FilterQuery.Replace("*", "")

            Catch ex As Exception
            End Try

            setVisible("Edit")

		End Sub

		''' <summary>
		'''<para>
		''' Deletes the selected filter, saves the collection of filters, and displays
		''' the listing of filters associated with the object.
		''' </para>
		''' </summary>
		''' <remarks>
		''' </remarks>
		Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
			Dim loggedInUser As LoggedInUserInfo = [Global].CurrentUser
			Dim user As ConfigUser = ConfigUser.GetOne(CInt(loggedInUser.siteID), loggedInUser.userName, loggedInUser.isAdmin)
			Dim i, iterator As ConfigReportItemFilter
			Dim reportItemFilters() As ConfigReportItemFilter
			i = New ConfigReportItemFilter
			Dim itemFilterArray As New ArrayList

			If lbFilters.SelectedIndex = -1 Then
                ErrorText = "Please select a filter to delete"
                Return
            End If

            ' The "No Filters Applied" placeholder has an empty value, so nothing is deleted for
            ' it.
            If lbFilters.SelectedItem.Value = "" Then
                ErrorText = "No filters to delete"
                Return
            End If

            reportItemFilters = user.ReportItemFilters
            ' Every filter whose key equals the selected value is left out, duplicates included.
            ' All others, for every report item, are kept.
            For Each iterator In reportItemFilters
                Dim str As String = iterator.ReportName & "|" & iterator.FilterField & "|" & iterator.FilterQuery
                If Not str = lbFilters.SelectedItem.Value Then
                    itemFilterArray.Add(iterator)
                End If
            Next

            user.ReportItemFilters = DirectCast(itemFilterArray.ToArray(GetType(ConfigReportItemFilter)), ConfigReportItemFilter())
            Try
                user.Save()
            Catch ex As Exception
                ErrorText = "An error occurred while deleting the filter."
                Utility.Log.Trace("My Report Item Filters: Site ID = " & [Global].CurrentUser.siteID & "Username = " & [Global].CurrentUser.userName & "ERROR:" & ex.Message, "UserExceptions.log", 1, "", -1)
                Return
            End Try

            ' Rebuilds the list for the current report item, which also switches to the list view.
            getDefaultFilters()
        End Sub

		''' <summary>
		''' Cancels action and redirects to the main view.
		''' </summary>
		''' <remarks>
		''' </remarks>
		Private Sub btnCancelAddEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelAddEdit.Click
			' Returns to the list view without reloading the filters or the fields.
			setVisible("List")
		End Sub


	End Class

End Namespace
