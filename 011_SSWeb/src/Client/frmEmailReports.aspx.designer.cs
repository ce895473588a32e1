namespace SSWeb.Client
{
    public partial class frmEmailReports
    {
        protected global::EvbeDex.Web.WebControls.MenuBar menuItems;
        protected global::EvbeDex.Web.WebControls.MenuItem btnAdd;
        protected global::EvbeDex.Web.WebControls.MenuItem btnEdit;
        protected global::EvbeDex.Web.WebControls.MenuItem ActionsMenu;
        protected global::EvbeDex.Web.WebControls.MenuItem menuSendNow;
        protected global::EvbeDex.Web.WebControls.MenuItem btnDelete;
        protected global::EvbeDex.Web.WebControls.MenuContext contextMenu;
        protected global::System.Web.UI.UpdatePanel UpdatePanel1;
        protected global::System.Web.UI.WebControls.LinkButton lnkRefresh;
        protected global::EvbeDex.HyperControls.HyperGrid HyperGrid1;
    }
}
