using System;
using SSWeb.HelperClasses;

namespace SSWeb.UserControls.PanelBarTemplates
{
	public class ReportOptions : WebUserControlBase
	{
		protected override void OnInit(EventArgs e)
		{
			Load += Page_Load;
			base.OnInit(e);
		}

		protected void Page_Load(object sender, EventArgs e)
		{
		}
	}
}
