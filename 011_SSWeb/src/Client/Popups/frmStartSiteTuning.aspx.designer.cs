namespace SSWeb.Client.Popups
{
    public partial class frmStartSiteTuning
    {
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnSave;

        protected global::EvbeDex.HyperControls.SettingsContainer SettingsContainer1;

        protected global::EvbeDex.HyperControls.TextSetting txtSiteUrl;
    }
}
