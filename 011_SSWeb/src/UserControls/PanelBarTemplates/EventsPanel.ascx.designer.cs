namespace SSWeb.UserControls.PanelBarTemplates
{

    public partial class EventsPanel
    {
        protected global::EvbeDex.Web.Controls.MiniButtonBar MBB;
        protected global::Telerik.Web.UI.RadTreeView EventsTV;
    }

}
