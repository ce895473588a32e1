using System;
using System.Collections;
using System.Data;
using System.Drawing;
using Nevron.GraphicsCore;
using Nevron.NChart;
using Nevron.NChartServer;
using Nevron.Standard;
using EvbeDex.Common;
using EvbeDex.Common.Graphics;
using EvbeDex.Web;
using SSWeb.HelperClasses.TableRendering;
using Unit = System.Web.UI.WebControls.Unit;
using UnitType = System.Web.UI.WebControls.UnitType;

namespace SSWeb.HelperClasses.ChartRendering
{
    /// <summary>
    /// Class to render and maintain a chart to be rendered in a chart.
    /// </summary>
    public partial class ChartBase
    {
        /// <summary>
        /// Label modes that may be used
        /// </summary>
        public enum LabelModes
        {
            /// <summary>
            /// Labels on the X axis will be the series index (e.g. 1, 2, 3, ...)
            /// </summary>
            Index = 0,

            /// <summary>
            /// Labels on the X axis will be the specified column value
            /// </summary>
            Value = 1,

            /// <summary>
            /// Labels on the X axis will be the specified column value - and all other points are formatted according to the date format
            /// </summary>
            Date = 2,

            /// <summary>
            /// Labels on the X axis will be the day of week
            /// </summary>
            DayOfWeek = 3,

            /// <summary>
            /// Labels on the X axis will be response codes (e.g. 200, 400, 404, 500) and are looked up in the global resource files
            ///                 e.g. @ResultCode_200
            /// </summary>
            ResponseCodes = 4
        }

        #region Members

        /// <summary>
        /// The underlying control that is used for chart rendering
        /// </summary>
        protected NChartServerControl chartControl;

        /// <summary>
        /// The dimensions of the rendered chart
        /// </summary>
        public Size ChartDimensions;

        /// <summary>
        /// The colors for each series in the chart
        /// </summary>
        public Color[] SeriesColors;

        /// <summary>
        /// Random method for generating seeds
        /// </summary>
        private Random r;

        /// <summary>
        /// The 3D perspective that should be used in the chart (only applicable if Is3D is true)
        /// </summary>
        public string Perspective3D;

        /// <summary>
        /// True if the chart should be rendered in 3D
        /// </summary>
        public bool Is3D;

        /// <summary>
        /// The mode that the label should take (affects value of parameter of GetAxisLabel)
        /// </summary>
        public LabelModes LabelMode;

        /// <summary>
        /// If there is a specific format string for the label
        /// </summary>
        public string LabelFormatString;

        /// <summary>
        /// The names of the days of the week
        /// </summary>
        private string[] DaysOfWeek;

        #endregion

        #region External Methods

        /// <summary>
        /// Dispose the chart control
        /// </summary>
        public virtual void CleanUp()
        {
            // Only the chart control is disposed here; files already written to the Temp folder
            // are left in place for the caller to serve or remove.
            chartControl.Dispose();
        }

