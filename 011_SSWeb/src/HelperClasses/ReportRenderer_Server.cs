/*
 * Builds the markup or text for one server report item from remote query results.
 * WriteReportResults wraps the first result in a ReportRenderItem_Server and passes it to
 * GenerateReportItem. GenerateReportItem renders the item and picks a title and header. It then
 * emits either a no-data notice or an optional chart plus the item's table, shaped by the item's
 * delivery format. The public flags are read on each call, and IsEmptyResultSet accumulates across
 * calls on the same renderer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.IO;
using EvbeDex.Common;
using SSWeb.HelperClasses.Licensing;

namespace SSWeb.HelperClasses
{
	/// <summary>
	/// Summary description for ReportRenderer_Server.
	/// </summary>
	public class ReportRenderer_Server : ReportRendererBase
	{
		#region Member Variables
		public bool forceStandardCharts = false;
		public bool SaveToEmailReportLog = false;
		public bool EnableAnimation = false;
		/// <summary>
		/// Starts true, and only GenerateReportItem changes it, and only to false, so across
		/// several items it stays true only when every item came back empty.
		/// </summary>
		public bool IsEmptyResultSet = true;
		public bool ShowCharts = true;

		#endregion Member Variables


		#region Constructor(s)
		public ReportRenderer_Server(System.Web.UI.Page page)
			: base(page)
		{
		}
		#endregion Constructor(s)

		#region Member Functions

		#region Public

		#region Report Generation

		/// <summary>
		/// Writes the report results.
		/// </summary>
		/// <param name="sbReport">The report builder.</param>
		/// <param name="results">The results.</param>
		/// <param name="reportRequestData">The report request data.</param>
		/// <param name="page">The page.</param>
		public void WriteReportResults(StringBuilder sbReport, RalveLia.Config.Remoting.POCO.QueryDataReturn[] results, ReportRequestInfo reportRequestData, System.Web.UI.Page page)
		{
			ReportRenderItem_Server rri = new ReportRenderItem_Server(this, reportRequestData.reportSettings);
			// Only results[0] is rendered; an empty array makes this indexing throw before
			// anything is appended.
			rri.LoadReportResults(results[0]);
			sbReport.Append(GenerateReportItem(rri));
		} //WriteReportResults



		/// <summary>
		/// Generates the report item.
		/// </summary>
		/// <param name="rri">The rri.</param>
		/// <returns></returns>
		public String GenerateReportItem(ReportRenderItem_Server rri)
		{
			StringBuilder imgReport = new StringBuilder();
			try
			{
				// The renderer's flag is copied onto the item so the item and the trace calls
				// below agree on whether to write the detailed email-report log.
				rri.SaveToEmailReportLog = SaveToEmailReportLog;

				if (rri.SaveToEmailReportLog)
				{
					HelperClasses.Utility.Log.Trace("      -- Done querying, rendering objects", "EmailReports_detailed.log", -100, "Debugging", 0);
				}

				rri.RenderObjects();
				if (rri.SaveToEmailReportLog)
				{
					HelperClasses.Utility.Log.Trace("      -- Done rendering objects, drawing", "EmailReports_detailed.log", -100, "Debugging", 0);
				}




				string reportTitle = rri.settings.nameOverride;

				// A blank name override falls back to the localized title of the report
				// definition.
				if(!reportTitle.HasValue())
				{
					reportTitle = ResourceManager.GetGlobalResourceString(rri.ri.TitleResourceName);
				}

				// Built once because both the empty and the non-empty HTML branches start with the
				// same header.
				string reportItemHeader = GetReportItemHeaderHtml(GlobalStrings.Server, GetReportSummaryList(rri), reportTitle);

				if (rri.isResultSetEmpty)
				{
					if (rri.renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.renderer.DeliveryFormat == ReportDeliveryFormat.Web)
					{
						imgReport.Append(reportItemHeader);
					
						// The no-data resource string is used as the format, so a {0} in it
						// receives the localized report title.
						imgReport.AppendFormat("<br /><div class='NoItems'><font size=2>" + ResourceManager.GetGlobalResourceString("@ReportItem_NoData") + "</font></div><br>", ResourceManager.GetGlobalResourceString(rri.ri.TitleResourceName));
					}
					else
					{
						imgReport.AppendFormat(ResourceManager.GetGlobalResourceString("@ReportItem_NoData") + "\r\n", ResourceManager.GetGlobalResourceString(rri.ri.TitleResourceName));
					}

				}
				else
				{
					IsEmptyResultSet = false;
					if (rri.renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.renderer.DeliveryFormat == ReportDeliveryFormat.Web)
					{
						imgReport.Append(reportItemHeader);
						// The div opened here is closed by the table wrapper below; keep the two
						// in step when changing either branch.
						imgReport.AppendFormat("<div class=\"Report\" id=\"{0}\"> ", rri.settings.reportItemId);
					}
					else if (rri.renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
					{
						imgReport.AppendFormat("\r\n{0} \r\n", reportTitle);
					}

					if (rri.chartUrl != "")
					{
						if (rri.renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.renderer.DeliveryFormat == ReportDeliveryFormat.Web)
						{
							if (ShowCharts)
							{
								// For HTML email, the chart file in the app's Temp folder is
								// passed to AddMapping, and chartUrl is replaced by its result
								// before the chart HTML is generated from it.
								if (DeliveryFormat == ReportDeliveryFormat.EmailHtml)
								{
									string tempDir = Path.Combine(EvbeDex.Web.WebPath.PhysicalAppPath, "Temp");
									string tempFile = Path.Combine(tempDir, rri.chartUrl);
									rri.chartUrl = AddMapping(tempFile);
								}

								imgReport.Append("<div class='ReportChart'>");
								imgReport.Append(rri.GetChartHTMLCode());
								imgReport.Append("</div>");
							}
						}
					}

					// Delimited exports and plain text get the table output as is, without the
					// HTML wrapper.
					if (rri.renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || rri.renderer.DeliveryFormat == ReportDeliveryFormat.Web)
						imgReport.AppendFormat("<table class='ReportTable'>{0}</table></div>", rri.tableHtml);
					else
						imgReport.Append(rri.tableHtml);
				}
			}
			catch (Exception e)
			{
				// A failure is logged in full when detailed logging is on, then rethrown with a
				// generic message and the original exception as its inner exception.
				if (rri.SaveToEmailReportLog)
				{
					HelperClasses.Utility.Log.Trace(e.ToString(), "EmailReports_detailed.log", -100, "Debugging", 0);
				}

				// This message may be shown to the user, so the original details are kept
				// only as the inner exception.
				throw new Exception("There was a problem retrieving the information from the remote web server. Please contact support.", e);
			}

			if (rri.SaveToEmailReportLog)
			{
				HelperClasses.Utility.Log.Trace("      -- returning data from ReportRenderer.GenerateReportItem()", "EmailReports_detailed.log", -100, "Debugging", 0);
			}

			// A trailing space and line break keep consecutive items separated when their output
			// is concatenated.
			return imgReport.ToString() + " \r\n";
		} //GenerateReportItem
		#endregion Report Generation

		#endregion Public

		#region Private
		private List<ListItem> GetReportSummaryList(ReportRenderItem_Server rri)
		{
			string startDateText, stopDateText;
			GetReportHeaderDateRangeText(rri.settings.startDate, rri.settings.stopDate, out startDateText, out stopDateText);

			string groupByText = GetGroupByValueText(rri.settings.GroupBy);
			string serverText = GetServerNameText(rri.serverId);

			// The two arrays are paired by position: each value is shown under the label
			// GlobalString returns for the key in the same slot. An entry whose value is empty is
			// left out, so no server text means no server line.
			string[] cssClasses = { stopDateText, groupByText, serverText };
			string[] resourceNameKeys = { startDateText, "@GroupByWithColon", "@ServerWithColon" };
			List<ListItem> summaryList = new List<ListItem>();
			for (int i = 0; i < cssClasses.Length; i++)
			{
				if (cssClasses[i].HasValue())
				{
					summaryList.Add(new ListItem(GlobalString(resourceNameKeys[i]), cssClasses[i]));
				}
			}
			return summaryList;
		}//GetReportSummaryList
		#endregion Private
		#endregion //Member Functions
	}//ReportRenderer
}
