' Renders a read-only page listing the signed-in user's global filters and report item filters as
' HTML tables. Page_Load loads the user record and sets the title, tip and menu. It then calls the
' two builder functions and joins their HTML into lblResults. Both builders follow one pattern: a
' first pass collects distinct group keys in first-seen order, and a second pass per key emits a
' nested table of that group's filters. A wildcard test on each filter value picks the filter type
' shown. The back button returns to one of two filter pages, chosen by the Caller query parameter.
Namespace SSWeb
Public Class frmViewAllFilters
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

    ''' <summary>
    ''' Filled on every load by MENU_Functions.BuildDynamicMenu, which also receives lblAltMenu.
    ''' </summary>
    Protected WithEvents WinXpMenu As ALSARO.WebControls.Navigation.ASPnetMenu
    Protected WithEvents lblAltMenu As System.Web.UI.WebControls.Label
    Protected WithEvents btnBack As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblResults As System.Web.UI.WebControls.Label

#Region " Page Load "

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Title = "View All Filters"
        Dim strGlobalFilterList As String
        Dim strMyFilterList As String

        ' load user information
        Dim objCurrentUser As LoggedInUserInfo = [Global].CurrentUser
        ' The user is loaded on every request, postbacks included, and this one record supplies
        ' both filter collections.
        Dim objUser As RalveLia.Config.ConfigUser = RalveLia.Config.ConfigUser.GetOne(CInt(objCurrentUser.siteID), objCurrentUser.userName, objCurrentUser.isAdmin)

        ' load tip text
        TipText = "Below you will find a list of any filters you have created. The first group is a list of your Global Report Filters. Below that is a list of any Report Item Filters you have created."

        ' build menu
        MENU_Functions.BuildDynamicMenu(WinXpMenu, Me, lblAltMenu)

        ' build the rest of the page
        strGlobalFilterList = buildGlobalFilterList(objUser)
        strMyFilterList = buildMyFilterList(objUser)
        ' Global filters always come first, separated from the report item filters by a single
        ' line break.
        Me.lblResults.Text = strGlobalFilterList & "<BR>" & strMyFilterList

    End Sub

#End Region

#Region " Build Global Filters "

    ''' <summary>
    ''' Groups global filters by FriendlyName. Because each group is keyed by that same name, the
    ''' Field column repeats the group name on every row of its group.
    ''' </summary>
    Private Function buildGlobalFilterList(ByVal user As RalveLia.Config.ConfigUser) As String

        Dim exists As Boolean = False
        Dim sb As New System.Text.StringBuilder
        Dim arrGroupNames As New ArrayList
        Dim currentGroupFilterName As String = ""
        ' Holds the class attribute for the current row; it is toggled on each row and reset to
        ' empty at the start of each group.
        Dim altBg As String

        ' add some margin paddings...
        sb.Append("<Table border=0 cellpadding=0 cellspacing=0 align=center width=500>")

        ' create headers...
        sb.Append("<tr><td align='right'><font size=2 class=normalblack><b>My Global Filters</b></font><br><hr color='#f4c900'></td></tr>")

        ' First pass: note whether any filter exists and collect each distinct FriendlyName once,
        ' so groups appear in the order their first filter appears in the collection.
        For Each objGlobalFilter As RalveLia.Config.ConfigGlobalFilters In user.GlobalFilters
            exists = True

            ' check for unique recipient name
            If Not arrGroupNames.Contains(objGlobalFilter.FriendlyName) Then
                arrGroupNames.Add(objGlobalFilter.FriendlyName)
            End If
        Next

        ' The heading table is closed here only when groups follow; with no filters it stays open
        ' for the empty-state row added at the end.
        If exists Then sb.Append("</table>")

        ' loop through recipients
        For Each groupName As String In arrGroupNames

            currentGroupFilterName = groupName
            altBg = ""

            ' add some margin paddings...
            sb.Append("<Table border=0 cellpadding=0 cellspacing=0 align=center class=datatable width=500>")

            ' create headers...
            sb.Append("<tr><th class='datatable' align='left'><font size=2>&nbsp;&nbsp;&nbsp;&nbsp;Global - " & Server.HtmlEncode(currentGroupFilterName) & "</font></th></tr>")

            ' outer table data row
            sb.Append("<tr><td valign=top align=center>")

            ' add some margin paddings...
            sb.Append("<Table border=0 cellpadding=2 cellspacing=0 align=center class=datatable width=500>")
            sb.Append("<tr><td class='innerdatatable' align='center' width='40%'>Field</td><td width='20%' class='innerdatatable' align='center'>")
            sb.Append("Filter Type</td><td class='innerdatatable' align='center' width='40%'>Filter</td></tr>")

            ' Second pass over the whole collection for each group, keeping only the filters whose
            ' FriendlyName matches the current group; with g groups and n filters this checks g
            ' times n entries.
            For Each objGlobalFilter As RalveLia.Config.ConfigGlobalFilters In user.GlobalFilters
                ' add report data
                If currentGroupFilterName = objGlobalFilter.FriendlyName Then

                    ' Toggle before each row, so the first row of a group gets datatablealt, the
                    ' second none, the third datatablealt again, and so on.
                    If altBg = "" Then
                        altBg = " class='datatablealt'"
                    Else
                        altBg = ""
                    End If

                    sb.Append("<tr><td align='center' " & altBg & ">" & Server.HtmlEncode(objGlobalFilter.FriendlyName) & "</td>")

                    ' The filter type comes from where asterisks sit: *abc* is CONTAINS, *abc is
                    ' ENDS WITH, abc* is BEGINS WITH and abc is EQUALS. An asterisk only in the
                    ' middle, as in a*c, leaves the cell blank, and a lone * counts as CONTAINS.
                    If objGlobalFilter.Filter.IndexOf("*") > -1 Then
                        If objGlobalFilter.Filter.StartsWith("*") Then
                            If objGlobalFilter.Filter.EndsWith("*") Then
                                sb.Append("<td align=center " & altBg & ">" & "CONTAINS</td>")
                            Else
                                sb.Append("<td align=center " & altBg & ">" & "ENDS WITH</td>")
                            End If
                        Else
                            If objGlobalFilter.Filter.EndsWith("*") Then
                                sb.Append("<td align=center " & altBg & ">" & "BEGINS WITH</td>")
                            Else
                                sb.Append("<td align=center " & altBg & ">" & "&nbsp;</td>")
                            End If
                        End If
                    Else
                        sb.Append("<td align=center " & altBg & ">" & "EQUALS</td>")
                    End If

                    ' Every asterisk is removed before HTML-encoding, so *abc* shows as abc and
                    ' a*c shows as ac.
                    sb.Append("<td align='center' " & altBg & ">" & Server.HtmlEncode(Replace(objGlobalFilter.Filter, "*", "")) & "</td></tr>")

                End If
            Next
            ' Closes the inner table, then the outer cell and row, then the group's outer table.
            sb.Append("</table></td></tr></table><br>")

        Next

        ' Empty state: the message goes into the still-open heading table, which is then closed,
        ' so both paths leave that table closed.
        If Not exists Then
            sb.Append("<tr><td><font size=2  class=normalblack>No Global Filters Applied</font></td></tr>")
            sb.Append("</table>")
        End If

        Return sb.ToString

    End Function

#End Region

#Region " Build My Filters "

    ''' <summary>
    ''' Same layout as the global list, but grouped by ReportName. Each filter's FriendlyName fills
    ''' the Field column, and FilterQuery is the value tested for wildcards and shown.
    ''' </summary>
    Private Function buildMyFilterList(ByVal user As RalveLia.Config.ConfigUser) As String


        Dim sb As New System.Text.StringBuilder
        Dim arrReportNames As New ArrayList
        Dim exists As Boolean = False
        Dim currentReportFilterName As String
        Dim altBg As String

        ' add some margin paddings...
        sb.Append("<Table border=0 cellpadding=0 cellspacing=0 align=center width=500>")

        ' create headers...
        sb.Append("<tr><td align='right'><font size=2 class=normalblack><b>My Report Item Filters</b></font><br><hr color='#f4c900'></td></tr>")

        ' Distinct report names, in first-seen order, define the sections.
        For Each objReportItemFilter As RalveLia.Config.ConfigReportItemFilter In user.ReportItemFilters
            exists = True
            ' check for unique recipient name
            If Not arrReportNames.Contains(objReportItemFilter.ReportName) Then
                arrReportNames.Add(objReportItemFilter.ReportName)
            End If
        Next

        ' As in the global list, the heading table closes early only when sections follow.
        If exists Then sb.Append("</table>")

        ' loop through recipients
        For Each reportName As String In arrReportNames

            currentReportFilterName = reportName
            ' Reset per section so every section's shading starts with datatablealt on its first
            ' row.
            altBg = ""

            ' add some margin paddings...
            sb.Append("<Table border=0 cellpadding=0 cellspacing=0 align=center class=datatable width=500>")

            ' create headers...
            sb.Append("<tr><th class='datatable' align='left'><font size=2>&nbsp;&nbsp;&nbsp;&nbsp;Report Item - " & Server.HtmlEncode(currentReportFilterName) & "</font></th></tr>")

            ' outer table data row
            sb.Append("<tr><td valign=top align=center>")

            ' add some margin paddings...
            sb.Append("<Table border=0 cellpadding=2 cellspacing=0 align=center class=datatable width=500>")
            sb.Append("<tr><td class='innerdatatable' align='center' width='40%'>Field</td><td width='20%' class='innerdatatable' align='center'>")
            sb.Append("Filter Type</td><td class='innerdatatable' align='center' width='40%'>Filter</td></tr>")

            ' Each section re-scans all report item filters and keeps only those whose ReportName
            ' matches.
            For Each objReportItemFilter As RalveLia.Config.ConfigReportItemFilter In user.ReportItemFilters
                ' add report data

                If currentReportFilterName = objReportItemFilter.ReportName Then

                    If altBg = "" Then
                        altBg = " class='datatablealt'"
                    Else
                        altBg = ""
                    End If

                    sb.Append("<tr><td align=center " & altBg & ">" & Server.HtmlEncode(objReportItemFilter.FriendlyName) & "</td>")

                    ' Same wildcard classification as the global list, applied to FilterQuery; for
                    ' example, err* shows BEGINS WITH.
                    If objReportItemFilter.FilterQuery.IndexOf("*") > -1 Then
                        If objReportItemFilter.FilterQuery.StartsWith("*") Then
                            If objReportItemFilter.FilterQuery.EndsWith("*") Then
                                sb.Append("<td align=center " & altBg & ">" & "CONTAINS</td>")
                            Else
                                sb.Append("<td align=center " & altBg & ">" & "ENDS WITH</td>")
                            End If
                        Else
                            If objReportItemFilter.FilterQuery.EndsWith("*") Then
                                sb.Append("<td align=center " & altBg & ">" & "BEGINS WITH</td>")
                            Else
                                sb.Append("<td align=center " & altBg & ">" & "&nbsp;</td>")
                            End If
                        End If
                    Else
                        sb.Append("<td align=center " & altBg & ">" & "EQUALS</td>")
                    End If
                    ' Asterisks are stripped before encoding, so err* is displayed as err.
                    sb.Append("<td align='center' " & altBg & ">" & Server.HtmlEncode(Replace(objReportItemFilter.FilterQuery, "*", "")) & "</td></tr>")

                End If
            Next

            sb.Append("</table></td></tr></table><br>")

        Next

        ' With no report item filters, the message row fills the open heading table before it is
        ' closed.
        If Not exists Then
            sb.Append("<tr><td><font size=2 class=normalblack>No Report Item Filters Applied</font></td></tr>")
            sb.Append("</table>")
        End If

        Return sb.ToString

    End Function

#End Region

#Region " btnBack_Click "

    ''' <summary>
    ''' A Caller value of myFilters returns to frmMyFilters.aspx; any other value, or none, goes to
    ''' frmMyGlobalFilters.aspx.
    ''' </summary>
    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click

        Dim strCaller As String = Request.QueryString("Caller")

        Select Case strCaller
            Case "myFilters"
                Response.Redirect("frmMyFilters.aspx")
            Case Else
                Response.Redirect("frmMyGlobalFilters.aspx")
        End Select

    End Sub

#End Region

End Class
End Namespace
