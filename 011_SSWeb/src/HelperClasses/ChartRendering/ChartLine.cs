using System;
using System.Data;
using System.Drawing;
using System.Web.UI.WebControls;
using Nevron.GraphicsCore;
using Nevron.NChart;

namespace SSWeb.HelperClasses.ChartRendering
{
    /// <summary>
    /// Class to render a chart of type line
    /// </summary>
    public class ChartLine : ChartBase
    {
        /// <summary>
        /// Random method for generating seeds
        /// </summary>
        private Random r = new();

        /// <summary>
        /// Default constructor
        /// </summary>
        /// <param name="is3D">True for 3D charts</param>
        public ChartLine(bool is3D)
            : base(is3D)
        {
        }

        /// <summary>
        /// Initialize the chart with all necessary defaults
        /// </summary>
        public override void SetupChartObject()
        {
            // The base setup runs first, and only the light scheme is replaced afterwards.
            base.SetupChartObject();
            var chart = chartControl.Charts.GetAt(0);
            chart.LightModel.SetPredefinedScheme(LightScheme.NightHawk);
        }

        /// <summary>
        /// Fill the chart with data values
        /// </summary>
        /// <param name="dt">The data to use</param>
        /// <param name="xColumn">The X axis column (name)</param>
        /// <param name="yColumns">The list of columns (names) to use as y values</param>
        /// <param name="yColumnNames">The names to use in the legend for each of the y columns, sometimes required due to duplicate column names</param>
        public override void FillChart(DataTable dt, string xColumn, string[] yColumns, string[] yColumnNames)
        {
            var chart = chartControl.Charts.GetAt(0);
            var chartXAxis = chart.Axis(StandardAxis.PrimaryX);
            // These axis settings repeat what the base setup does, so the line fill still works if
            // it is called without that setup.
            chartXAxis.DimensionScale.AutoLabels = false;
            chartXAxis.SetPredefinedTextLayout(PredefinedTextLayout.Horizontal);

            // Give us a little more depth
            chart.Depth = 7;

            var count = 0;
            for (var i = 0; i < yColumns.Length; i++)
            {
                var yColumn = yColumns[i];
                var series = (NLineSeries)chart.Series.Add(SeriesType.Line);
                if (i < yColumnNames.Length)
                    series.Name = yColumnNames[i];
                else
                    series.Name = yColumn;
                series.DataLabels.Mode = DataLabelsMode.None;
                series.LineStyle = LineSeriesStyle.Tape;

                // Series after the first overlap in the same depth slot instead of each taking
                // their own.
                if (count > 0)
                    series.MultiLineMode = MultiLineMode.Overlapped;

                // Borders are drawn in 2D and in the plain "P" perspective; the other 3D views
                // show only the tape fill.
                if (!Is3D || Perspective3D == "P")
                {
                    // SeriesColors is indexed by series number, so there must be at least as many
                    // colors as there are y columns.
                    series.LineBorder.Color = SeriesColors[count];
                    series.LineBorder.Width = 2;
                }

                series.DepthPercent = 45;
                series.LineFillEffect.SetSolidColor(SeriesColors[count]);

                var rowCount = 0;

                var rowMod = 1; // Determines how often we show labels
                var labelCts = 5; // Basically, don't show more than this number of date labels
                if (chartControl.Width.Value < 350)
                    labelCts = 3;
                if (dt.Rows.Count >= labelCts && LabelMode == LabelModes.Date)
                    rowMod = dt.Rows.Count / labelCts + 1;
                foreach (DataRow nextRow in dt.Rows)
                {
                    rowCount++;
                    // The cap of 10 points applies to every mode except Date, the same as in the
                    // bar chart.
                    if (rowCount > 10 && LabelMode != LabelModes.Date)
                        break; // Limit bars in bar graphs to 10 (graphs still draw properly, it's just that it would look real funny)

                    series.Add(Convert.ToDouble(nextRow[yColumn]));
                    if ((rowCount - 1) % rowMod == 0)
                        chartXAxis.Labels.Add(GetAxisLabel(nextRow, xColumn, rowCount));
                    else
                        chartXAxis.Labels.Add("");
                }

                // Special case to try and get just one value to show up so the chart isn't entirely blank
                // We add a marker on top of the line to help see it - this is done for any single value line
                if (rowCount <= 1)
                {
                    series.Markers.FillEffect.SetSolidColor(SeriesColors[count]);
                    series.Markers.Style = PointStyle.Sphere;
                    series.Markers.Visible = true;
                    series.Markers.Border.Color = Color.Black;
                    series.Markers.Depth = 5;
                    series.Markers.Width = 3;
                    series.Markers.Height = 3;
                }

                count++;
            }
        }

        /// <summary>
        /// Render the chart to a temporary image file in the ~/Temp/ directory
        /// </summary>
        /// <param name="type">The image type to render to</param>
        /// <returns>The filename of the newly written file</returns>
        public override string RenderToTempFolder(RenderType type)
        {
            return base.RenderToTempFolder(type);
        }
    }
}
