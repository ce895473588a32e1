namespace SSWeb.Admin
{
	public partial class frmServerStatus
	{
		protected global::EvbeDex.Web.WebControls.MenuBar menuItems;

		protected global::EvbeDex.Web.WebControls.MenuItem btnRefresh;

		protected global::EvbeDex.Web.WebControls.MenuContext contextMenu;

		protected global::System.Web.UI.UpdatePanel UpdatePanel1;

		protected global::EvbeDex.HyperControls.HyperGrid HyperGrid1;
	}
}
