namespace SSWeb.Client.Modals
{
    public partial class frmSpiders
    {
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnOK;

        protected global::EvbeDex.HyperControls.HyperGrid spiderHyperGrid;
    }
}
