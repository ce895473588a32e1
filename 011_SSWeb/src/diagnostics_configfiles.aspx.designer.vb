Option Strict On
Option Explicit On


Namespace SSWeb
Partial Public Class frmDiagnosticsConfigFiles

    '''<summary>
    '''WinXpMenu control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WinXpMenu As Global.ALSARO.WebControls.Navigation.ASPnetMenu

    '''<summary>
    '''ResultsLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ResultsLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''RefreshButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RefreshButton As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''RefreshPanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents RefreshPanel As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''CheckXML control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CheckXML As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CheckSiteHistory control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CheckSiteHistory As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CheckZipFiles control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CheckZipFiles As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''optionsRow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents optionsRow As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''CheckNowButton control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CheckNowButton As Global.System.Web.UI.WebControls.LinkButton
End Class
End Namespace
