namespace SSWeb.Admin.Popups
{
	public partial class frmPrintPreview
	{
		protected global::EvbeDex.Web.Controls.JavascriptIncludeControl CommonScripts1;
		protected global::EvbeDex.Web.Controls.JavascriptIncludeControl CommonScripts2;
	}
}
