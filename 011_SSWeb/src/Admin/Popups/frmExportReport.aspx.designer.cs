namespace SSWeb.Admin.Popups
{
	public partial class frmExportReport
	{
		protected global::EvbeDex.Web.Controls.ButtonBarIcon btnCancel;
		protected global::EvbeDex.Web.Controls.ButtonBarIcon btnExport;
		protected global::EvbeDex.HyperControls.DropDownSetting lstExport;
	}
}
