' Applies CSS classes to DataGrid rows as they are created, so each grid wired to this shared
' handler gets consistent styling. A class already set on the row wins. Otherwise a default class
' is chosen per item type and copied onto the cells and their direct child controls.
Imports System.Web
Imports System.Web.UI.WebControls

Namespace SSWeb

    Public Class GridHelper

        ''' <summary>
        ''' Meant as a DataGrid ItemCreated handler. The first control of the item is taken as a
        ''' cell, and its parent row supplies any existing CssClass, so the item must have at least
        ''' one cell.
        ''' </summary>
        Public Shared Sub ItemCreatedHelper(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
            Dim cell As TableCell
            Dim cellCssClass As String = ""
            cell = CType(e.Item.Controls(0), TableCell)
            If TypeOf cell.Parent Is WebControl Then
                cellCssClass = CType(cell.Parent, WebControl).CssClass
            End If
            ' Item types not listed here, such as SelectedItem, EditItem and Separator, pass
            ' through unchanged.
            Select Case e.Item.ItemType
                Case ListItemType.Pager
                    ' In pager rows only LinkButtons directly inside the first cell are styled;
                    ' other controls, such as labels, are left alone.
                    If cellCssClass.Length = 0 Then cellCssClass = "standardgrid-pager"
                    For Each keyObj As Object In cell.Controls
                        If TypeOf keyObj Is LinkButton Then
                            CType(keyObj, LinkButton).CssClass = cellCssClass
                        End If
                    Next
                Case ListItemType.Footer
                    If cellCssClass.Length = 0 Then cellCssClass = "standardgrid-footer"
                    ' Every control in the row is cast to TableCell. Each cell and each WebControl
                    ' directly inside it receive the class, while controls nested deeper are not
                    ' touched.
                    For Each keyCell As TableCell In e.Item.Controls
                        keyCell.CssClass = cellCssClass
                        For Each keyObj As Object In keyCell.Controls
                            If TypeOf keyObj Is WebControl Then
                                CType(keyObj, WebControl).CssClass = cellCssClass
                            End If
                        Next
                    Next
                Case ListItemType.Header
                    If cellCssClass.Length = 0 Then cellCssClass = "standardgrid-header"
                    For Each keyCell As TableCell In e.Item.Controls
                        keyCell.CssClass = cellCssClass
                        For Each keyObj As Object In keyCell.Controls
                            If TypeOf keyObj Is WebControl Then
                                CType(keyObj, WebControl).CssClass = cellCssClass
                            End If
                        Next
                    Next
                Case ListItemType.AlternatingItem
                    ' Alternating and plain items get separate defaults, so the two row kinds can
                    ' be styled apart.
                    If cellCssClass.Length = 0 Then cellCssClass = "standardgrid-altitem"
                    For Each keyCell As TableCell In e.Item.Controls
                        keyCell.CssClass = cellCssClass
                        For Each keyObj As Object In keyCell.Controls
                            If TypeOf keyObj Is WebControl Then
                                CType(keyObj, WebControl).CssClass = cellCssClass
                            End If
                        Next
                    Next
                Case ListItemType.Item
                    If cellCssClass.Length = 0 Then cellCssClass = "standardgrid-item"
                    For Each keyCell As TableCell In e.Item.Controls
                        keyCell.CssClass = cellCssClass
                        For Each keyObj As Object In keyCell.Controls
                            If TypeOf keyObj Is WebControl Then
                                CType(keyObj, WebControl).CssClass = cellCssClass
                            End If
                        Next
                    Next
            End Select


        End Sub
    End Class
End Namespace
