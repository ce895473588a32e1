namespace SSWeb
{
    public partial class frmError
    {
        protected global::EvbeDex.Web.Controls.ButtonBarIcon BackIcon;

        protected global::EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel1;

        protected global::System.Web.UI.WebControls.Label lblPageName;

        protected global::EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel2;

        protected global::System.Web.UI.WebControls.Label lblError;
    }
}
