namespace SSWeb.Client
{
    public partial class frmCustomReport
    {
        protected global::EvbeDex.Web.WebControls.MenuBar menuItems;

        protected global::EvbeDex.Web.WebControls.MenuItem btnSave;

        protected global::EvbeDex.Web.WebControls.MenuItem btnAdd;

        protected global::EvbeDex.Web.WebControls.MenuItem btnEdit;

        protected global::EvbeDex.Web.WebControls.MenuItem btnDelete;

        protected global::EvbeDex.Web.WebControls.MenuContext contextMenuCustomReport;

        protected global::EvbeDex.HyperControls.HyperTabStrip TabStrip;

        protected global::EvbeDex.HyperControls.SettingsContainer SettingsContainer1;

        protected global::EvbeDex.HyperControls.TextSetting txtName;

        protected global::System.Web.UI.WebControls.LinkButton RefreshGridLink;

        protected global::EvbeDex.HyperControls.HyperGrid HyperGrid1;
    }
}
