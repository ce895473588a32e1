namespace SSWeb.Client
{
	public partial class frmSiteTuningErrors
	{
		protected global::System.Web.UI.UpdatePanel UpdatePanel5;
		protected global::SSWeb.UserControls.SearchBar SearchBar1;
		protected global::EvbeDex.Web.WebControls.MenuBar menuItems;
		protected global::EvbeDex.Web.WebControls.MenuItem btnEdit;
		protected global::EvbeDex.Web.WebControls.MenuItem menuActions;
		protected global::EvbeDex.Web.WebControls.MenuItem btnDismiss;
		protected global::EvbeDex.Web.WebControls.MenuContext contextMenuSiteTuning;
		protected global::System.Web.UI.WebControls.Literal lblHelpMessage;
		protected global::EvbeDex.Web.Controls.ButtonBarImageIcon btnGenerateReport;
		protected global::System.Web.UI.UpdatePanel UpdatePanel1;
		protected global::System.Web.UI.WebControls.Button btnShowReport;
		protected global::System.Web.UI.UpdatePanel UP1;
		protected global::EvbeDex.HyperControls.SuperHyperGrid hgSiteErrors;
		protected global::System.Web.UI.WebControls.HiddenField SessionKey;
	}
}
