using SSWeb.HelperClasses.Files;
using SSWeb.HelperClasses.TableRendering;

namespace SSWeb.HelperClasses.Reports
{
    /// <summary>
    /// Implementation of the ReportRenderingObjectsBase class for rendering a report item coming from the a remote web server
    /// </summary>
    public class ServerReportRenderItem : ReportRenderItemBase
    {
        /// <summary>
        /// Built once in the constructor with a back reference to this item, then reused for every
        /// chart and table render.
        /// </summary>
        private readonly ColumnRendererBuildArgs _args;
        /// <summary>
        /// The report renderer that will use this object
        /// </summary>
        public readonly ServerReportRenderer Renderer;
        /// <summary>
        /// The server identifier this report is intended for
        /// </summary>
        public readonly int ServerId;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="renderer">The report renderer that will be using this object</param>
        /// <param name="reportSettings">The report settings object describing the report to render</param>
        public ServerReportRenderItem(ServerReportRenderer renderer, ReportSettings reportSettings)
        {
            Renderer = renderer;

            TheReportSettings = reportSettings;
            ServerId = reportSettings.ServerId;

            // An empty ReportItemId leaves TheReportItem unset, and later title lookups that go
            // through TheReportItem would then fail.
            if (TheReportSettings.ReportItemId != "")
                TheReportItem = ConfigFileLoader.ReportConfig.GetReportItem(TheReportSettings.ReportItemId);

             _args = new ColumnRendererBuildArgs {rri = this};
        }

        /// <summary>
        /// Render data from the QueryDataReturn read in from the remote web server into a graphical Chart and HTML Table 
        /// and put the output strings in associated public members of this rri
        /// </summary>
        public void RenderObjects()
        {
            TableHtml = "";
            ChartUrl = "";

            // A null result set and a set with zero rows are both treated as empty; in either case
            // TableHtml and ChartUrl stay empty.
            IsResultSetEmpty = ResultData == null || !(ResultData.Rows.Count > 0);
            if (IsResultSetEmpty) 
                return;

            // The chart is generated before the table, and both write their output to members of
            // this item.
            GenerateChart(_args, Renderer, StandardColors);
            GenerateTableInternal(_args, Renderer);
        }
    }

}
