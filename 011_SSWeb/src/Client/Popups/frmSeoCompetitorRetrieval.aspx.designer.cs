namespace SSWeb.Client.Popups
{
    public partial class frmSeoCompetitorRetrieval
    {
        protected global::System.Web.UI.UpdatePanel UpdatePanel2;

        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnCancel;

        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnNext;

        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnRetrieveCompetitors;

        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnBack;

        protected global::System.Web.UI.UpdatePanel UpdatePanel1;

        protected global::System.Web.UI.WebControls.LinkButton lnkShowResults;

        protected global::System.Web.UI.WebControls.MultiView mv;

        protected global::System.Web.UI.WebControls.View ViewInput;

        protected global::EvbeDex.HyperControls.SettingsContainer tblMain;

        protected global::EvbeDex.HyperControls.DropDownSetting ddOption;

        protected global::EvbeDex.HyperControls.TextSetting txtSiteUrl;

        protected global::EvbeDex.HyperControls.MultiLineTextSetting txtKeywords;

        protected global::System.Web.UI.WebControls.View ViewProgress;

        protected global::EvbeDex.HyperControls.SettingsContainer tblProgress;

        protected global::EvbeDex.HyperControls.TextSetting lblProgress;

        protected global::EvbeDex.HyperControls.TextSetting lblKeywords;

        protected global::System.Web.UI.WebControls.View ViewResults;

        protected global::EvbeDex.HyperControls.HyperGrid grdCompetitors;
    }
}