        /// <summary>
        /// Initialize the chart with all necessary defaults
        /// </summary>
        public virtual void SetupChartObject()
        {
            // When no colors were supplied, four random colors are picked so every series still
            // has one. FillChart indexes SeriesColors by series number, so more than four y
            // columns would run past this fallback array.
            if (SeriesColors.Length == 0)
                SeriesColors = new[]
                {
                    Color.FromArgb(r.Next(255), r.Next(255), r.Next(255)), Color.FromArgb(r.Next(255), r.Next(255), r.Next(255)),
                    Color.FromArgb(r.Next(255), r.Next(255), r.Next(255)), Color.FromArgb(r.Next(255), r.Next(255), r.Next(255))
                };

            // The render device is set again further down once the projection is known; this first
            // value only covers the steps in between.
            chartControl.Settings.RenderDevice = RenderDevice.GDI;
            chartControl.Background.FillEffect.SetSolidColor(Color.FromArgb(255, 255, 255));
            chartControl.Font.Bold = false;
            chartControl.Font.Italic = false;
            chartControl.Font.Name = "Arial";
            chartControl.Font.Size = new(new Unit(9, UnitType.Pixel));
            chartControl.Font.Underline = false;
            chartControl.Font.Strikeout = false;

            // The control's pixel size comes from ChartDimensions, so ChartDimensions has to be
            // set before this method runs.
            chartControl.Width = new((double)ChartDimensions.Width, UnitType.Pixel);
            chartControl.Height = new((double)ChartDimensions.Height, UnitType.Pixel);

            var nStandardFrame = new NStandardFrame();
            nStandardFrame.Border.Width = 0;
            nStandardFrame.OuterStyle = FrameBevelStyle.None;
            nStandardFrame.InnerStyle = FrameBevelStyle.None;
            chartControl.Background.StandardFrame = nStandardFrame;

            chartControl.Settings.EnableAntialiasing = true;
            // Legend 0 and chart 0 are assumed to exist on the control; nothing here creates them.
            chartControl.Legends[0].Backplane.Shadow.Type = ShadowType.None;
            chartControl.Legends[0].Data.HorizontalLinesProps.Width = 0;

            var chart = chartControl.Charts.GetAt(0);

            chart.LightModel.EnableLighting = true;
            chart.Wall(ChartWallType.Back).Width = 0;
            chart.Wall(ChartWallType.Floor).Width = 0;

            chart.LightModel.SetPredefinedScheme(LightScheme.BoldBright);

            chart.Axis(StandardAxis.PrimaryZ).Visible = false;
            // Narrow charts of 300 pixels or less get at most 4 Y ticks so the labels do not
            // crowd; wider charts allow 7.
            if (ChartDimensions.Width <= 300)
                chart.Axis(StandardAxis.PrimaryY).NumericScale.MaxTickCount = 4;
            else
                chart.Axis(StandardAxis.PrimaryY).NumericScale.MaxTickCount = 7;

            chart.Axis(StandardAxis.PrimaryX).SetMajorShowAtWall(ChartWallType.Left, true);
            // Existing series are cleared so that FillChart always starts from an empty chart,
            // even when this object is set up a second time.
            chart.Series.Clear();
            chart.Axis(StandardAxis.PrimaryX).Text.Font = new("Arial", 8f, GraphicsUnit.Point);
            chart.Axis(StandardAxis.PrimaryY).Text.Font = new("Arial", 8f, GraphicsUnit.Point);
            chartControl.Legends.GetAt(0).Data.TextProps.Font = new("Arial", 8f, GraphicsUnit.Point);
            chartControl.Legends.GetAt(0).Header.TextProps.Font = new("Arial", 8f, GraphicsUnit.Point);
            chartControl.Legends.GetAt(0).Backplane.FillEffect.SetTransparencyPercent(0.0f);

            // Perspective3D is only read when Is3D is true. An unknown or null code falls back to
            // PerspectiveRotated, the same as "PR".
            if (Is3D)
                switch (Perspective3D)
                {
                    case "P":
                        chart.View.SetPredefinedProjection(PredefinedProjection.Perspective);
                        break;
                    case "PR":
                        chart.View.SetPredefinedProjection(PredefinedProjection.PerspectiveRotated);
                        break;
                    case "PT":
                        chart.View.SetPredefinedProjection(PredefinedProjection.PerspectiveTilted);
                        break;
                    case "PHL":
                        chart.View.SetPredefinedProjection(PredefinedProjection.PerspectiveHalfLeft);
                        break;
                    default:
                        chart.View.SetPredefinedProjection(PredefinedProjection.PerspectiveRotated);
                        break;
                }
            else
                chart.View.SetPredefinedProjection(PredefinedProjection.Orthogonal);

            double nWidth = ChartDimensions.Width;
            double nHeight = ChartDimensions.Height;

            // The margins are given as percentages of the chart size, so a fixed pixel allowance
            // shrinks in percentage terms as the chart grows. For example, at 600x300 the
            // perspective branch gives X = 100*50/600 ≈ 8.3% and Y = 40*50/300 ≈ 6.7%, which
            // leaves a width of 100 - 16.7 = 83.3% and a height of 86.7%.
            if (chart.View.Projection == ProjectionType.Perspective)
            {
                // Perspective projections are drawn with GDI and with a smaller allowance of
                // 100x40 pixels.
                chartControl.Settings.RenderDevice = RenderDevice.GDI;
                var desktopWidthOffset = 100;
                var desktopHeightOffset = 40;

                var nOffsetX = desktopWidthOffset * 50 / nWidth;
                var nOffsetY = desktopHeightOffset * 50 / nHeight;
                chart.Margins = new((float)nOffsetX, (float)nOffsetY, 100 - ((float)nOffsetX * 2), 100 - ((float)nOffsetY * 2));
            }
            else
            {
                // Orthogonal charts are drawn with OpenGL and keep a larger allowance of 120x50
                // pixels for the axes. A chart narrower than 120 pixels would get a negative width
                // margin.
                chartControl.Settings.RenderDevice = RenderDevice.OpenGL;
                var desktopWidthOffset = 120;
                var desktopHeightOffset = 50;

                var nOffsetX = desktopWidthOffset * 50 / nWidth;
                var nOffsetY = desktopHeightOffset * 50 / nHeight;
                chart.Margins = new((float)nOffsetX, (float)nOffsetY, 100 - ((float)nOffsetX * 2), 100 - ((float)nOffsetY * 2));
            }

            // The margins bound the plot area together with its axes, so the axis labels fall
            // inside the space reserved above.
            chart.MarginMode = MarginMode.DimensionScalesAndAxes;

            var xAxis = chart.Axis(StandardAxis.PrimaryX);
            // Tell the axis to use our labels, not the ones it wants to put in
            xAxis.DimensionScale.AutoLabels = false;
            xAxis.SetPredefinedTextLayout(PredefinedTextLayout.Horizontal);
        }

