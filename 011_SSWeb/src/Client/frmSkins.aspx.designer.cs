namespace SSWeb.Client
{
    public partial class frmSkins
    {
        protected global::EvbeDex.Web.WebControls.MenuBar menuItems;

        protected global::EvbeDex.Web.WebControls.MenuItem btnSave;

        protected global::System.Web.UI.UpdatePanel pnlUpdate;

        protected global::EvbeDex.HyperControls.SettingsContainer SettingsContainer1;

        protected global::EvbeDex.HyperControls.DropDownSetting lstSkins;

        protected global::EvbeDex.HyperControls.CheckBoxSetting chkEnable;
    }
}
