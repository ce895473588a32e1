/*
 * A report table column that adds a drill-down icon to each row in web output. Header and cells
 * branch on the renderer's delivery format: delimited exports get an empty quoted field, plain
 * text gets nothing, and HTML email or special-text rows get an empty cell. RenderCell also
 * records the row counter that GetCellValue later reports.
 */
using System.Data;
using System.Text;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using RalveLia.Data;
using RalveLia;
using EvbeDex.Web;
using EvbeDex.Common;
using RalveLia.Config;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using SSWeb.HelperClasses.Licensing;

namespace SSWeb.HelperClasses.TableRendering
{
	/// <summary>
	/// Report table column that renders a data mining drill-down icon.
	/// </summary>
	public class ColumnDataMining : ColumnBase
	{
		public string MiningSet { get; set; }
		public string DefaultTargetReport { get; set; }
		
		public ColumnDataMining()
		{
			ColumnName = "";
			Align = ColumnAlignment.Center;
			HeaderResourceID = "";
			minWidth = 0;
			CellClasses.Add("mine");
		}
		
		public override void RenderHeader(System.Text.StringBuilder sb)
		{
			// Exports still emit an empty quoted field, matching what RenderCell writes, so header
			// and cells keep the same column count.
			if (Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated || Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited)
			{
				sb.AppendFormat("\"\"");
				return;
			}

			if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
			{
				return;
			}

			sb.AppendFormat("<th class='{0}'>&nbsp;</th>", GetCssString());
		}

		private string theme;
		/// <summary>
		/// Resolved from SkinHelper on first use and cached for the lifetime of the column.
		/// </summary>
		private string Theme
		{
			get
			{
				if (theme == null)
					theme = SkinHelper.GetTheme();
				
				return theme;
			}
		}

		public override void RenderCell(StringBuilder sb, int rowCounter, DataRow row)
		{
			_rowCounter = rowCounter;
		
			if (Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated || Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited)
			{
				sb.AppendFormat("\"\"");
				return;
			}

			if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
			{
				return;
			}
			
			if (CheckForSpecialText(val(row).ToString()) || Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml)
			{
				sb.AppendFormat("<td class='{0}'>&nbsp;</td>\r\n", GetCssString());
				return;
			}

			ConfigSettings settings = AppConfigFile.Settings;
			
			// In this format, {1} is the URL-encoded row value and {2} is the themed icon path.
			// {3} and {4} are the mining set and default target report that are passed to
			// RadDataMine on click.
			sb.AppendFormat("<td class='{0}'><img alt=\"Data Mining\" class=\"DrillDown\" src=\"{2}\" onclick=\"RadDataMine('{1}','{3}','{4}');\"></td>\r\n", GetCssString(), HttpUtility.UrlEncode((string)val(row)), WebPath.VirtualAppPath + "App_Themes/" + Theme + "/Images/16x16/Drilldown.gif", MiningSet, DefaultTargetReport);
		}

		private string CurrentUser()
		{
			if (Authentication.ActiveAccount.Authenticated && Authentication.ActiveAccount.SiteID != 0)
			{
				return ConfigSite.GetOne(Authentication.ActiveAccount.SiteID).Name;
			}
			else
			{

				return "Administration";

			}
		
		}
		
		public override string GetCellValue(System.Data.DataRow row, bool encode)
		{
			// Returns the counter stored by the most recent RenderCell call, formatted with group
			// separators, so 1234 gives 1,234 under an English culture.
			return _rowCounter.ToString("N0");
		}

	}
}
