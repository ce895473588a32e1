namespace SSWeb.Client.Popups
{
    public partial class frmSeoAddItems
    {
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnAddItems;

        protected global::System.Web.UI.WebControls.DropDownList lstCollections;
    }
}
