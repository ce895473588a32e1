namespace EvbeDex.MasterPages.V5
{
    public partial class Error
    {
        protected global::System.Web.UI.HtmlControls.HtmlHead Head1;

        protected global::EvbeDex.Web.Controls.JavascriptIncludeControl CommonScripts2;

        protected global::EvbeDex.Web.Controls.JavascriptIncludeControl CommonScripts3;

        protected global::System.Web.UI.HtmlControls.HtmlForm form1;

        protected global::System.Web.UI.ScriptManager ScriptManager1;

        protected global::EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel1;

        protected global::System.Web.UI.WebControls.ContentPlaceHolder MPH;

        protected global::System.Web.UI.WebControls.ContentPlaceHolder BPH;

        protected global::System.Web.UI.WebControls.ContentPlaceHolder BrPH;

        protected global::EvbeDex.Web.Controls.JavascriptIncludeControl Scripts1;

        protected global::System.Web.UI.WebControls.ContentPlaceHolder Scripts;
    }
}
