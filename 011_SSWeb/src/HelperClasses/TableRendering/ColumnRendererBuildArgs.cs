using System.Web;
using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses.TableRendering; using SSWeb.HelperClasses.Reports;

namespace SSWeb.HelperClasses.TableRendering
{
	/// <summary>
	/// A class of arguments that can be passed to <see cref="ColumnRenderer.Build(SSWeb.HelperClasses.Reports.ReportRendererBase,RalveLia.Config.V3.ReportItem, ColumnRendererBuildArgs)"/>
	/// </summary>
	public class ColumnRendererBuildArgs
	{
		/// <summary>
		/// The report render item that is being processed
		/// </summary>
		public ReportRenderItemBase rri;

		/// <summary>
		/// The site the report is being rendered for
		/// </summary>
		public ConfigSite site;

		/// <summary>
		/// The current user these report is being rendered for
		/// </summary>
		public ConfigUser user;
	}
}
