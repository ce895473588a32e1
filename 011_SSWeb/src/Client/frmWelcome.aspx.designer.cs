namespace SSWeb.Client
{
    public partial class frmWelcome
    {
        protected global::System.Web.UI.UpdatePanel UpdatePanel2;
        protected global::System.Web.UI.HtmlControls.HtmlGenericControl divNormalPage;
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnSave;
        protected global::System.Web.UI.UpdatePanel UpdatePanel1;
        protected global::System.Web.UI.HtmlControls.HtmlGenericControl Div1;
        protected global::System.Web.UI.WebControls.Literal LeftTextAreaPreface;
        protected global::System.Web.UI.WebControls.Literal lblLeftTextArea;
        protected global::System.Web.UI.UpdatePanel AjaxUpdatePnl;
        protected global::System.Web.UI.WebControls.MultiView mvWizard;
        protected global::System.Web.UI.WebControls.View ViewPasswordRecovery;
        protected global::EvbeDex.HyperControls.SettingsHeader G9;
        protected global::EvbeDex.HyperControls.TextSetting txtSiteName;
        protected global::EvbeDex.HyperControls.TextSetting txtAccountName;
        protected global::EvbeDex.HyperControls.TextSetting txtEmailAddress;
        protected global::System.Web.UI.WebControls.View ViewDone;
        protected global::EvbeDex.HyperControls.SettingsHeader SettingsHeader1;
        protected global::EvbeDex.HyperControls.TextSetting txtDoneMsg;
    }
}
