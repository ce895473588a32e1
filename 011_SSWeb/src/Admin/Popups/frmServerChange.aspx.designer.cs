namespace SSWeb.Admin.Popups
{
    public partial class frmServerChange
    {
        protected global::System.Web.UI.WebControls.DropDownList lstServer;
        protected global::EvbeDex.Web.Controls.ButtonBarIcon btnOk;
    }
}
