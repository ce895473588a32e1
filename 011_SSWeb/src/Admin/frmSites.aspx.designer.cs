namespace SSWeb.Admin
{
    public partial class frmSites
    {
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnNew;
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnEdit;
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnDelete;
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnRefresh;
        protected global::EvbeDex.Web.WebControls.MenuBar menuAction;
        protected global::EvbeDex.Web.WebControls.MenuItem menuActionRoot;
        protected global::SSWeb.UserControls.SearchBar searchBar;
        protected global::EvbeDex.Web.Controls.HyperContextMenu HyperContextMenu1;
        protected global::System.Web.UI.UpdatePanel UpdatePanel1;
        protected global::EvbeDex.HyperControls.HyperGrid HyperGrid1;
        protected global::System.Web.UI.UpdatePanel UpdatePanel2;
        protected global::EvbeDex.HyperControls.HyperPager HyperPager1;
        protected global::System.Web.UI.WebControls.Label lblSiteCounter;
    }
}
