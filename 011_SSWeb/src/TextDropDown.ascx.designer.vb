Option Strict On
Option Explicit On


Namespace SSWeb
'''<summary>
'''TextDropDown class.
'''</summary>
'''<remarks>
'''Auto-generated class.
'''</remarks>
Partial Public Class TextDropDown
    
    '''<summary>
    '''lblStaticDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblStaticDate As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''scriptFunc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents scriptFunc As Global.System.Web.UI.WebControls.Label
    
    '''<summary>
    '''txtWord control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtWord As Global.System.Web.UI.WebControls.TextBox
    
    '''<summary>
    '''lblDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDate As Global.System.Web.UI.WebControls.Label
End Class
End Namespace
