namespace SSWeb.UserControls.Popups
{
    public partial class frmConfigurationVideos
    {
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnNo;
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnYes;
        protected global::EvbeDex.Web.Controls.GlobalizedLabel lblVideoMessage;
    }
}
