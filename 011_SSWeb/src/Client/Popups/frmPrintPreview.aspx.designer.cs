namespace SSWeb.Client.Popups
{
    public partial class frmPrintPreview
    {
        protected global::System.Web.UI.WebControls.Literal lblSiteNameHeader;
    }
}
