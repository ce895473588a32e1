namespace SSWeb.Admin.Popups
{
	public partial class frmEmailReport
	{
		protected global::EvbeDex.Web.Controls.ButtonBarIcon btnCancel;
		protected global::EvbeDex.Web.Controls.ButtonBarIcon btnSend;
		protected global::System.Web.UI.UpdatePanel Update1;
		protected global::EvbeDex.HyperControls.TextSetting txtTo;
		protected global::EvbeDex.HyperControls.TextSetting txtCC;
		protected global::EvbeDex.HyperControls.TextSetting txtSubject;
		protected global::EvbeDex.HyperControls.DropDownSetting lstEmailFormat;
		protected global::EvbeDex.HyperControls.CheckBoxSetting chkCharts;
		protected global::EvbeDex.HyperControls.MultiLineTextSetting txtMessage;
	}
}