        /// <summary>
        /// Set the labeling mode to use in the legend on the X axis
        /// </summary>
        /// <param name="labelMode">The mode that should be used</param>
        /// <param name="formatString">The format string for the label, if appropriate</param>
        public virtual void SetLabelMode(LabelModes labelMode, string formatString)
        {
            // Only the mode and format are stored here. They take effect on the next GetAxisLabel
            // call, so this has to run before FillChart.
            LabelMode = labelMode;
            LabelFormatString = formatString;
        }

        /// <summary>
        /// Fill the chart with data values
        /// </summary>
        /// <param name="dt">The data to use</param>
        /// <param name="xColumn">The X axis column (name)</param>
        /// <param name="yColumns">The list of columns (names) to use as y values</param>
        /// <param name="yColumnNames">The names to use in the legend for each of the y columns, sometimes required due to duplicate column names</param>
        public virtual void FillChart(DataTable dt, string xColumn, string[] yColumns, string[] yColumnNames)
        {
            var chart = chartControl.Charts.GetAt(0);
            var chartXAxis = chart.Axis(StandardAxis.PrimaryX);

            // The series number picks the color, so one entry in SeriesColors is needed for each y
            // column.
            var count = 0;

            // Give us a little more depth
            if (yColumns.Length == 1)
                chart.Depth = 7;

            for (var i = 0; i < yColumns.Length; i++)
            {
                var yColumn = yColumns[i];
                var series = (NBarSeries)chart.Series.Add(SeriesType.Bar);
                // yColumnNames may be shorter than yColumns; any series without a name falls back
                // to its column name.
                if (i < yColumnNames.Length)
                    series.Name = yColumnNames[i];
                else
                    series.Name = yColumn;
                series.DataLabels.Mode = DataLabelsMode.None;
                var color = SeriesColors[count];
                if (!Is3D)
                {
                    // In 2D, every series after the first is clustered next to the ones before it
                    // instead of being drawn over them.
                    if (count > 0)
                        series.MultiBarMode = MultiBarMode.Clustered;
                    series.BarBorder.Color = Color.Black;
                    series.BarBorder.Width = 1;
                }

                series.BarFillEffect.SetGradient(GradientStyle.DiagonalUp, GradientVariant.Variant1, color, Color.White);

                var rowCount = 0;
                // With date labels only every rowMod-th row is labelled, which keeps about
                // labelCts labels in all. For example, 30 rows on a wide chart give 30/5+1 = 7, so
                // rows 1, 8, 15, 22 and 29 are labelled.
                var rowMod = 1;  // Determines how often we show labels
                var labelCts = 5;  // Basically, don't show more than this number of date labels
                if (chartControl.Width.Value < 350)
                    labelCts = 3;
                if (dt.Rows.Count >= labelCts && LabelMode == LabelModes.Date)
                    rowMod = dt.Rows.Count / labelCts + 1;
                foreach (DataRow nextRow in dt.Rows)
                {
                    rowCount++;
                    // Only date charts show every row; all other modes stop after 10 rows, and the
                    // rows beyond that are dropped with no total added.
                    if (rowCount > 10 && LabelMode != LabelModes.Date)
                        break;  // Limit bars in bar graphs to 10

                    // Add data point
                    series.Add(Convert.ToDouble(nextRow[yColumn]));

                    // Add label
                    if ((rowCount - 1) % rowMod == 0)
                        chartXAxis.Labels.Add(GetAxisLabel(nextRow, xColumn, rowCount));
                    else
                        chartXAxis.Labels.Add("");
                }

                count++;
            }
        }

