namespace SSWeb.Admin
{
    public partial class frmDiagnostics
    {
        protected global::System.Web.UI.UpdatePanel UpdatePanel1;
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnBack;
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnStartCheck;
        protected global::System.Web.UI.UpdatePanel updatePnl;
        protected global::EvbeDex.HyperControls.SettingsContainer scQuery;
        protected global::EvbeDex.HyperControls.TextSetting lblSiteID;
        protected global::EvbeDex.HyperControls.TextSetting lblSiteName;
        protected global::EvbeDex.HyperControls.CheckBoxSetting chkXML;
        protected global::EvbeDex.HyperControls.CheckBoxSetting chkSiteHistory;
        protected global::EvbeDex.HyperControls.CheckBoxSetting chkZipFiles;
        protected global::EvbeDex.HyperControls.SettingsContainer scResults;
        protected global::EvbeDex.HyperControls.MultiLineTextSetting txtResults;
        protected global::EvbeDex.HyperControls.TextSetting txtStatus;
        protected global::System.Web.UI.Timer Timer1;
    }
}
