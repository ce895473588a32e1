namespace SSWeb.Client
{
    public partial class frmFavoriteReport
    {
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnSave;
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnCancel;
        protected global::EvbeDex.HyperControls.SettingsContainer tblReportItem;
        protected global::EvbeDex.HyperControls.DropDownSetting ddReport;
        protected global::EvbeDex.HyperControls.TextSetting lblReportItem;
        protected global::EvbeDex.HyperControls.TextSetting txtName;
        protected global::EvbeDex.HyperControls.DropDownSetting lstDateRange;
        protected global::EvbeDex.HyperControls.DropDownSetting lstRows;
        protected global::EvbeDex.HyperControls.DropDownSetting lstSort;
        protected global::EvbeDex.HyperControls.DropDownSetting lstChart;
        protected global::EvbeDex.HyperControls.DropDownSetting lstValue1;
        protected global::EvbeDex.HyperControls.DropDownSetting lstValue2;
        protected global::EvbeDex.HyperControls.DropDownSetting lstGroupBy;
        protected global::EvbeDex.HyperControls.DropDownSetting lstFilterSet;
        protected global::EvbeDex.HyperControls.DropDownSetting lstSpiderFilter;
        protected global::EvbeDex.HyperControls.DropDownSetting lstSeoCollection;
        protected global::EvbeDex.HyperControls.DropDownSetting lstSeoSearchEngine;
        protected global::EvbeDex.HyperControls.DropDownSetting lstSeoCompetitor;
        protected global::EvbeDex.HyperControls.DropDownSetting lstSeoKeyword;
        protected global::EvbeDex.HyperControls.SettingsContainer tblInteractive;
        protected global::EvbeDex.HyperControls.TextSetting txtName_Int;
        protected global::EvbeDex.HyperControls.DropDownSetting lstInteractiveQuestions;
        protected global::EvbeDex.HyperControls.TextSetting txtResourceURL;
        protected global::EvbeDex.HyperControls.DropDownSetting lstRows_Int;
        protected global::EvbeDex.HyperControls.DropDownSetting lstDateRange_Int;
        protected global::EvbeDex.HyperControls.DropDownSetting lstFilterSet_Int;
    }
}