        /// <summary>
        /// Set up the day of week name array
        /// </summary>
        private void SetDaysOfWeek()
        {
            // The names are built only once per instance, using whatever LabelFormatString is set
            // on the first call; changing the format later does not rebuild them.
            if (DaysOfWeek == null)
            {
                DaysOfWeek = new string[7];
                for (var i = 0; i < 7; i++)
                    DaysOfWeek[i] = new DateTime(2005, 6, 26).AddDays(i).ToString(LabelFormatString);
            }
        }

        /// <summary>
        /// Given a row of data, a column name, and a label mode, returns a string to use in the axis label.
        /// </summary>
        /// <param name="row">The data row</param>
        /// <param name="xColumn">The name of the column</param>
        /// <param name="rowCounter">The current count, typically how many iterations of a data row loop have occurred</param>
        /// <returns>A string to use in the axis label</returns>
        public string GetAxisLabel(DataRow row, string xColumn, int rowCounter)
        {
            // The day names are prepared on every call no matter which mode is active, so
            // LabelFormatString is applied to dates here even when it is not a day format.
            SetDaysOfWeek();
            switch (LabelMode)
            {
                case LabelModes.ResponseCodes:
                    // An empty column name falls back to the row number, as in Index mode.
                    if (xColumn == "")
                        return rowCounter.ToString();
                    return ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent($"@ResultCode_{row[xColumn]}");
                case LabelModes.Date:
                    // The column must hold a boxed long containing a Windows file time; any other
                    // type makes the cast throw.
                    return DateTime.FromFileTimeUtc((long)row[xColumn]).ToString(LabelFormatString);
                case LabelModes.DayOfWeek:
                    // rowCounter is 1-based and maps straight to Sunday through Saturday, so a row
                    // counter above 7 throws.
                    return DaysOfWeek[rowCounter - 1];
                case LabelModes.Index:
                    return rowCounter.ToString();
                case LabelModes.Value:
                    if (xColumn == "")
                        return rowCounter.ToString();
                    var value = row[xColumn].ToString();
                    string newVal;
                    // The italic tags are stripped only when special text was detected; otherwise
                    // the value is returned as it was copied.
                    if (ColumnBase.CopyValueAndCheckForSpecialText(value, out newVal))
                        newVal = newVal.Replace("<i>", "").Replace("</i>", "");  // Shouldn't ever have this happen since the italic tag shouldn't be used in the chart
                    return newVal;
            }

            return "";
        }

