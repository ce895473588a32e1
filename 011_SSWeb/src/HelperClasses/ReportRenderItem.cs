/*
 * Turns one report item's query result into table output and a chart file, in the form the
 * renderer's delivery format asks for: HTML for email or website, padded plain text,
 * comma-separated or tab-delimited. RenderObjects clears the inherited outputs and then, only when
 * rows exist, fills chartUrl and tableHtml. Both generators first build column objects through
 * ColumnRenderer and let each one reshape resultData. Tables get headers, rows, optional blank
 * padding and footer rows taken from footerData. Charts are drawn as geo maps or HyperChartControl
 * series and saved to a temp folder.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Text;
using System.Web.UI.DataVisualization.Charting;
using EvbeDex.Common;
using EvbeDex.Events;
using EvbeDex.HyperControls.HyperChart;
using SSWeb.HelperClasses.TableRendering;
using EvbeDex.Web;

namespace SSWeb.HelperClasses
{
	/// <summary>
	/// Holds the renderer, site and user for one report item, and writes its results into the base
	/// class fields tableHtml, chartUrl and isResultSetEmpty for the caller to read.
	/// </summary>
	public class ReportRenderItem : ReportRenderItemBase
	{
		/// <summary>
		/// Its DeliveryFormat picks the output branch in every generator below, and it is passed
		/// through to every ColumnRenderer call.
		/// </summary>
		public ReportRenderer Renderer;
		/// <summary>
		/// Passed to the column builders through ColumnRendererBuildArgs together with user.
		/// </summary>
		public RalveLia.Config.ConfigSite site = null;
		/// <summary>
		/// Besides going to the column builders, a null user makes CheckIfGenerateChart return
		/// true.
		/// </summary>
		public RalveLia.Config.ConfigUser user = null;

		/// <summary>
		/// Tells GetAxisLabel how to turn a chart row into an x-axis label; GenerateChart picks the
		/// mode from the x column's render engine and the chart type.
		/// </summary>
		public enum LabelModes
		{
			Index,
			Value,
			Date,
			DayOfWeek,
			ResponseCodes
		}

		/// <summary>
		/// The report item definition ri is looked up only for a non-empty id, and GenerateTable
		/// and GenerateChart both read it.
		/// </summary>
		public ReportRenderItem(ReportRenderer renderer, ReportSettings reportSettings)
		{
			Renderer = renderer;
			settings = reportSettings;
			if (settings.reportItemId != "")
				ri = Global.ReportConfig.GetReportItem(settings.reportItemId);
		}

		public void RenderObjects()
		{
			RenderObjects(true, true);
		}
		/// <summary>
		/// Returns true for a null user. For SEO reports, Never gives false and Always gives true.
		/// Trend gives true only when the trimmed, lower-cased id contains "trend", so "
		/// KeywordTrend " passes. Any other visibility value falls through to true. Non-SEO reports
		/// follow user.ShowCharts.
		/// </summary>
		public static bool CheckIfGenerateChart(RalveLia.Config.ConfigUser user, bool isSeo, string reportItemId)
		{
			// The braces bind the else below to the isSeo test, not to the null check.
			if (user != null)
				if (isSeo)
				{
					switch (user.SeoChartVisibility)
					{
						case RalveLia.Config.SeoChartViewOption.Never:
							return false;
						case RalveLia.Config.SeoChartViewOption.Always:
							return true;
						case RalveLia.Config.SeoChartViewOption.Trend:
							return reportItemId.Trim().ToLowerInvariant().Contains("trend");
					}
				}
				else
					return user.ShowCharts;
			return true;
		}
		/// <summary>
		/// Outputs are reset before the row check, so an empty or null result leaves empty strings
		/// and isResultSetEmpty true. The chart is built before the table, and both generators run
		/// ModifyDataTable on the same resultData.
		/// </summary>
		public void RenderObjects(bool generateTable, bool generateChart)
		{
			tableHtml = "";
			chartUrl = "";
			isResultSetEmpty = true;
			if (resultData != null && resultData.Rows.Count > 0)
			{
				isResultSetEmpty = false;
				Color[] seriesColors = GetColorArray();

				// The caller's flag and the user's chart setting must both allow a chart.
				if (CheckIfGenerateChart(user, settings.IsSeo, settings.reportItemId) && generateChart)
				{
					if (SaveToEmailReportLog)
						Utility.Log.Trace("        -- Charts", "EmailReports_detailed.log", -100, "Debugging", 0);
					GenerateChart(seriesColors);
				}
				if (generateTable)
				{
					if (SaveToEmailReportLog)
						Utility.Log.Trace("        -- Tables", "EmailReports_detailed.log", -100, "Debugging", 0);

					GenerateTable();
				}
				if (SaveToEmailReportLog)
					Utility.Log.Trace("        -- debugging info", "EmailReports_detailed.log", -100, "Debugging", 0);
			}
		}

		/// <summary>
		/// TableType 1 selects the per-search-engine layout. Every other value uses the default
		/// table.
		/// </summary>
		protected void GenerateTable()
		{
			switch (ri.TableType)
			{
				case 1:		// Special, based on Search Engine
					if (SaveToEmailReportLog)
						Utility.Log.Trace("        -- ENGINE table", "EmailReports_detailed.log", -100, "Debugging", 0);
					tableHtml = GenerateByEngineTable();
					break;
				default:	// 0
					if (SaveToEmailReportLog)
						Utility.Log.Trace("        -- DEFAULT table", "EmailReports_detailed.log", -100, "Debugging", 0);
					tableHtml = GenerateDefaultTable();
					break;
			}
		}

		/// <summary>
		/// Writes one sub-table per distinct SearchEngineName, in sorted name order. Each sub-table
		/// holds only that engine's rows and any "other" or "filter" footer rows. Totals and
		/// averages are not shown here.
		/// </summary>
		protected string GenerateByEngineTable()
		{
			var sb = new StringBuilder();
			if (resultData == null) return "";

			var buildArgs = new ColumnRendererBuildArgs { site = site, user = user, rri = this, };
			var columnInfos = ColumnRenderer.Build(Renderer, ri, buildArgs);
			foreach (var colInfo in columnInfos)
				colInfo.ModifyDataTable(resultData);

			// The Contains check keeps Add from throwing on a repeated name. The SortedList's key
			// order sets the order of the sub-tables.
			var dupes = new SortedList();
			foreach (DataRow row in resultData.Rows)
			{
				var s = row["SearchEngineName"].ToString();
				if (!dupes.Contains(s))
					dupes.Add(s, s);
			}

			// In HTML the whole set of engine tables goes inside a single row and cell, which is
			// closed after the loop.
			if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
				sb.Append("<tr><td>\r\n");
			else if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
				sb.Append("\r\n");

			{
				foreach (string mySE in dupes.Keys)
				{
					// Runs again before each engine's headers and rows, so every sub-table starts
					// its columns from a fresh setup.
					ColumnRenderer.InitializeColumns(Renderer, columnInfos);

					if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
					{
						sb.Append("<br /><table class='ReportTable' cellpadding='0' cellSpacing='0' width='100%'>\r\n");
						sb.Append("<tr>\r\n");
						var first = true;
						for (var i = 0; i < columnInfos.Length; i++)
						{
							var c = columnInfos[i];
							// The first column's header carries the engine name, which labels the
							// sub-table. The other columns get their normal headers.
							if (first)
								c.RenderFormatHeader(sb, mySE);
							else
								c.RenderHeader(sb);
							first = false;
						}
						sb.Append("</tr>\r\n");
					}
					else if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
					{
						sb.AppendFormat(" \r\n{0} \r\n", mySE);
						foreach (var colInfo in columnInfos)
							colInfo.RenderHeader(sb);
						sb.Append(" \r\n");
					}
					else if (Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated)
					{
						sb.AppendFormat(" \r\n{0} \r\n", mySE);
						int first = 0;
						foreach (var colInfo in columnInfos)
						{
							if (first == 0) first = 1; else sb.Append(",");
							colInfo.RenderHeader(sb);
						}
						sb.Append("\r\n");
					}
					else if (Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited)
					{
						// Only the tab-delimited branch quotes the engine name, doubling any inner
						// quotes and removing <br>. The CSV branch writes the name as is.
						sb.AppendFormat(" \r\n\"{0}\" \r\n", mySE.Replace("\"", "\"\"").Replace("<br>", ""));
						int first = 0;
						foreach (var colInfo in columnInfos)
						{
							if (first == 0) first = 1; else sb.Append("\t");
							colInfo.RenderHeader(sb);
						}
						sb.Append("\r\n");
					}
					// The maxRows test comes before the engine test, and counter grows only for
					// rendered rows, so the limit applies per engine. With maxRows 10, each engine
					// shows up to 10 rows, numbered from 1. A maxRows of zero or less means no
					// limit.
					var counter = 1;
					foreach (DataRow r in resultData.Rows)
						if (settings.maxRows >= counter || settings.maxRows <= 0)
							if (r["SearchEngineName"].ToString() == mySE)
								ColumnRenderer.RenderRow(Renderer, columnInfos, sb, r, counter++);

					// Both flags are false, so only the "other" and "filter" footer rows can
					// appear under each engine table.
					var doMean = false;
					var doTotal = false;
					GenerateFooterItems(doMean, doTotal, sb, columnInfos);

					if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
						sb.Append("</table>\r\n");
					else if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
						sb.Append("\r\n");
				}
			}

			if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
				sb.Append("</td></tr>\r\n");
			else if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
				sb.Append("\r\n");

			var returnString = sb.ToString();
			// The string has already been produced, so clearing the builder does not change the
			// result.
			sb.Length = 0;
			return returnString;
		}

		/// <summary>
		/// Returns "" for no rows. Otherwise it builds the columns, lets each reshape resultData,
		/// and initialises them once. It then writes headers (unless hidden), data rows, blank
		/// padding up to minRows, and footers (unless hidden).
		/// </summary>
		protected string GenerateDefaultTable()
		{
			if (SaveToEmailReportLog)
				Utility.Log.Trace("        -- in table function", "EmailReports_detailed.log", -100, "Debugging", 0);
			var sb = new StringBuilder();
			if (resultData == null || resultData.Rows.Count == 0) return "";

			if (SaveToEmailReportLog)
				Utility.Log.Trace("        -- building columns", "EmailReports_detailed.log", -100, "Debugging", 0);
			var buildArgs = new ColumnRendererBuildArgs { site = site, user = user, rri = this, };
			var columnInfos = ColumnRenderer.Build(Renderer, ri, buildArgs);
			foreach (var colInfo in columnInfos)
			{
				if (SaveToEmailReportLog)
					Utility.Log.Trace("          -- " + colInfo.ColumnName, "EmailReports_detailed.log", -100, "Debugging", 0);
				colInfo.ModifyDataTable(resultData);
			}

			ColumnRenderer.InitializeColumns(Renderer, columnInfos);
			if (!settings.HideHeaders)
			{
				if (SaveToEmailReportLog)
					Utility.Log.Trace("        -- building table headers", "EmailReports_detailed.log", -100, "Debugging", 0);

				if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
				{
					sb.Append("<thead><tr>\r\n");
					bool first = true;
					for (int i = 0; i < columnInfos.Length; i++)
					{
						ColumnBase colInfo = columnInfos[i];
						string tmpString = "";
						// Header overrides are keyed by zero-based column position. A matching
						// entry is passed to RenderFormatHeader in place of the column's default
						// header, and every format branch does the same.
						if (settings.columnHeaderOverrideDict != null && settings.columnHeaderOverrideDict.TryGetValue(i, out tmpString))
							colInfo.RenderFormatHeader(sb, settings.columnHeaderOverrideDict[i]);
						else
							colInfo.RenderHeader(sb);
						first = false;
					}
					sb.Append("</tr></thead>\r\n");
				}
				else if (Renderer.DeliveryFormat == ReportDeliveryFormat.ExportCommaSeparated)
				{
					int first = 0;
					for (int i = 0; i < columnInfos.Length; i++)
					{
						ColumnBase colInfo = columnInfos[i];
						// In CSV a comma goes before every header except the first, so there is no
						// trailing separator.
						if (first == 0) first = 1; else sb.Append(",");
						string tmpString = "";
						if (settings.columnHeaderOverrideDict != null && settings.columnHeaderOverrideDict.TryGetValue(i, out tmpString))
							colInfo.RenderFormatHeader(sb, settings.columnHeaderOverrideDict[i]);
						else
							colInfo.RenderHeader(sb);
					}
					sb.Append("\r\n");
				}
				else if (Renderer.DeliveryFormat == ReportDeliveryFormat.ExportTabDelimited)
				{
					int first = 0;
					for (int i = 0; i < columnInfos.Length; i++)
					{
						ColumnBase colInfo = columnInfos[i];
						if (first == 0) first = 1; else sb.Append("\t");
						string tmpString = "";
						if (settings.columnHeaderOverrideDict != null && settings.columnHeaderOverrideDict.TryGetValue(i, out tmpString))
							colInfo.RenderFormatHeader(sb, settings.columnHeaderOverrideDict[i]);
						else
							colInfo.RenderHeader(sb);
					}
					sb.Append("\r\n");
				}
				else if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
				{
					// The plain-text branch adds no separator between headers; each column's own
					// header rendering is all that goes between them.
					int first = 0;
					for (int i = 0; i < columnInfos.Length; i++)
					{
						ColumnBase colInfo = columnInfos[i];
						if (first == 0) first = 1;
						string tmpString = "";
						if (settings.columnHeaderOverrideDict != null && settings.columnHeaderOverrideDict.TryGetValue(i, out tmpString))
							colInfo.RenderFormatHeader(sb, settings.columnHeaderOverrideDict[i]);
						else
							colInfo.RenderHeader(sb);
					}
					sb.Append(" \r\n");
				}
			}
			if (SaveToEmailReportLog)
				Utility.Log.Trace("        -- Building table rows (" + resultData.Rows.Count.ToString() + ")", "EmailReports_detailed.log", -100, "Debugging", 0);

			// Row numbers start at 1 and go up only when a row is rendered. A maxRows of zero or
			// less renders every row.
			int counter = 1;
			if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
				sb.Append("<tbody>\r\n");
			foreach (DataRow r in resultData.Rows)
				if (settings.maxRows >= counter || settings.maxRows <= 0)
					ColumnRenderer.RenderRow(Renderer, columnInfos, sb, r, counter++);
			if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
				sb.Append("</tbody>\r\n");
			// After the row loop, counter is one past the last rendered row. With 3 rows and
			// minRows 5, blank rows 4 and 5 are added. A minRows of zero or less adds none.
			while (settings.minRows > 0 && counter <= settings.minRows)
				ColumnRenderer.RenderBlankRow(Renderer, columnInfos, sb, null, counter++);

			if (!settings.HideFooters)
			{
				var doMean = false;
				var doTotal = false;
				// A totals footer appears if any column has ShowTotal, and an averages footer if
				// any column has ShowAverage.
				foreach (var colInfo in columnInfos)
				{
					if (colInfo.ShowAverage)
						doMean = true;
					if (colInfo.ShowTotal)
						doTotal = true;
				}
				GenerateFooterItems(doMean, doTotal, sb, columnInfos);
			}

			if (SaveToEmailReportLog)
				Utility.Log.Trace("        -- Done with Tables", "EmailReports_detailed.log", -100, "Debugging", 0);
			string returnString = sb.ToString();
			sb.Length = 0;
			return returnString;
		}



		/// <summary>
		/// Writes footer rows only for EmailHtml, EmailPlainText and Website, so the export formats
		/// get none. Rows come in a fixed order: other, filter, total, average. They share counter
		/// so their row classes alternate.
		/// </summary>
		protected void GenerateFooterItems(bool doMean, bool doTotal, StringBuilder sb, ColumnBase[] columnInfos)
		{
			int counter = 0;
			if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
			{
				int numCols = 0;
				foreach (ColumnBase colInfo in columnInfos)
					numCols += colInfo.VisibleColumns;
				if (numCols == 0) numCols = 1;
				StringBuilder sbTemp = new StringBuilder();
				sbTemp.Append("<tfoot>\r\n");
				bool gotOtherItems = false;
				bool gotFilteredItems = false;
				// Every footer row comes from footerData. When it is null, only the empty tfoot
				// wrapper is built, and the check below then drops it.
				if (footerData != null)
				{
					gotOtherItems = GenerateFooterItem(sbTemp, columnInfos, "other", ref counter);
					gotFilteredItems = GenerateFooterItem(sbTemp, columnInfos, "filter", ref counter);
				}
				if (footerData != null)
					if (doTotal)
						GenerateFooterItem(sbTemp, columnInfos, "total", ref counter);
				if (footerData != null)
					if (doMean)
						GenerateFooterItem(sbTemp, columnInfos, "average", ref counter);

				sbTemp.Append("</tfoot>\r\n");
				// add it to the table only if it holds any footer rows
				if (sbTemp.ToString() != "<tfoot>\r\n</tfoot>\r\n")
					sb.Append(sbTemp);
			}
		}

		/// <summary>
		/// Finds the footerData rows whose first field equals itemName and writes one footer row
		/// for each. It returns true if any was written. The label comes from resources. For
		/// "filter", the format keeps a literal {0} for the count and fills the second slot with
		/// the filter set name. For example, "{0} of {1}" becomes "{0} of Set A" and later "12 of
		/// Set A".
		/// </summary>
		private bool GenerateFooterItem(StringBuilder tmpTable, ColumnBase[] columnInfos, string itemName, ref int counter)
		{
			var retval = false;
			var itemLabel = itemName;
			var cssClass = "FooterTotal";
			if (itemName == "total")
				itemLabel = ResourceManager.GetGlobalResourceString("@ReportFooter_Totals");
			else if (itemName == "average")
			{
				itemLabel = ResourceManager.GetGlobalResourceString("@ReportFooter_Average");
				cssClass = "FooterAverages";
			}
			else if (itemName == "min")
				itemLabel = ResourceManager.GetGlobalResourceString("@ReportFooter_Minimum");
			else if (itemName == "max")
				itemLabel = ResourceManager.GetGlobalResourceString("@ReportFooter_Maximum");
			else if (itemName == "other")
				itemLabel = ResourceManager.GetGlobalResourceString("@OtherItems_Count");
			else if (itemName == "filter")
				itemLabel = string.Format(ResourceManager.GetGlobalResourceString("@FilteredItems_Count"), "{0}", settings.FilterSetName);
			foreach (DataRow r in footerData.Rows)
			{
				if ((string)r[0] == itemName)
				{
					if (itemName == "other" || itemName == "filter")
					{
						// The count in the second field is read as a long. A zero count stops the
						// search without writing a row, so retval stays false.
						if ((long)r[1] == 0)
							break;
						else
							itemLabel = string.Format(itemLabel, (long)r[1]);
					}
					retval = true;
					var gotFirst = false;
					var doNext = false;
					var strClassItem2 = "";
					// counter is shared across footer items, so the first row written gets "alt"
					// (0 is even), the next gets none, and so on.
					if ((counter++) % 2 == 0)
						strClassItem2 = "alt";
					if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
						tmpTable.AppendFormat("<tr class='{0}'>\r\n", strClassItem2);
					var first = true;
					for (int i = 0; i < columnInfos.Length; i++)
					{
						ColumnBase colInfo = columnInfos[i];
						var isLast = i == columnInfos.Length - 1;
						// The cell class combines the footer class, the column's CSS without
						// "rank", and the column's footer override, which is told whether this is
						// the last column.
						var strClass = cssClass + " " + colInfo.GetCssString(!first).Replace("rank", "") + " " + colInfo.FooterClassOverride(isLast);
						first = false;
						// The first rank or data-mining column writes the label in a cell spanning
						// two columns, or three when the table has a data-mining column and this
						// one is not it. Later rank or data-mining columns write nothing. doNext
						// makes the next ordinary column skip its cell.
						if (colInfo is ColumnRank || colInfo is ColumnDataMining)
						{
							if (!gotFirst)
							{
								int numCols = 2;
								foreach (ColumnBase ci in columnInfos)
									if (ci is ColumnDataMining && !(colInfo is ColumnDataMining))
										numCols = 3;
								if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
									tmpTable.AppendFormat("<td class='{2} al' colspan={1}>{0}</td>\r\n", itemLabel, numCols, strClass);
								else if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
								{
									tmpTable.AppendFormat("{0} ", itemLabel);
									for (int j = itemLabel.Length; j < colInfo.ColWidth(); j++)
										tmpTable.Append(' ');
								}
								else
									tmpTable.AppendFormat("{0}\t", itemLabel);
								gotFirst = true;
								doNext = true;
							}
						}
						else
						{
							// SEO averages are shown as whole numbers. In rank columns, 0 shows
							// the NA text, and values above SeoMaxRanking show the greater-than
							// text. With SeoMaxRanking 100, a value of 150 prints the greater-than
							// string formatted with 100.
							if (colInfo.ShowAverage && settings.IsSeo)
							{
								long tmpVal = Convert.ToInt64(r[colInfo.ColumnName]);
								var isRankCol = colInfo is ColumnSeoRank;
								var colText = tmpVal.ToString("N0");
								if (isRankCol)
								{
									if (tmpVal == 0)
										colText = ResourceManager.GetGlobalResourceString("@NA");
									else if (tmpVal > settings.SeoMaxRanking)
										colText = string.Format(ResourceManager.GetGlobalResourceString("@GreaterThan"), settings.SeoMaxRanking);
								}
								if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
									tmpTable.AppendFormat("<td class='{1}'>{0}</td>\r\n", colText, strClass);
								else if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
								{
									tmpTable.AppendFormat("{0} ", colText);
									for (int j = colText.Length; j < colInfo.ColWidth(); j++)
										tmpTable.Append(' ');
								}
								else
									tmpTable.AppendFormat("{0}\t", colText);
							}
							else if (colInfo.ShowTotal)
							{
								if (colInfo is ColumnBandwidth)
								{
									// A DBNull bandwidth total counts as 0. The value is
									// multiplied by 1024 before BytesToMBytes and shown with one
									// decimal and the megabyte abbreviation.
									double tmpVal = Convert.IsDBNull(r[colInfo.ColumnName]) ? 0 : Convert.ToDouble(r[colInfo.ColumnName]);
									tmpVal = MathFunctions.BytesToMBytes(tmpVal * 1024);
									if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
										tmpTable.AppendFormat("<td class='{1}'>{0:N1} {2}</td>\r\n", tmpVal, strClass, GlobalStrings.Abrev_MegaByte);
									else if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
									{
										var cellText = string.Format("{0:N1} {1}", tmpVal, GlobalStrings.Abrev_MegaByte);
										tmpTable.AppendFormat("{0} ", cellText);
										for (int j = cellText.Length; j < colInfo.ColWidth(); j++)
											tmpTable.Append(' ');
									}
									else
										tmpTable.AppendFormat("{0:N1} {1}\t", tmpVal, GlobalStrings.Abrev_MegaByte);
								}
								else
								{
									// Other totals are converted to a long and shown with digit
									// grouping and no decimals.
									long tmpVal = Convert.ToInt64(r[colInfo.ColumnName]);
									if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
										tmpTable.AppendFormat("<td class='{1}'>{0:N0}</td>\r\n", tmpVal, strClass);
									else if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
									{
										string cellText = string.Format("{0:N0}", tmpVal);
										tmpTable.AppendFormat("{0} ", cellText);
										for (int j = cellText.Length; j < colInfo.ColWidth(); j++)
											tmpTable.Append(' ');
									}
									else
										tmpTable.AppendFormat("{0:N0}\t", tmpVal);
								}
							}
							else if (doNext)
							{
								doNext = false;
							}
							else if (!gotFirst)
							{
								String tmpStr = itemLabel;
								if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
									tmpTable.AppendFormat("<td class='{1} al'>{0}</td>\r\n", tmpStr, strClass);
								else if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
								{
									tmpTable.AppendFormat("{0} ", tmpStr);
									for (int j = tmpStr.Length; j < colInfo.ColWidth(); j++)
										tmpTable.Append(' ');
								}
								else
									tmpTable.AppendFormat("{0}\t", tmpStr);
								gotFirst = true;
							}
							else
							{
								if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
									tmpTable.AppendFormat("<td class='{0}'>&nbsp;</td>\r\n", strClass);
								else if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
									tmpTable.Append(' ');
								else
									tmpTable.Append(" \t");
							}
							// Columns that show more than one visible column get blank cells for
							// the extra ones. On the last column, the final blank cell also gets "
							// rc", and that class stays on strClass afterwards.
							for (int j = 1; j < colInfo.VisibleColumns; j++)
							{
								if (isLast && j == colInfo.VisibleColumns - 1)
									strClass += " rc";
								if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
									tmpTable.AppendFormat("<td class='{0}'>&nbsp;</td>\r\n", strClass);
								else if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
									tmpTable.Append(' ');
								else
									tmpTable.Append(" \t");
							}
						}
					}
					if (Renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || Renderer.DeliveryFormat == ReportDeliveryFormat.Website)
						tmpTable.Append("</tr>\r\n");
					else
						tmpTable.Append(" \r\n");
				}
			}
			return retval;
		}
		public string GetChartHTMLCode()
		{
			// Uses the renderer's current delivery format.
			return GetChartHTMLCode(Renderer.DeliveryFormat);
		}

		/// <summary>
		/// Joins chartYVal1 and chartYVal2 into a comma list of y columns, dropping the second if
		/// it equals the first after trimming. For example, "Hits" and "Visits" give "Hits,Visits",
		/// while "Hits" and " Hits" give "Hits". An empty list returns before chartUrl is set. A
		/// chart type of "NONE" sets it to "".
		/// </summary>
		private void GenerateChart(Color[] SeriesColors)
		{
			if (settings.chartYVal1.Trim() == settings.chartYVal2.Trim())
				settings.chartYVal2 = "";

			var yvalstemp = settings.chartYVal1.Trim();
			if (yvalstemp.Length > 0 && settings.chartYVal2.Trim().Length > 0)
				yvalstemp += ",";
			yvalstemp += settings.chartYVal2.Trim();

			if (yvalstemp.IsNullOrEmpty())
				return;
			if (settings.chartType == "NONE")
			{
				chartUrl = "";
				return;
			}
			switch (ri.ChartRenderEngine)
			{
				case "GEO_COUNTRY":
					// Map engines plot only the first y column.
					chartUrl = GenerateMap(ri.ChartRenderInfo, yvalstemp.Split(',')[0]);
					break;
				case "GEO_REGION":
					chartUrl = GenerateMap(ri.ChartRenderInfo, yvalstemp.Split(',')[0]);
					break;
				default:
					using (var chart = new HyperChartControl())
					{
						// A non-zero override rotates the palette. With 5 colours and an override
						// of 2, the order becomes 2,3,4,0,1. A zero override fetches the palette
						// again through GetColorArray.
						if (settings.chartColorOverride == 0)
							chart.SeriesColors = GetColorArray();
						else
						{
							var tempColors = new Color[SeriesColors.Length];
							for (var k = 0; k < tempColors.Length; k++)
								tempColors[k] = SeriesColors[(k + settings.chartColorOverride) % SeriesColors.Length];
							chart.SeriesColors = tempColors;
						}

						chart.ChartDimensions = settings.chartDimensions;
						chart.UniqueColorsPerPoint = settings.allowPointColors;

						// Spline is the default, and the 3D and flat names map to the same series
						// type.
						var chartType = SeriesChartType.Spline;
						if (settings.chartType == "AREA3D" || settings.chartType == "AREA")
							chartType = SeriesChartType.SplineArea;
						else if (settings.chartType == "PIE3D" || settings.chartType == "PIE")
							chartType = SeriesChartType.Pie;
						else if (settings.chartType == "BAR3D" || settings.chartType == "BAR")
							chartType = SeriesChartType.Column;

						LabelModes labelMode = LabelModes.Index;
						string labelFormat = "";
						var column = ri.GetColumn(ri.ChartXColumn);
						// DATE_DAYOFWEEK must be tested before the general "DATE_" prefix, because
						// it starts with that prefix too. Response-code labels apply only to pie
						// charts. Other pies label by value, and everything else by row index.
						if (column != null && column.RenderEngine == "DATE_DAYOFWEEK")
						{
							labelMode = LabelModes.DayOfWeek;
							labelFormat = column.DateFormatStringShort;
						}
						else if (column != null && column.RenderEngine.StartsWith("DATE_"))
						{
							labelMode = LabelModes.Date;
							labelFormat = column.DateFormatStringShort;
						}
						else if (column != null && column.RenderEngine == "RESPONSE_CODES" && (settings.chartType == "PIE3D" || settings.chartType == "PIE"))
							labelMode = LabelModes.ResponseCodes;
						else if (settings.chartType == "PIE3D" || settings.chartType == "PIE")
							labelMode = LabelModes.Value;

						var buildArgs = new ColumnRendererBuildArgs { site = site, user = user, rri = this, };
						var columnInfos = ColumnRenderer.Build(Renderer, ri, buildArgs);
						foreach (var colInfo in columnInfos)
							colInfo.ModifyDataTable(resultData);

						var titles = new List<string>();
						var units = new List<string>();
						// Y names are matched to columns without regard to case. Each match adds
						// one title, with quotes doubled and <br> turned into a space, and one
						// units string, both in y-list order, so series i uses titles[i] and
						// units[i].
						foreach (var yCol in yvalstemp.Split(','))
						{
							foreach (var colInfo in columnInfos)
								if (colInfo.ColumnName.ToLower(CultureInfo.InvariantCulture) == yCol.ToLower(CultureInfo.InvariantCulture))
								{
									titles.Add(ResourceManager.GetGlobalResourceString(colInfo.HeaderResourceID).Replace("\"", "\"\"").Replace("<br>", " "));
									units.Add(ResourceManager.GetGlobalResourceString("~ReportUnits_" + colInfo.Units));
								}
						}
						int i;
						{
							var yvalList = yvalstemp.Split(',');
							Func<DataRow, double> theFunc = null;
							for (i = 0; i < yvalList.Length; i++)
							{
								// counter is reset for each series, so the index passed to
								// GetAxisLabel starts at 1 in every series.
								var counter = 0;
								var data = new HyperChartControl.SeriesDataDefinition<DataRow>
									{
										ChartType = chartType,
										DataSet = resultData.AsEnumerable(),
										LabelFunc = p => GetAxisLabel(labelMode, labelFormat, p, ri.ChartXColumn, ++counter),
										MaxRows = chartType == SeriesChartType.Pie || chartType == SeriesChartType.Doughnut ? 5 : 10,
										OtherItemsText = GlobalStrings.OtherItems_NoCount,
										DataFuncs = new List<Func<DataRow, double>> { theFunc ?? (theFunc = p => Convert.ToDouble(p[yvalList[i]])), },
										SeriesName = titles[i],
										SeriesUnits = units[i],
										TotalOfOtherRowsNotPassed = 0,
									};
								// Date x-axes pass MaxRows 0 in place of the 5-row pie or 10-row
								// default limit.
								if (labelMode == LabelModes.Date)
									data.MaxRows = 0;
								chart.AddSeries(data);
							}
							// The chart is written under the application's Temp folder, and the
							// returned value becomes chartUrl.
							chartUrl = chart.RenderToFile(Path.Combine(WebPath.PhysicalAppPath, "Temp"));
						}
					}
					break;
			}
		}

		/// <summary>
		/// ResponseCodes and Value fall back to the row counter when xColumn is empty. Date reads
		/// the cell as a long file time in UTC. Index always returns the counter.
		/// </summary>
		public static string GetAxisLabel(LabelModes labelMode, string formatString, DataRow row, string xColumn, int rowCounter)
		{
			switch (labelMode)
			{
				case LabelModes.ResponseCodes:
					if (xColumn == "")
						return rowCounter.ToString();
					// Looks up the "@ResultCode_" resource for the cell value, using the lookup
					// that does not replace missing keys.
					return ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent("@ResultCode_" + row[xColumn]);
				case LabelModes.Date:
					var dt = DateTime.FromFileTimeUtc((long)row[xColumn]);
					return dt.ToString(formatString);
				case LabelModes.DayOfWeek:
					// The fixed start date in the loop is a Sunday, so index 0 is Sunday's name,
					// matching .NET DayOfWeek numbering.
					var dayString = new string[7];
					for (var i = 0; i < 7; i++)
						dayString[i] = new DateTime(2005, 6, 26).AddDays(i).ToString(formatString);
					var curIndex = (int)row[xColumn];
					// A value outside 0 to 6 falls back to the row position. Row 3 then gets
					// dayString[2].
					return curIndex >= 0 && curIndex <= 6 ? dayString[curIndex] : dayString[rowCounter - 1];

				case LabelModes.Index:
					return rowCounter.ToString();
				case LabelModes.Value:
					if (xColumn == "")
						return rowCounter.ToString();
					string val = row[xColumn].ToString();
					string newVal;
					// When the value is flagged as special text, its <i> tags are removed. In both
					// cases the copied newVal is returned.
					if (ColumnBase.CopyValueAndCheckForSpecialText(val, out newVal))
						newVal = newVal.Replace("<i>", "").Replace("</i>", "");
					return newVal;
				default:
					return "";
			}
		}
	}
}
