Namespace SSWeb
Partial Public Class BrowseButton

    '''<summary>
    '''BrowseLocation control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BrowseLocation As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''scriptFunc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents scriptFunc As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''BrowseButtonLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BrowseButtonLabel As Global.System.Web.UI.WebControls.Label
End Class
End Namespace
