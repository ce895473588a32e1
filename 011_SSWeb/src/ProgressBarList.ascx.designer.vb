Option Strict On
Option Explicit On


Namespace SSWeb
Partial Public Class ProgressBarList

    '''<summary>
    '''TheTable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TheTable As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''HeaderLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents HeaderLabel As Global.System.Web.UI.WebControls.Label
End Class
End Namespace
