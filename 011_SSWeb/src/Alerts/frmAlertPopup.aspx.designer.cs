namespace SSWeb.Alerts
{
    public partial class frmAlertPopup
    {
        protected global::EvbeDex.Web.WebControls.MenuBar menuReminder;

        protected global::EvbeDex.Web.WebControls.MenuItem btnDismiss;

        protected global::EvbeDex.Web.WebControls.MenuItem btnDismissAll;

        protected global::EvbeDex.Web.WebControls.MenuItem menuSnooze;

        protected global::EvbeDex.Web.WebControls.MenuContext contextSnooze;

        protected global::EvbeDex.Web.WebControls.MenuContext contextSystem;

        protected global::System.Web.UI.UpdatePanel UpdatePanel1;

        protected global::EvbeDex.HyperControls.HyperTabStrip TabStrip;

        protected global::EvbeDex.HyperControls.HyperTabItem tabSystem;

        protected global::EvbeDex.HyperControls.HyperTabItem tabSnoozed;

        protected global::System.Web.UI.UpdatePanel Up3;

        protected global::EvbeDex.HyperControls.HyperGrid HyperGridSystem;

        protected global::EvbeDex.HyperControls.HyperGrid HyperGridSnoozed;

        protected global::System.Web.UI.WebControls.Label lblInfoSystem;

        protected global::System.Web.UI.WebControls.Label lblInfoSnoozed;
    }
}
