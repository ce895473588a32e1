namespace EvbeDex.MasterPages.V5
{
    public partial class Login
    {
        protected global::System.Web.UI.HtmlControls.HtmlHead Head1;

        protected global::EvbeDex.Web.Controls.FavIconControl FavIcon1;

        protected global::System.Web.UI.HtmlControls.HtmlForm form1;

        protected global::System.Web.UI.ScriptManager ScriptManager1;

        protected global::EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel3;

        protected global::System.Web.UI.HtmlControls.HtmlGenericControl TipTextDiv;

        protected global::System.Web.UI.WebControls.Literal litTipText;

        protected global::System.Web.UI.WebControls.ContentPlaceHolder MPH;

        protected global::System.Web.UI.WebControls.ContentPlaceHolder BPH;

        protected global::System.Web.UI.WebControls.Literal litSubText;

        protected global::System.Web.UI.WebControls.Literal litCookieDisclaimer;

        protected global::System.Web.UI.WebControls.ContentPlaceHolder helpLink;

        protected global::System.Web.UI.WebControls.Literal DynamicLinks;

        protected global::System.Web.UI.WebControls.ContentPlaceHolder Scripts;
    }
}
