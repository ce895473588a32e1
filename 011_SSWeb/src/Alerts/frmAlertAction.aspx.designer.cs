namespace SSWeb.Alerts
{
	public partial class frmAlertAction
	{
		protected global::EvbeDex.Web.Controls.ButtonBarIcon btnSave;
		protected global::EvbeDex.Web.Controls.ButtonBarIcon btnCancel;
		protected global::EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel1;
		protected global::System.Web.UI.WebControls.DropDownList ddAction;
		protected global::System.Web.UI.WebControls.Table ActionsTable;
		protected global::EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel8;
		protected global::System.Web.UI.WebControls.DropDownList ddlFrequency;
		protected global::System.Web.UI.HtmlControls.HtmlTable VariablesTable;
		protected global::EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel2;
		protected global::System.Web.UI.WebControls.Literal litVariables;
	}
}
