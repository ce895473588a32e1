using System;
using System.Web;
using EvbeDex.Common.Utilities;
using EvbeDex.HyperControls;
using EvbeDex.Web;
using RalveLia.Config.V3;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Skinning;

namespace SSWeb.UserControls.PanelBarTemplates
{
	/// <summary>
	/// The SiteActivity panel: the report tree, a folder for each section of the report menu
	/// (App_Data/Reports/ReportMenu.xml), the overview report and a folder each for the user's favourites and custom
	/// reports. Each report opens in the report viewer.
	/// </summary>
	public class ReportOptions : WebUserControlBase
	{
		protected HyperTreeView tvReports;

		protected override void OnInit(EventArgs e)
		{
			Load += Page_Load;
			base.OnInit(e);
		}

		protected void Page_Load(object sender, EventArgs e)
		{
			foreach (ReportMenuSection section in Global.ReportMenuFile.ReportSections)
			{
				var sectionNode = new HyperTreeViewNode { Text = HttpUtility.HtmlEncode(section.name), SpriteClass = "icon-folder", Expanded = tvReports.Nodes.Count == 0 };
				foreach (ReportMenuFileItem item in section.reportItems)
				{
					var url = string.Format("{0}Client/frmViewReports.aspx?ReportType=ReportItem&subReportName={1}", WebPath.VirtualAppPath, HttpUtility.UrlEncode(item.reportId));
					sectionNode.Nodes.Add(new HyperTreeViewNode
					{
						Text = HttpUtility.HtmlEncode(item.name),
						Value = item.reportId,
						ClientSideCommand = string.Format("UpdateFrame('{0}');", XSSHelper.SanitizeForScript(url)),
						ShowLoadingIndicator = false
					});
				}
				tvReports.Nodes.Add(sectionNode);
			}
			// The overview report (App_Data/Reports/OverviewReportConfig.xml)
			var overviewUrl = WebPath.VirtualAppPath + "Client/frmViewOverviewReport.aspx?reportid=SiteActivity";
			tvReports.Nodes.Add(new HyperTreeViewNode { Text = GlobalStrings.OverviewReport_SiteActivity, Value = "SiteActivity", ClientSideCommand = string.Format("UpdateFrame('{0}');", XSSHelper.SanitizeForScript(overviewUrl)), ShowLoadingIndicator = false });
			var favorites = new HyperTreeViewNode { Text = GlobalStrings.FavoriteReports, SpriteClass = "icon-folder" };
			foreach (FavoriteReportRequest favorite in CurrentUser.FavoriteReports)
			{
				var url = string.Format("{0}Client/frmViewReports.aspx?ReportType=Favorite&ReportID={1}", WebPath.VirtualAppPath, favorite.guid);
				favorites.Nodes.Add(new HyperTreeViewNode { Text = HttpUtility.HtmlEncode(favorite.friendlyName), Value = favorite.guid, ClientSideCommand = string.Format("UpdateFrame('{0}');", XSSHelper.SanitizeForScript(url)), ShowLoadingIndicator = false });
			}
			if (favorites.Nodes.Count > 0)
				tvReports.Nodes.Add(favorites);
			// The placeholder TreeHelper fills with the custom reports (or removes when there are none)
			tvReports.Nodes.Add(new HyperTreeViewNode { Text = GlobalStrings.CustomReports, Value = "ReportCustom" });
			TreeHelper.LoadSavedNodes(tvReports);
		}
	}
}
