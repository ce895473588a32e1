namespace SSWeb.Client.Popups
{
    public partial class frmFavoriteReport
    {
        protected EvbeDex.Web.Controls.ButtonBarIcon btnCancel;
        protected EvbeDex.Web.Controls.ButtonBarIcon btnSave;
        protected EvbeDex.HyperControls.SettingsContainer tblReportItem;
        protected EvbeDex.HyperControls.TextSetting lblReportItemCont;
        protected EvbeDex.HyperControls.TextSetting txtName;
        protected EvbeDex.HyperControls.DropDownSetting lstDateRange;
        protected EvbeDex.HyperControls.DropDownSetting lstRows;
        protected EvbeDex.HyperControls.DropDownSetting lstSort;
        protected EvbeDex.HyperControls.DropDownSetting lstChart;
        protected EvbeDex.HyperControls.DropDownSetting lstValue1;
        protected EvbeDex.HyperControls.DropDownSetting lstValue2;
        protected EvbeDex.HyperControls.DropDownSetting lstGroupBy;
        protected EvbeDex.HyperControls.DropDownSetting lstFilterSet;
        protected EvbeDex.HyperControls.DropDownSetting lstSpiderFilter;
        protected EvbeDex.HyperControls.DropDownSetting lstSeoSearchEngine;
        protected EvbeDex.HyperControls.DropDownSetting lstSeoCompetitor;
        protected EvbeDex.HyperControls.DropDownSetting lstSeoKeyword;
        protected EvbeDex.HyperControls.SettingsContainer tblInteractive;
        protected EvbeDex.HyperControls.TextSetting txtName_Int;
        protected EvbeDex.HyperControls.DropDownSetting lstInteractiveQuestions;
        protected EvbeDex.HyperControls.TextSetting txtResourceURL;
        protected EvbeDex.HyperControls.DropDownSetting lstRows_Int;
        protected EvbeDex.HyperControls.DropDownSetting lstDateRange_Int;
        protected EvbeDex.HyperControls.DropDownSetting lstFilterSet_Int;
    }
}
