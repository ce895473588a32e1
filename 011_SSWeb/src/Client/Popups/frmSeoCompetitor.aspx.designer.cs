namespace SSWeb.Client.Popups
{
    public partial class frmSeoCompetitor
    {
        protected global::System.Web.UI.UpdatePanel UpdatePanel2;

        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnCancel;

        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnSave;

        protected global::System.Web.UI.UpdatePanel UpdatePanel1;

        protected global::EvbeDex.HyperControls.SettingsContainer tblAdd;

        protected global::EvbeDex.HyperControls.TextSetting txtName;

        protected global::EvbeDex.HyperControls.TextSetting txtUrl;
    }
}