        /// <summary>
        /// Render the chart to a temporary image file in the ~/Temp/ directory
        /// </summary>
        /// <param name="type">The image type to render to</param>
        /// <returns>The filename of the newly written file</returns>
        public virtual string RenderToTempFolder(RenderType type)
        {
            // We need a random filename to store the temp image.
            var filename = GetRenderFilename(type);
            // The file is written under the application's physical Temp folder, and only the bare
            // file name is returned to the caller.
            var fullFilename = WebPath.PhysicalAppPath + "Temp\\" + filename;
            switch (type)
            {
                case RenderType.Gif:
                    // The quality argument of 90 is passed for every image format, even though
                    // only JPEG makes use of it.
                    chartControl.ImageExport.SaveToImageFile(fullFilename, ChartDimensions,
                        System.Drawing.Imaging.PixelFormat.Format24bppRgb, System.Drawing.Imaging.ImageFormat.Gif, 90, false);
                    break;
                case RenderType.Jpeg:
                    chartControl.ImageExport.SaveToImageFile(fullFilename, ChartDimensions,
                        System.Drawing.Imaging.PixelFormat.Format24bppRgb, System.Drawing.Imaging.ImageFormat.Jpeg, 90, false);
                    break;
                case RenderType.Png:
                    chartControl.ImageExport.SaveToImageFile(fullFilename, ChartDimensions,
                        System.Drawing.Imaging.PixelFormat.Format24bppRgb, System.Drawing.Imaging.ImageFormat.Png, 90, false);
                    break;
                case RenderType.Svg:
                    // SVG export switches to GDI and forces every chart to orthogonal, so 3D
                    // perspective is lost in SVG output. This changes the control's state for any
                    // later render.
                    chartControl.Settings.RenderDevice = RenderDevice.GDI;
                    foreach (NChart chart1 in chartControl.Charts)
                    {
                        var chart2 = chart1;
                        chart2.View.SetPredefinedProjection(PredefinedProjection.Orthogonal);
                    }

                    var nsvgRenderSettings = new NSVGRenderSettings();
                    nsvgRenderSettings.EmbedImagesInSVG = true;
                    nsvgRenderSettings.EmbeddedImageDescription = new NJPEGDescription();
                    nsvgRenderSettings.EnableInteractivity = true;
                    nsvgRenderSettings.Attributes = new Hashtable();
                    nsvgRenderSettings.Attributes["enableZoomAndPanControls"] = "false";
                    nsvgRenderSettings.Attributes["preserveAspectRatio"] = "xMidYMid meet";
                    // The third argument asks for compressed output, which matches the .svgz
                    // extension from GetRenderFilename.
                    chartControl.ImageExport.SaveToSVGFile(fullFilename, ChartDimensions, true, nsvgRenderSettings);
                    break;
            }

            return filename;
        }

        /// <summary>
        /// Get a filename with the correct extension for the rendering type
        /// </summary>
        /// <param name="type">The desired render type</param>
        /// <returns>The random filename, including the proper extension</returns>
        protected string GetRenderFilename(RenderType type)
        {
            // The "N" format gives 32 hex digits with no dashes, so the file name is unique and
            // has no characters that need escaping in a path or URL.
            var basename = Guid.NewGuid().ToString("N");
            switch (type)
            {
                case RenderType.Gif:
                    return basename + ".gif";
                case RenderType.Jpeg:
                    return basename + ".jpg";
                case RenderType.Png:
                    return basename + ".png";
                case RenderType.Svg:
                    return basename + ".svgz";
                default:
                    return basename + ".jpg";  // Default to jpg, this will never happen
            }
        }

        #endregion
    }
}
