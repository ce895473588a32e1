namespace SSWeb.Client.Popups
{
    public partial class frmDeleteConfirmation
    {
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnOk;

        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnCancel;

        protected global::EvbeDex.HyperControls.TextSetting lblNoteText;
    }
}
