Option Strict On
Option Explicit On


Namespace SSWeb
Partial Public Class ProgressPopup

    '''<summary>
    '''RefreshPanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RefreshPanel As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''RefreshButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RefreshButton As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''ClosePanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ClosePanel As Global.System.Web.UI.WebControls.Panel
End Class
End Namespace
