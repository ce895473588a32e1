namespace SSWeb.Alerts
{
    public partial class frmAlert
    {
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnSave;
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnAdd;
        protected global::EvbeDex.Web.Controls.ButtonBarEditIcon btnEdit;
        protected global::EvbeDex.Web.Controls.ButtonBarDeleteIcon btnDelete;
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnCancel;
        protected global::Telerik.Web.UI.RadTabStrip TabStrip;
        protected global::Telerik.Web.UI.RadTab Tab1;
        protected global::Telerik.Web.UI.RadTab Tab2;
        protected global::Telerik.Web.UI.RadMultiPage MP1;
        protected global::Telerik.Web.UI.RadPageView OptionsTab;
        protected global::System.Web.UI.UpdatePanel UpdatePanel1;
        protected global::EvbeDex.HyperControls.TextSetting txtHookName;
        protected global::EvbeDex.HyperControls.DropDownSetting ddlEventGroup;
        protected global::EvbeDex.HyperControls.DropDownSetting ddlEventCategory;
        protected global::EvbeDex.HyperControls.DropDownSetting ddlEventType;
        protected global::System.Web.UI.WebControls.Table OptionsTable;
        protected global::System.Web.UI.WebControls.Table ConditionsTable;
        protected global::EvbeDex.Web.Controls.GlobalizedCheckbox enabled_timeofday;
        protected global::System.Web.UI.WebControls.DropDownList conditiontype_timeofday;
        protected global::Telerik.Web.UI.RadTimePicker condition_timeofday;
        protected global::EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel7;
        protected global::Telerik.Web.UI.RadTimePicker condition2_timeofday;
        protected global::Telerik.Web.UI.RadPageView ActionsTab;
        protected global::EvbeDex.Web.Controls.HyperContextMenu HyperContextMenu1;
        protected global::System.Web.UI.UpdatePanel UpdatePanel2;
        protected global::EvbeDex.HyperControls.HyperGrid HyperGrid1;
    }
}
