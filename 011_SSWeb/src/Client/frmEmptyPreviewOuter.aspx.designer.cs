namespace SSWeb.Client
{
    public partial class frmEmptyPreviewOuter
    {
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnPlaceholder;

        protected global::EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel1;
    }
}
