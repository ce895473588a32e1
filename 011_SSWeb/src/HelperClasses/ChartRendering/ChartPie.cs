using System;
using System.Data;
using System.Drawing;
using System.Web.UI.WebControls;
using Nevron.GraphicsCore;
using Nevron.NChart;
using Nevron.Standard;
using EvbeDex.Common;
using EvbeDex.Common.Utilities.Text;
using EvbeDex.Common.Graphics;

namespace SSWeb.HelperClasses.ChartRendering
{
    /// <summary>
    /// Class to render a chart of type pie
    /// </summary>
    public class ChartPie : ChartBase
    {
        /// <summary>
        /// Random method for generating seeds
        /// </summary>
        private Random r = new();

        /// <summary>
        /// Default constructor
        /// </summary>
        /// <param name="is3D">True for 3D charts</param>
        public ChartPie(bool is3D)
            : base(is3D)
        {
        }

        /// <summary>
        /// Initialize the chart with all necessary defaults
        /// </summary>
        public override void SetupChartObject()
        {
            base.SetupChartObject();
            // Jittering is an anti-aliasing pass; 3 steps give a smoother pie edge at the cost of
            // extra render time.
            chartControl.Settings.EnableJittering = true;
            chartControl.Settings.JitteringSteps = 3;

            var chart = chartControl.Charts.GetAt(0);
            chart.Width = 60;
            chart.Depth = 20;
            chart.LightModel.EnableLighting = true;
            if (Is3D)
            {
                chart.View.SetPredefinedProjection(PredefinedProjection.PerspectiveElevated);
                // A 3D pie always uses OpenGL and the elevated view, which replaces the projection
                // and render device chosen in the base setup.
                chartControl.Settings.RenderDevice = RenderDevice.OpenGL;
                chart.LightModel.SetPredefinedScheme(LightScheme.Metallic);
            }
            else
            {
                chart.View.SetPredefinedProjection(PredefinedProjection.Orthogonal);
                chart.LightModel.SetPredefinedScheme(LightScheme.BoldBright);
            }

            chartControl.Legends.GetAt(0).Data.TextProps.Font = new("Arial", 8f, GraphicsUnit.Point);
            chartControl.Legends.GetAt(0).Header.TextProps.Font = new("Arial", 8f, GraphicsUnit.Point);
            chartControl.Legends.GetAt(0).Backplane.FillEffect.SetTransparencyPercent(50);

            double nWidth = ChartDimensions.Width;
            double nHeight = ChartDimensions.Height;

            double nOffsetX, nOffsetY;
            nOffsetY = 50;
            // nMarginX is worked out but not used: the left margin and the width are fixed at 12%
            // and 58%, which leaves the right side free for the legend.
            nOffsetX = nWidth - (nHeight - 30);
            // This centers the chart better so that the multiple r2 results boxes
            // appear to the side of the pie rather than near the title.
            var nMarginX = nOffsetX * 50 / nWidth;
            // For example, a chart 300 pixels high gets Y = 50*50/300 ≈ 8.3% top margin and 100 -
            // 16.7 = 83.3% height.
            var nMarginY = nOffsetY * 50 / nHeight;
            chart.Margins = new(12, (float)nMarginY, 58, 100 - ((float)nMarginY * 2));
            chartControl.Legends.GetAt(0).VertAlign = VertAlign.Center;
            chartControl.Settings.EnableJittering = true;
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
            var count = 0; // For storing the pie data

            for (var i = 0; i < yColumns.Length; i++)
            {
                var yColumn = yColumns[i];
                var series = (NPieSeries)chart.Series.Add(SeriesType.Pie);
                if (i < yColumnNames.Length)
                    series.Name = yColumnNames[i];
                else
                    series.Name = yColumn;
                series.PieEdgePercent = 20;

                if (Is3D)
                    series.PieStyle = PieStyle.Layered;

                series.LabelMode = PieLabelMode.PointerLabel;
                series.DataLabels.ArrowLength = 4;
                series.DataLabels.ArrowPointerLength = 2;
                // The "<label>" placeholder shows the slice label passed to AddPie in both the
                // pointer labels and the legend.
                series.DataLabels.Format = "<label>";
                series.DataLabels.Mode = DataLabelsMode.None;
                series.Appearance.FillMode = AppearanceFillMode.Individual;
                series.Legend.Mode = SeriesLegendMode.DataPoints;
                series.Legend.Format = "<label>";
                // The legend header shows the name of the first series.
                if (count == 0)
                    chartControl.Legends.GetAt(0).Header.Text = series.Name;

                var rowCount = 0; // The current row number
                var others = 0d; // The sum of all "other" slices
                var othersAdded = false; // Whether we're added a slice for "others"
                foreach (DataRow nextRow in dt.Rows)
                {
                    rowCount++;
                    // Past 10 rows, values are folded into one "Others" slice, except in Date and
                    // DayOfWeek modes, which keep every row. In DayOfWeek mode more than 7 rows
                    // throws inside GetAxisLabel.
                    if (rowCount > 10 && LabelMode != LabelModes.Date && LabelMode != LabelModes.DayOfWeek)
                    {
                        // Too many labels to fit here, we'll combine the rest
                        others += Convert.ToDouble(nextRow[yColumn]);
                        othersAdded = true;
                        continue;
                    }

                    var label = GetAxisLabel(nextRow, xColumn, rowCount);
                    var labelCts = 11; // Maximum characters allowed to show
                    // A 2D chart wider than 400 pixels gets 18 characters, a 3D chart 22, and
                    // anything narrower 11.
                    if (ChartDimensions.Width > 400)
                    {
                        // Allow more characters for larger charts (Result Codes)
                        labelCts = 22;
                        if (!Is3D)
                            labelCts -= 4; // Shift length for 2D charts
                    }

                    // Trim labels so they don't scroll off chart
                    var newLabel = TextHelper.SizeDownString(label, labelCts);
                    // The ellipsis is added only when trimming removed at least two characters, so
                    // a label that loses a single character gets none.
                    if (newLabel.Length + 1 < label.Length)
                        label = newLabel + "...";

                    // Pick a color and create 2D gradient for 3D chart
                    // based on the next series color
                    var color = SeriesColors[(rowCount - 1) % SeriesColors.Length];
                    var color2 = ColorHSL.AdjustHSL(color, 0, -60, 40);
                    var pieOffset = 4; // Individual pie offset
                    // The slice offset depends on the total row count: 0 for up to 2 rows, 2 for
                    // up to 5 rows, and 4 above that.
                    if (dt.Rows.Count <= 2)
                        pieOffset = 0; // Don't want pies too close
                    else if (dt.Rows.Count <= 5)
                        pieOffset = 2;
                    
                    var pieEffect = new NFillEffect(color);
                    // Marge pie2D and pie3D color effect
                    pieEffect.SetGradient(GradientStyle.DiagonalDown, GradientVariant.Variant1, color, color2);

                    // Add the pie slice
                    series.AddPie(Convert.ToDouble(nextRow[yColumn]), pieOffset, label, pieEffect, new());
                }

                // Show "others" if necessary
                if (othersAdded)
                    series.AddPie(others, 0, "Others", new(Color.FromArgb(40, 0, 50, 0)),
                        new(1, Color.FromArgb(40, 0, 50, 0)));

                // With a single slice, the label is always shown so the pie is not left without a
                // label.
                if (rowCount == 1)
                    series.LabelMode = PieLabelMode.Always;

                count++;
                // Only the first y column is ever drawn; any further columns are ignored.
                break;  // Never do more than 1 pie series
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
