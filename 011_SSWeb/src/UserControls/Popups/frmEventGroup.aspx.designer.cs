namespace SSWeb.UserControls.Popups
{
	public partial class frmEventGroup
	{
		protected global::EvbeDex.Web.Controls.ButtonBarIcon CancelButton;
		protected global::EvbeDex.Web.Controls.ButtonBarIcon SaveButton;
		protected global::System.Web.UI.HtmlControls.HtmlGenericControl lblDeleteConfirm;
		protected global::System.Web.UI.WebControls.Label lblConfirm;
		protected global::System.Web.UI.HtmlControls.HtmlTable tblEdit;
		protected global::System.Web.UI.HtmlControls.HtmlTableRow RenameRow;
		protected global::EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel2;
		protected global::System.Web.UI.WebControls.Label lblOldFolderName;
		protected global::EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel1;
		protected global::EvbeDex.Web.Controls.HyperTextBox txtFolderName;
		protected global::System.Web.UI.HtmlControls.HtmlTableRow ParentRow;
		protected global::EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel3;
		protected global::System.Web.UI.WebControls.DropDownList ddlParent;
	}
}
