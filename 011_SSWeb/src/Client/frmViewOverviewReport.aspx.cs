/*
 * Renders an overview page of charts and tables covering the seven days up to today, laid out from
 * the report definition chosen by the reportid query value. Page_Load refreshes the service status
 * text on every request, while the report itself is built only on the first load. RenderPage first
 * checks which dates have been imported: with no data it explains why through DetectImportError,
 * and with data older than a week it shows a notice instead. Otherwise GenerateCharts runs one
 * query for all items and splits its result tables among the cells of a two-column HTML grid,
 * turning failures into messages in ResultFailure or inside the failing cell.
 */
using System;
using System.Collections;
using System.Data;
using System.Drawing;
using System.Text;
using System.Web;
using System.Web.UI.WebControls;
using RalveLia.Config;
using RalveLia.Config.V3;
using RalveLia.Config.V3.OverviewReportConfigFile;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using EvbeDex.Common;
using EvbeDex.Web.HttpHandlers;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Reports;
using SSWeb.HelperClasses.Utility;

namespace SSWeb.Client
{
    /// <summary>
    /// Displays an overview report covering the last seven days.
    /// </summary>
    public class frmViewOverviewReport : CustomPage
    {
        protected Literal txtRenderedReport;
        protected Label txtImportStatus;

        /// <summary>
        /// Null when reportid is absent from the query string.
        /// </summary>
        public string PassedReportID { get { return Request.QueryString["reportid"]; } }

        /// <summary>
        /// Looks the id up in the overview configuration; when it is not among the definitions, def
        /// is left null and that null is returned.
        /// </summary>
        protected OverviewReportDefinition TheReportDefinition
        {
            get
            {
                OverviewReportDefinition def;
                Global.OverviewReportConfig.Definitions.TryGetValue(PassedReportID, out def);
                return def;
            }
        }

        #region Web Form Designer generated code

        override protected void OnInit(EventArgs e)
        {
            // The report id also serves as the help topic id, and the shared reporting CSS is
            // registered before base initialization.
            ExtraHelpId = PassedReportID;
            CommonCssHandler.RegisterCommonCssFile(this, "Reporting/");
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            Load += this.Page_Load;
            base.OnInit(e);
        }

        #endregion

        #region Code Behind Events

        /// <summary>
        /// Gets the formatted string of the current time frame of the report.
        /// </summary>
        /// <returns></returns>
        protected string GetTimeFrameString()
        {
            // Uses the site's local time; six days back plus today gives seven days, so a local
            // day 10 shows day 4 through day 10.
            DateTime now = GetSiteLocalTimeFromUtc(DateTime.UtcNow);
            return string.Format("{0:d} - {1:d}", now.AddDays(-6), now);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            // Set on every request, postbacks included, unlike the report body.
            txtImportStatus.Text = GetImportStatus();

            if (!IsPostBack)
            {
                RenderPage();
            }
        }

        /// <summary>
        /// What the service is doing for the site now (e.g. importing a log); empty when idle or unreachable.
        /// </summary>
        private string GetImportStatus()
        {
            try
            {
                // Asks the site's service server what it is doing; the action name selects a
                // @SiteStatus_ resource string that is formatted with the action's data. Any
                // failure, such as an unreachable server, gives an empty status.
                ServiceCurrentActionInfo info = QueryHelperFunctions.GetServerOperationsObject(CurrentSite.GetServer().IP, -1).GetCurrentActionInfoForSite(CurrentSite.ID);
                return info == null || info.CurrentAction == "" ? "" : string.Format(GlobalString("@SiteStatus_" + info.CurrentAction), info.CurrentActionData);
            }
            catch
            {
                return "";
            }
        }

        private void RenderPage()
        {
            try
            {
                SiteDateInformation stats = MiscFunctions.GetStatsDatesCached(Authentication.ActiveAccount.SiteID);
                // No earliest date, or DateTime.MinValue, means nothing has been imported, so
                // DetectImportError explains why and no charts are drawn.
                if (!stats.DateEarliestAvailable.HasValue || stats.DateEarliestAvailable == DateTime.MinValue)
                {
                    DetectImportError(); // Error message will be set if an error exists

                    // Not showing the graph report because it is empty and results in a weird looking and useless report.
                    return;
                }
                else
                {
                    DateTime now = DateTime.Now;
                    // Example: with today day 10 and latest data day 3 the gap is 7 days, over the
                    // limit, so the notice shows; latest data day 4 gives 6 and the report is
                    // built. A missing latest date counts as DateTime.MinValue and so gives the
                    // notice.
                    if (now.Date.Subtract(stats.DateLatestAvailable.GetValueOrDefault()).TotalDays > 6)
                    {
                        // Information not available for the last week
                        txtRenderedReport.Visible = false;
                        ResultFailure = string.Format(SSWeb.HelperClasses.Strings.Client.frmViewOverviewReport.InfoNotAvailable, stats.DateEarliestAvailable, stats.DateLatestAvailable);
                        return;
                    }
                }
            }
            catch
            {
                // Failure to detect the currently imported dates is not a major concern, just go ahead and generate the report
            }

            // Any exception from building the charts, including one raised when
            // TheReportDefinition is null, becomes a message through GenerateErrorMessage.
            try
            {
                GenerateCharts();
            }
            catch (Exception ex)
            {
                ResultFailure = GenerateErrorMessage(ex);
            }
        }
        
