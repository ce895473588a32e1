namespace SSWeb.UserControls.Popups
{
	public partial class frmHelp
	{
		protected global::EvbeDex.Web.Controls.ButtonBarIcon CancelButton;
		protected global::System.Web.UI.WebControls.Label InjectScript;
		protected global::EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel1;
		protected global::System.Web.UI.WebControls.Literal HelpForThisPage;
		protected global::System.Web.UI.WebControls.Literal HelpContents;
		protected global::System.Web.UI.WebControls.Literal HelpSearch;
		protected global::System.Web.UI.WebControls.Literal ProductName;
		protected global::System.Web.UI.WebControls.Literal CopyrightPlaceholder;
		protected global::System.Web.UI.HtmlControls.HtmlAnchor STLink;
	}
}
