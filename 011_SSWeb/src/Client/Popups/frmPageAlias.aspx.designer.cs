namespace SSWeb.Client.Popups
{
    public partial class frmPageAlias
    {
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnSave;

        protected global::System.Web.UI.HtmlControls.HtmlGenericControl PageAliasGridChangeWarning;

        protected global::EvbeDex.HyperControls.SettingsContainer SettingsContainer1;

        protected global::EvbeDex.HyperControls.TextSetting txtPage;

        protected global::EvbeDex.HyperControls.TextSetting txtAlias;
    }
}