        /// <summary>
        /// Hides the report and picks the text from the exception message: mentions of a refused
        /// connection or of the remote web server give the cannot-connect string; anything else is
        /// logged and shown as unknown, with the full exception appended for impersonating users.
        /// </summary>
        private string GenerateErrorMessage(Exception ex)
        {
            txtRenderedReport.Visible = false;
            if (ex.Message.IndexOfInvariant("refused") > -1 || ex.Message.IndexOfInvariant("remote web server") > -1)
            {
                return GlobalStrings.ErrorCannotConnect;
            }
            else
            {
                Log.Trace(ex);
                return Authentication.IsImpersonating ? string.Format("{0}<br>{1}", GlobalStrings.ErrorUnknown, ex) : GlobalStrings.ErrorUnknown;
            }
        }

        /// <summary>
        /// Builds the message shown when no imported data exists, in priority order: no connection
        /// to the service server, then errors the service reports for the site, then a processing
        /// notice naming the current action, then a generic processing notice. Extra help text is
        /// added only for impersonating users.
        /// </summary>
        private void DetectImportError()
        {
            string importErrorMessage = "";
            string importError = "";
            string actionData = "";

            // Error when importing current source
            try
            {
                ConfigSite site = ConfigSite.GetOne(Authentication.ActiveAccount.SiteID);
                ConfigServer server = site.GetServer();

                if (!ServiceCheck.IsServerActive(server.ID))
                {
                    importErrorMessage = GlobalStrings.ErrorCannotConnect;
                    if (Authentication.IsImpersonating)
                    {
                        importErrorMessage += "<br><br>" + GlobalStrings.ErrorCannotConnectMore;
                    }
                }
                else
                {
                    ServiceCurrentActionInfo actionInfo = QueryHelperFunctions.GetServerOperationsObject(server.IP, -1).GetCurrentActionInfoForSite(Authentication.ActiveAccount.SiteID);

                    // A null action info means the service holds nothing for this site, which
                    // gives the no-imported-data message.
                    if (actionInfo == null)
                    {
                        importErrorMessage = GlobalStrings.ErrorNoImportedData;
                    }
                    else
                    {
                        string action = actionInfo.CurrentAction;
                        actionData = action == "" ? "" : string.Format(GlobalString("@SiteStatus_" + action), actionInfo.CurrentActionData);
                        // Service errors come separated by CRLF and are turned into HTML breaks
                        // for display.
                        importError = actionInfo.Errors.Replace("\r\n", "<br><br>");
                    }
                }
            }
            catch
            {
                // Assume the service server is down
                importErrorMessage = GlobalStrings.ErrorCannotConnect;
                if (Authentication.IsImpersonating)
                {
                    importErrorMessage += "<br><br>" + GlobalStrings.ErrorCannotConnectMore;
                }
            }

            // Service errors are used only when no connection or no-data message was set earlier.
            if (importErrorMessage == "" && importError.Trim().Length > 0)
            {
                importErrorMessage = importError;
                if (Authentication.IsImpersonating)
                {
                    importErrorMessage += "<br><br>" + GlobalStrings.Error_MoreAssistance;
                }
            }

            if (importErrorMessage == "")
            {
                if (actionData != "")
                {
                    importErrorMessage = string.Format(GlobalStrings.ErrorProcessingLogsActionKnown, actionData);
                }
                else
                {
                    importErrorMessage = GlobalStrings.ErrorProcessingLogs;
                }
            }

            // The report literal is hidden whenever a message is shown in its place.
            if (importErrorMessage.Length > 0)
            {
                txtRenderedReport.Visible = false;
            }
            ResultFailure = importErrorMessage;
        }

