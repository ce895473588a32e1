namespace SSWeb.Alerts
{
	public partial class frmAlertProfile
	{
		protected global::EvbeDex.Web.Controls.ButtonBarIcon btnSave;
		protected global::EvbeDex.Web.Controls.ButtonBarIcon btnCancel;
		protected global::EvbeDex.HyperControls.SettingsContainer tblPopRetrievalSettings;
		protected global::EvbeDex.HyperControls.TextSetting txtProfileName;
		protected global::EvbeDex.HyperControls.TextCheckBoxSetting txtEmail;
		protected global::EvbeDex.HyperControls.TextCheckBoxSetting txtSMS;
		protected global::EvbeDex.HyperControls.TextCheckBoxSetting txtMSN;
		protected global::EvbeDex.HyperControls.CheckBoxSetting chkPopup;
	}
}
