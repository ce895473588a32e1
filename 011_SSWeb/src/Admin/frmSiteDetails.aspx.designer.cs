namespace SSWeb.Admin
{
	public partial class frmSiteDetails
	{
		protected global::EvbeDex.Web.WebControls.MenuBar menuItems;

		protected global::EvbeDex.Web.WebControls.MenuItem btnEdit;

		protected global::EvbeDex.Web.WebControls.MenuItem btnDelete;

		protected global::EvbeDex.Web.WebControls.MenuItem btnViewStats;

		protected global::EvbeDex.Web.WebControls.MenuItem btnImpersonateUser;

		protected global::System.Web.UI.UpdatePanel UpdatePanel1;

		protected global::EvbeDex.Web.Controls.TiledItem tiledDetails;

		protected global::EvbeDex.Web.Controls.TiledItem tiledNotes;

		protected global::EvbeDex.Web.Controls.TiledItem tiledNotes2;

		protected global::EvbeDex.Web.Controls.TiledItem tiledNotes3;

		protected global::System.Web.UI.WebControls.LinkButton lnkUpdate;
	}
}
