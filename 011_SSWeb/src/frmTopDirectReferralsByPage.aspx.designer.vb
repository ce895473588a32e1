Namespace SSWeb
Partial Public Class frmTopDirectReferralsByPage

    '''<summary>
    '''WinXpMenu control.
    '''</summary>
    Protected WithEvents WinXpMenu As Global.ALSARO.WebControls.Navigation.ASPnetMenu

    '''<summary>
    '''lblAltMenu control.
    '''</summary>
    Protected WithEvents lblAltMenu As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lstMonth control.
    '''</summary>
    Protected WithEvents lstMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lstYear control.
    '''</summary>
    Protected WithEvents lstYear As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lstRows control.
    '''</summary>
    Protected WithEvents lstRows As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lstFiles control.
    '''</summary>
    Protected WithEvents lstFiles As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''btnGetReport control.
    '''</summary>
    Protected WithEvents btnGetReport As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblResultsTable control.
    '''</summary>
    Protected WithEvents lblResultsTable As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblHiddenErrorNum control.
    '''</summary>
    Protected WithEvents lblHiddenErrorNum As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblHiddenType control.
    '''</summary>
    Protected WithEvents lblHiddenType As Global.System.Web.UI.WebControls.Label
End Class
End Namespace
