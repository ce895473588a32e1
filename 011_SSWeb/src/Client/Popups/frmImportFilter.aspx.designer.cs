namespace SSWeb.Client.Popups
{
    public partial class frmImportFilter
    {
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnSave;

        protected global::EvbeDex.HyperControls.SettingsContainer SettingsContainer1;

        protected global::EvbeDex.HyperControls.DropDownSetting lstType;

        protected global::EvbeDex.HyperControls.TextSetting txtIPAddress;

        protected global::EvbeDex.HyperControls.IPSettingRange txtIpRange;

        protected global::EvbeDex.HyperControls.TextSetting txtPathAndFileName;

        protected global::EvbeDex.HyperControls.TextSetting txtRequestUri;

        protected global::EvbeDex.HyperControls.TextSetting txtDirectory;

        protected global::EvbeDex.HyperControls.TextSetting txtHostHeader;
    }
}
