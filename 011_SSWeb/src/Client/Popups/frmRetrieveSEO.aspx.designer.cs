namespace SSWeb.Client.Popups
{
    public partial class frmRetrieveSEO
    {
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnOk;

        protected global::EvbeDex.HyperControls.TextSetting lblRetrieveSeo;
    }
}
