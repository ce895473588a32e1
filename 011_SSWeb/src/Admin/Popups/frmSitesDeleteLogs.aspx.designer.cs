namespace SSWeb.Admin.Popups
{
	public partial class frmSitesDeleteLogs
	{
		protected global::EvbeDex.Web.Controls.ButtonBarIcon btnCancel;
		protected global::EvbeDex.Web.Controls.ButtonBarIcon btnOk;
		protected global::EvbeDex.HyperControls.TextSetting lblNoteText;
		protected global::EvbeDex.HyperControls.CheckBoxSetting chkRemoveLogs;
	}
}
