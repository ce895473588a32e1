namespace SSWeb
{
    public partial class frmCheckUp
    {
        protected global::System.Web.UI.HtmlControls.HtmlHead Head1;

        protected global::System.Web.UI.WebControls.Label txtResults;

        protected global::System.Web.UI.WebControls.Panel NoFrameworkPanel;
    }
}
