namespace SSWeb.Client.Popups
{
    public partial class frmDataMine
    {
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnGetReport;

        protected global::EvbeDex.HyperControls.SettingsContainer SettingsContainer1;

        protected global::EvbeDex.HyperControls.DropDownSetting lstInteractiveReports;

        protected global::EvbeDex.HyperControls.TextSetting txtFilename;
    }
}
