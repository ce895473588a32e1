Namespace SSWeb
    Partial Public Class frmExtensionSettings

        '''<summary>
        '''btnImageRemove control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnImageRemove As Global.System.Web.UI.WebControls.LinkButton

        '''<summary>
        '''btnDocumentRemove control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnDocumentRemove As Global.System.Web.UI.WebControls.LinkButton

        '''<summary>
        '''btnImageAdd control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnImageAdd As Global.System.Web.UI.WebControls.LinkButton

        '''<summary>
        '''btnDocumentAdd control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnDocumentAdd As Global.System.Web.UI.WebControls.LinkButton

        '''<summary>
        '''WinXpMenu control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents WinXpMenu As Global.ALSARO.WebControls.Navigation.ASPnetMenu

        '''<summary>
        '''txtDynamicAdd control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtDynamicAdd As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''txtDownloadAdd control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtDownloadAdd As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''btnDownloadRemove control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnDownloadRemove As Global.System.Web.UI.WebControls.LinkButton

        '''<summary>
        '''btnDynamicRemove control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnDynamicRemove As Global.System.Web.UI.WebControls.LinkButton

        '''<summary>
        '''btnDownloadAdd control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnDownloadAdd As Global.System.Web.UI.WebControls.LinkButton

        '''<summary>
        '''btnDynamicAdd control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnDynamicAdd As Global.System.Web.UI.WebControls.LinkButton

        '''<summary>
        '''lbImageExtensions control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lbImageExtensions As Global.System.Web.UI.WebControls.ListBox

        '''<summary>
        '''txtImageAdd control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtImageAdd As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''Panel1 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel

        '''<summary>
        '''lbDocumentExtensions control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lbDocumentExtensions As Global.System.Web.UI.WebControls.ListBox

        '''<summary>
        '''lbDownloadExtensions control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lbDownloadExtensions As Global.System.Web.UI.WebControls.ListBox

        '''<summary>
        '''lbDynamicExtensions control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lbDynamicExtensions As Global.System.Web.UI.WebControls.ListBox

        '''<summary>
        '''txtDocumentAdd control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtDocumentAdd As Global.System.Web.UI.WebControls.TextBox
    End Class
End Namespace