        private void GenerateCharts()
        {
            // Seven local days ending today, for example day 4 through day 10.
            DateTime stopDate = DateTime.Today;
            DateTime startDate = stopDate.AddDays(-6);

            string filterSetGuid = null;
            FilterSet fs = GetFilterSet(CurrentUser.DefaultFilterSetGuid);
            if (fs != null)
            {
                // filterSetGuid holds the filter string of the user's default filter set, not a
                // guid; it is passed to the query as a Filters= option only when non-empty.
                filterSetGuid = fs.GetFilterString();
            }
            
            ArrayList filterStrings = new ArrayList();
            if (!string.IsNullOrEmpty(filterSetGuid))
            {
                filterStrings.Add("Filters=" + filterSetGuid);
            }

            // Retrieve the appropriate report definition that was passed via a query parameter
            OverviewReportDefinition thisReport = TheReportDefinition;
            Title = GlobalString(thisReport.Title) + " - " + GetTimeFrameString();

            // Execute the query just once right here and break up the result set later
            string sqlString = string.Format("select * from {0}({1},'{2}','{3}',0)", thisReport.Query, Authentication.ActiveAccount.SiteID, DateTimeHelper.ToString(startDate), DateTimeHelper.ToString(stopDate));
            // The definition's Query is called as a table function with the site id, start and
            // stop dates and a trailing 0; the result holds named tables that each item picks from
            // by QueryTableName.
            QueryDataReturn qdr = ServiceCommunication.ExecuteQueryOnSiteWithCache(Authentication.ActiveAccount.SiteID.ToString(), sqlString, (string[])filterStrings.ToArray(typeof(string)));
            
            // Generate the HTML table the represents this entire report that contains a mixture of charts and tables
            StringBuilder txtBody = new StringBuilder();
            // Cells are laid out in a grid two columns wide, and colCount counts the spans used in
            // the open row. Example with spans 1, 1, 2, 1: the first opens a row, the second fills
            // it to 2 and closes it, the 2-span opens and closes its own row, and the last opens a
            // row that the check after the loop closes.
            if (thisReport.Items.Count > 0)
            {
                txtBody.AppendLine("<table class='OverviewTable'>");
                int colCount = 0;
                foreach (OverviewItemDefinition item in thisReport.Items)
                {
                    ReportRenderer rr = new ReportRenderer(CurrentUser, CurrentSite);
                    rr.DeliveryFormat = ReportDeliveryFormat.Web;
                    // Half-width cells get a 290 by 200 chart and show between 1 and 10 rows; a
                    // cell spanning two columns gets a 620 by 210 chart instead.
                    ReportSettings rs = new ReportSettings
                    {
                        StartDate = startDate,
                        StopDate = stopDate,
                        MinRows = 1,
                        MaxRows = 10,
                        ChartDimensions = new Size(290, 200)
                    };
                    if (item.ColSpan == 2)
                    {
                        rs.ChartDimensions = new Size(620, 210);
                    }
                    if (fs != null)
                    {
                        rs.Filters = fs.GetFilterString();
                        rs.FilterSetName = fs.name;
                    }
                    // Each cell gets its own renderer and settings, and every cell takes the
                    // footer data of the one shared query result.
                    var rri = new ReportRenderItem(rr, rs, ConfigSite.GetOne(Authentication.ActiveAccount.SiteID), ConfigUser.GetOne(Authentication.ActiveAccount.SiteID, Authentication.ActiveAccount.Username, false))
                    {
                        // Assign the result data directly
                        FooterData = qdr.FooterData 
                    };

                    // Determine that this is either a table or a chart
                    OverviewChartDefinition chart = item as OverviewChartDefinition;
                    OverviewTableDefinition table = item as OverviewTableDefinition;

                    // Items that are neither a chart nor a table are skipped and take no space in
                    // the grid.
                    if (table != null || chart != null)
                    {
                        if (colCount == 0)
                        {
                            txtBody.AppendLine("<tr>");
                        }
                        else if (item.ColSpan > 1)
                        {
                            // A wide item cannot share a row with an open half cell, so that row
                            // is closed early and the item starts a new one.
                            txtBody.AppendLine("</tr>");
                            txtBody.AppendLine("<tr>");
                            colCount = 0;
                        }

                        txtBody.AppendFormat("<td class='OverviewReportCell'{0}>\r\n", item.ColSpan > 1 ? " colspan='" + item.ColSpan + "'" : ""); 
                        if (item.Title.HasValueTrimmed())
                        {
                            // A title of exactly "&nbsp;" is emitted as-is to keep spacing; any
                            // other title is a resource key.
                            txtBody.AppendFormat("<div class='OverviewReportTitle'>{0}</div>\r\n", item.Title.EqualsInvariant("&nbsp;") ? "&nbsp;" : GlobalString(item.Title));
                        }

                        try
                        {
                            // Result tables are keyed by lower-case name, so QueryTableName is
                            // lowered before the lookup.
                            rri.ResultData = (DataTable) qdr.MultiResultTables[item.QueryTableName.ToLowerInvariant()];
                            rri.TheReportItem = new ReportItem
                            {
                                ShowRank = false
                            };

                            if (chart != null)
                            {
                                rri.TheReportItem.ChartRenderEngine = chart.RenderEngine;
                                // The chart's columns are its X column first, rendered as
                                // DATE_DATE unless XRenderEngine is set, then one COUNTER column
                                // per Y column; two Y columns give an array of three.
                                rri.TheReportItem.TableColumns = new TableColumn[1 + chart.yColumns.Count];
                                rri.TheReportItem.TableColumns[0] = new TableColumn
                                {
                                    ColumnID = chart.XColumn,
                                    RenderEngine = chart.XRenderEngine ?? "DATE_DATE"
                                };
                                for (int chartYIndex = 0; chartYIndex < chart.yColumns.Count; chartYIndex++)
                                {
                                    rri.TheReportItem.TableColumns[1 + chartYIndex] = new TableColumn
                                    {
                                        ColumnID = chart.yColumns[chartYIndex],
                                        RenderEngine = "COUNTER"
                                    };
                                }
                                rri.TheReportItem.ChartXColumn = chart.XColumn;
                                rri.TheReportSettings.ChartType = chart.RenderInfo;
                                rri.TheReportSettings.ChartYVals = chart.yColumns;
                                rri.TheReportSettings.ChartColorOverride = chart.ColorIndexStart;
                                rri.TheReportSettings.AllowPointColors = chart.AllowPointColors;

                                rri.RenderObjects();

                                // An empty chart URL after rendering means nothing was drawn, so a
                                // no-data box replaces the chart.
                                if (rri.ChartUrl.IsNullOrEmpty())
                                {
                                    txtBody.AppendLine("<table class=\"NoItemsTableOverview\"><tr><td class=\"NoItems\">" + GlobalStrings.ReportItem_NoData + "</td></tr></table>");
                                }
                                else
                                {
                                    txtBody.Append(string.Format("<div class=\"OverviewReportChart\">{0}</div>", rri.GetChartHtmlCode(rri.Renderer.DeliveryFormat)));
                                }
                            }
                            else if (table != null)
                            {
                                rri.TheReportItem.TableColumns = new TableColumn[table.Columns.Count];
                                rri.TheReportItem.ShowRank = table.ShowRank;
                                for (int col = 0; col < table.Columns.Count; col++)
                                {
                                    rri.TheReportItem.TableColumns[col] = new TableColumn();
                                    rri.TheReportItem.TableColumns[col].ColumnID = table.Columns[col].ColumnName;
                                    if (table.Columns[col].Header.HasValueTrimmed())
                                    {
                                        rri.TheReportItem.TableColumns[col].HeaderResourceID = table.Columns[col].Header;
                                    }
                                    rri.TheReportItem.TableColumns[col].RenderEngine = table.Columns[col].RenderEngine;
                                }

                                // Hide the default footers
                                rri.TheReportSettings.HideFooters = true;

                                // Need headers so that the query is executed
                                rri.TheReportSettings.HideHeaders = false; 
                                rri.RenderObjects();
                                // Checked after RenderObjects, so an empty result shows the
                                // no-data box instead of an empty table.
                                if (rri.ResultData.Rows.Count == 0)
                                {
                                    txtBody.AppendLine("<table class=\"NoItemsTableOverview\"><tr><td class=\"NoItems\">" + GlobalStrings.ReportItem_NoData + "</td></tr></table>");
                                }
                                else
                                {
                                    txtBody.AppendLine("<div class=\"Report\"><table class='ReportTable'>" + rri.TableHtml + "</table></div>");
                                }
                            }
                        }
                        catch (Exception)
                        {
                            // A failure in one cell puts a connection message in that cell only;
                            // the grid and the other cells still render.
                            txtBody.AppendLine("<table width=100%><tr><td class=\"NoItems\">" + Strings.Admin.Popups.frmPopupIISSiteList.UnableToConnectRemoteServer + "</td></tr></table>");
                        }

                        txtBody.AppendLine("</td>");
                        // Closing the row once it reaches 2 keeps at most two columns per row.
                        colCount += item.ColSpan;
                        if (colCount >= 2)
                        {
                            txtBody.AppendLine("</tr>");
                            colCount = 0;
                        }
                    }
                }
                // Closes a row left half full by a final single-span item.
                if (colCount > 0)
                {
                    txtBody.AppendLine("</tr>");
                }
                txtBody.AppendLine("</table>");
            }
            
            // Output the report
            txtRenderedReport.EnableViewState = false;
            // View state is switched off for the literal just above, so this HTML is not stored in
            // the page's view state.
            txtRenderedReport.Text = txtBody.ToString();
        }
        #endregion
    }
}
