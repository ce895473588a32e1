/*
 * Turns one report item's query results into output text and images. A derived renderer first
 * loads ResultData and FooterData through LoadReportResults, then calls GenerateTableInternal and
 * GenerateChart; both build columns through ColumnRenderer and pass each column the "other" footer
 * value before rendering. The table comes out as HTML for web and HTML email, comma- or
 * tab-separated text for exports, or a comma-joined list for plain-text email, and is stored in
 * TableHtml. GenerateChart either draws a recolored country or region map through GenerateMap or a
 * HyperChartControl chart, and stores the image file name in ChartUrl for GetChartHtmlCode. Colors
 * load once from an XML file, and parsed map configs are cached in a static dictionary shared by
 * all instances.
 */
using RalveLia;
using EvbeDex.Common.Reporting.Charts;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.V3;
using SSWeb.HelperClasses.Files;
using SSWeb.HelperClasses.TableRendering;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using System.Globalization;
using System.Web.UI.DataVisualization.Charting;
using RalveLia.Config.Remoting.POCO;
using EvbeDex.Common.ExtensionMethods;
using EvbeDex.Web;
using EvbeDex.Common;

namespace SSWeb.HelperClasses.Reports
{
    /// <summary>
    /// Base class for report render items
    /// </summary>
    public class ReportRenderItemBase
    {
        /// <summary>
        /// Cache of parsed map configs keyed by full config path and shared by every instance. A
        /// null result from MapConfigFile.Load is stored too, but GetValueOrDefault then returns
        /// null again, so a config that fails to load is retried on each call.
        /// </summary>
        private static readonly Dictionary<string, MapConfigFile> MapConfigFiles = new Dictionary<string, MapConfigFile>();
        #region Colors
        private static Color[] _standardColors;
        private static Color[] _mapColors;
        private static Color _mapNeutralColor;
        private static Color _mapOceanColor;
        /// <summary>
        /// Set at the end of FillColorArrays even when the ChartTemplate element is missing; in
        /// that case the color arrays stay null and the two single colors keep their default
        /// values.
        /// </summary>
        private static bool _colorsLoaded = false;
        /// <summary>
        /// Each getter calls FillColorArrays before returning, so the first read of any color
        /// property loads the XML. The setters write the backing field directly, which lets
        /// FillColorArrays assign through them without calling itself again.
        /// </summary>
        protected static Color[] StandardColors { get { FillColorArrays(); return _standardColors; } set { _standardColors = value; } }
        private static Color[] MapColors { get { FillColorArrays(); return _mapColors; } set { _mapColors = value; } }
        private static Color MapNeutralColor { get { FillColorArrays(); return _mapNeutralColor; } set { _mapNeutralColor = value; } }
        private static Color MapOceanColor { get { FillColorArrays(); return _mapOceanColor; } set { _mapOceanColor = value; } }
        private static void FillColorArrays()
        {
            if (_colorsLoaded)
                return;

            // XDocument.Load throws if the file can't be read; _colorsLoaded is then still false,
            // so the next color read tries the load again.
            XElement rootElement = XDocument.Load(Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Reports", "ReportColors.xml")).Element("ChartTemplate");
            if (rootElement != null)
            {
                // Every Color element becomes one entry, in document order, through
                // ColorTranslator.FromHtml, which accepts HTML hex and named colors. Elements
                // whose value attribute is empty are skipped.
                StandardColors = rootElement.Elements("Color").Select(c => c.Attribute("value")).Where(p => !string.IsNullOrEmpty(p.Value)).Select(p => p.Value).Select(ColorTranslator.FromHtml).ToArray();
                // Order matters here: GenerateMap gives lower map values lower indexes, so the
                // first MapColor marks the smallest values and the last one the largest.
                MapColors = rootElement.Elements("MapColor").Select(c => c.Attribute("value")).Where(p => !string.IsNullOrEmpty(p.Value)).Select(p => p.Value).Select(ColorTranslator.FromHtml).ToArray();

                // Falls back to blue when the MapColorOcean element or its value attribute is
                // missing.
                MapOceanColor = Color.Blue;
                var xe = rootElement.Element("MapColorOcean");
                if (xe != null)
                {
                    var attribute = xe.Attribute("value");
                    if (attribute != null)
                        MapOceanColor = ColorTranslator.FromHtml(attribute.Value);
                }
                // Falls back to gray when the MapColorNeutral element or its value attribute is
                // missing.
                MapNeutralColor = Color.Gray;
                xe = rootElement.Element("MapColorNeutral");
                if (xe != null)
                {
                    var attribute = xe.Attribute("value");
                    if (attribute != null)
                        MapNeutralColor = ColorTranslator.FromHtml(attribute.Value);
                }
            }
            _colorsLoaded = true;
        }
        #endregion Colors

        /// <summary>
        /// The dataset returned from the reportsprocs
        /// </summary>
        public DataTable ResultData;

        /// <summary>
        /// The report item that contains column information
        /// </summary>
        public ReportItem TheReportItem;

        /// <summary>
        /// General report settings
        /// </summary>
        public ReportSettings TheReportSettings = new ReportSettings();

        /// <summary>
        /// The url to a chart, if one was generated
        /// </summary>
        public string ChartUrl = "";

        /// <summary>
        /// The html code for the table
        /// </summary>
        public string TableHtml = "";

        /// <summary>
        /// The dataset returned for the footers
        /// </summary>
        public DataTable FooterData;

        /// <summary>
        /// Whether or not the result set was empty
        /// </summary>
        public bool IsResultSetEmpty;

        /// <summary>
        /// Whether or not to save the <see cref="ReportRendererBase"/> data in an <see cref="EmailReportScheduleAssignmentLog"/>
        /// </summary>
        public bool SaveToEmailReportLog;

        /// <summary>
        /// Loads the report results for <see cref="ResultData"/> and <see cref="FooterData"/> from a <see cref="QueryDataReturn"/> instance
        /// </summary>
        /// <param name="results"></param>
        public void LoadReportResults(QueryDataReturn results)
        {
            // Replaces both tables outright, so data from an earlier load does not carry over.
            ResultData = results.TableData;
            FooterData = results.FooterData;
        }

        /// <summary>
        /// Generates a country map
        /// </summary>
        private string GenerateMap(string mapID, string yVal, string yValName)
        {
            // Builds a map image for one y column. The config links each region code to a color
            // unique to that region in the source image. The method sums values per region, ranks
            // the regions that have data, buckets them into MapColors, remaps the source colors
            // while scaling the image, draws a legend strip underneath, saves the result as a PNG
            // and returns its file name. It returns null when there is no config or no data.
            var configPath = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Reports", "Maps", mapID + "Config.xml");
            var clrs = MapColors;
            // For bandwidth columns the unit suffix of the column name scales the value to a
            // common unit. For example, 3 in a column ending "mb" becomes 3,000,000, and 3 in a
            // column ending "kb" becomes 3,000.
            var bandwidth = yVal.ContainsInvariant("bandwidth");
            MapConfigFile cmf;
            // The lookup and the insert happen inside the same FullLock scope on the shared
            // dictionary, so concurrent requests see one cache.
            using (MapConfigFiles.FullLock())
            {
                cmf = MapConfigFiles.GetValueOrDefault(configPath);
                if (cmf == null)
                {
                    cmf = MapConfigFile.Load(configPath);
                    MapConfigFiles[configPath] = cmf;
                }
            }

            // When this returns null, GenerateChart stores null in ChartUrl.
            if (cmf == null || ResultData == null)
            {
                return null;
            }

            // One point per region in the config. Each point starts with the neutral color and a
            // value of 0, so regions with no rows are drawn neutral.
            var mapInfo = cmf.SourceColorMap.Select(v => new MapPointInfo() { DestColor = MapNeutralColor, SourceColor = v.Value, PointName = v.Key, PointValue = 0 }).ToList();
            foreach (var row in ResultData.Rows.Cast<DataRow>())
            {
                // Convert.ToInt64 throws on a DBNull cell, so the y column must be filled in every
                // row.
                var value = Convert.ToInt64(row[yVal]);
                if (bandwidth && yVal.EndsWithInvariant("mb"))
                    value *= 1000000;
                if (bandwidth && yVal.EndsWithInvariant("kb"))
                    value *= 1000;
                // A row is added to the first point whose name matches its CountryCode and, if a
                // RegionCode column also exists, to the point matching that code too. Codes with
                // no point in the config are ignored.
                if (ResultData.Columns.Contains("CountryCode"))
                {
                    var mapPoint = mapInfo.FirstOrDefault(p => p.PointName.EqualsInvariant(row["CountryCode"].ToString()));
                    if (mapPoint != null)
                        mapPoint.PointValue += value;
                }
                if (ResultData.Columns.Contains("RegionCode"))
                {
                    var mapPoint = mapInfo.FirstOrDefault(p => p.PointName.EqualsInvariant(row["RegionCode"].ToString()));
                    if (mapPoint != null)
                        mapPoint.PointValue += value;
                }
            }

            // hitPoints is a lazy query over the same point objects. Each later enumeration (the
            // count, the ranking and the legend) sees the DestColor and NumberFormatted values set
            // in the loop below. Points whose total is 0 or negative stay neutral.
            var hitPoints = mapInfo.Where(p => p.PointValue > 0);
            int hitPointsCount = hitPoints.Count();

            int hit = 0;
            long lastValue = 0;
            string nf = "0";
            foreach (var item in hitPoints.OrderBy(p => p.PointValue))
            {
                // Spreads the ranked points evenly over the colors. For example, with 4 colors and
                // 10 points, hits 0 to 2 get index 0, hits 3 and 4 get 1, hits 5 to 7 get 2, and
                // hits 8 and 9 get 3 (9*4/10 = 3.6). Because hit stays below hitPointsCount, the
                // index stays below clrs.Length. At least one MapColor must be configured whenever
                // any region has a value.
                int colorIndex = (int)Math.Floor(((decimal)hit * clrs.Length) / hitPointsCount);
                if (colorIndex >= clrs.Length)
                    colorIndex = clrs.Length - 1;
                item.DestColor = clrs[colorIndex];
                // Formatting reruns only when the value changes. GetValueAsString gets lastValue
                // by reference, and points with equal values reuse the previous nf.
                if (lastValue != item.PointValue)
                {
                    //Any item that has the same value as another will have to use the same units -- minor abberation but avoids extensive formatting logic
                    nf = bandwidth ? item.GetValueAsString(GlobalStrings.Abrev_KiloByte, GlobalStrings.Abrev_MegaByte, GlobalStrings.Abrev_Gigabyte, ref lastValue) : item.GetValueAsString(GlobalStrings.Abrev_Thousands, GlobalStrings.Abrev_Millions, GlobalStrings.Abrev_Billions, ref lastValue);
                }
                item.NumberFormatted = nf;
                hit++;
            }
            // Remap table: the config's neutral and ocean colors are swapped for the configured
            // ones unless the config marks them as transparent. After that, each region's source
            // color is mapped to its DestColor. ToArgb is compared because Color equality also
            // compares named-color state, not just the channel values.
            var clrMap = new List<ColorMap>();
            //Commenting out the following lines produces colored maps instead of greyscale maps with colored hits.
            if (cmf.SourceNeutralColor.ToArgb() != Color.Transparent.ToArgb())
                clrMap.Add(new ColorMap() { OldColor = cmf.SourceNeutralColor, NewColor = MapNeutralColor });
            if (cmf.SourceOceanColor.ToArgb() != Color.Transparent.ToArgb())
                clrMap.Add(new ColorMap() { OldColor = cmf.SourceOceanColor, NewColor = MapOceanColor });
            clrMap.AddRange(mapInfo.Select(item => new ColorMap() { OldColor = item.SourceColor, NewColor = item.DestColor }));

            //Create ImageAttributes for use with the above color map
            using (var attr = new ImageAttributes())
            {
                // Image.FromFile keeps the file open until the image is disposed, so the using
                // block releases it once drawing is finished.
                using (var img = (Bitmap)Image.FromFile(Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Reports", "Maps", cmf.ImageFile)))
                {
                    // The table is empty only when the config has no regions and neither neutral
                    // nor ocean remapping applies.
                    if (clrMap.Count > 0)
                        attr.SetRemapTable(clrMap.ToArray());

                    //Determine size to resize to
                    double wR = 620.0 / img.Width;
                    double hR = 320.0 / img.Height;
                    // Fits the image inside 620 by 320 while keeping its aspect ratio, by using
                    // the smaller ratio. For example, a 1240x480 image gives wR = 0.5 and hR ≈
                    // 0.667, so it becomes 620x240.
                    Size size = wR < hR ? new Size((int)(img.Width * wR), (int)(img.Height * wR))
                                        : new Size((int)(img.Width * hR), (int)(img.Height * hR));

                    //The new bitmap that will be output
                    using (var picHold = new Bitmap(size.Width, size.Height + 20))
                    {
                        //Draw the image
                        using (var g = Graphics.FromImage(picHold))
                        {
                            // These using declarations dispose both fonts when the enclosing block
                            // ends, which is after the file has been saved.
                            using var f = new Font("arial", 8, GraphicsUnit.Point);
                            using var fb = new Font("arial", 8, FontStyle.Bold, GraphicsUnit.Point);
                            g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBilinear;
                            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
                            // The remap in attr acts on source pixels, so region colors in the
                            // image must exactly match the colors listed in the config.
                            g.DrawImage(img, new Rectangle(0, 0, size.Width, size.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, attr);
                            // The bitmap is 20 pixels taller than the map. This strip holds the
                            // legend and is filled white, since a new Bitmap starts out
                            // transparent.
                            g.FillRectangle(Brushes.White, 0, size.Height, size.Width, 20);

                            //Draw the legend
                            const int boxWidth = 15;
                            const int boxHeight = 12;
                            // The legend row starts 3 pixels below the map (15 / 5 in integer
                            // math). It is laid out from right to left, starting 10 pixels from
                            // the right edge.
                            int y = size.Height + (boxWidth / 5);
                            int x = size.Width - 10;
                            // Walks the colors from the highest index down, so the band for the
                            // largest values is drawn rightmost. Each band is labeled with the
                            // formatted value of its lowest-valued point, which gives its lower
                            // bound. Colors with no assigned point are left out of the legend.
                            for (int i = clrs.Length - 1; i >= 0; i--)
                            {
                                var clr = clrs[i];
                                var item = hitPoints.OrderBy(p => p.PointValue).FirstOrDefault(p => p.DestColor == clr);
                                if (item != null && item.NumberFormatted.HasValueTrimmed())
                                {
                                    var num = item.NumberFormatted;
                                    var mSize = g.MeasureString(num, f);
                                    float x1 = x - mSize.Width;
                                    float x2 = x1 - (boxWidth + 4);
                                    g.DrawString(num, f, Brushes.Black, x1, y);
                                    using (var brush = new SolidBrush(clr))
                                        g.FillRectangle(brush, x2, y, boxWidth, boxHeight);
                                    g.DrawRectangle(Pens.Black, x2, y, boxWidth, boxHeight);
                                    // The next entry ends 10 pixels left of this entry's box.
                                    x = (int)(x2 - 10);
                                }
                            }

                            // The column title is drawn 6 pixels left of the last legend entry;
                            // with no entries, it sits near the right edge.
                            var tSize = g.MeasureString(yValName, fb);
                            using (var brush = new SolidBrush(Color.FromArgb(51, 51, 51)))
                                g.DrawString(yValName, fb, brush, x - tSize.Width - 6, y);

                            //Output the picture to the filesystem
                            string rf = Guid.NewGuid() + ".png";
                            OutputPng(picHold, Constants.PhysicalChartImagesPath + rf);
                            return rf;
                        }
                    }
                }
            }
        }

        private static void OutputPng(Bitmap bmp, string filename)
        {
            bmp.Save(filename, ImageFormat.Png);
        }

        /// <summary>
        /// Returns an img tag for the generated chart, or an empty string when ChartUrl is empty.
        /// Email formats put ChartUrl into src as it is; every other format points to
        /// TempResourceHandler.ashx with ChartUrl as the file query value.
        /// </summary>
        public string GetChartHtmlCode(ReportDeliveryFormat deliveryFormat)
        {
            if (ChartUrl == "")
                return "";

            if (deliveryFormat == ReportDeliveryFormat.EmailHtml || deliveryFormat == ReportDeliveryFormat.EmailPlainText)
                return String.Format("<img src=\"{0}\" />", ChartUrl);
            
            return String.Format("<img src=\"{0}TempResourceHandler.ashx?file={1}\" />", WebPath.VirtualAppPath, ChartUrl);
        }

        /// <summary>
        /// Generates HTML code for a table given report column settings and all column elements, and sets them to
        /// the <see cref="TableHtml"/> field.
        /// </summary>
        /// <param name="args">Render arguments</param>
        /// <param name="renderer"></param>
        protected void GenerateTableInternal(ColumnRendererBuildArgs args, ReportRendererBase renderer)
        {
            // Order of work: build the columns, give each column the "other" footer value,
            // initialize the columns once all are modified, then write headers, data rows, blank
            // padding rows and footers. TableHtml is assigned only at the very end.
            var sb = new StringBuilder();

            // With no rows, TableHtml is cleared and nothing else runs, so MinRows padding and
            // footers are not produced for an empty result.
            if (ResultData == null || ResultData.Rows.Count == 0)
            {
                TableHtml = "";
                return;
            }

            // The columns are built fresh on every call; GenerateChart builds its own set with the
            // same args.
            var columns = ColumnRenderer.Build(renderer, TheReportItem, args);

            foreach (var colInfo in columns)
            {
                // Get footer total
                double gTotal = 0;
                if (FooterData != null)
                {
                    // The first footer column names the footer kind, and the cast throws unless it
                    // holds a string in every footer row. If several "other" rows hold a parsable
                    // value for this column, the last one wins. If none does, gTotal stays 0.
                    foreach (var dr in FooterData.Rows.Cast<DataRow>().Where(dr => (string)dr[0] == "other"))
                    {
                        if (dr.Table.Columns.Cast<DataColumn>().Any(p => p.ColumnName == colInfo.ColumnName))
                        {
                            var fv = dr[colInfo.ColumnName];
                            if (fv != null && fv != DBNull.Value && double.TryParse(dr[colInfo.ColumnName].ToString(), out var tryGTotal))
                            {
                                gTotal = tryGTotal;
                            }
                        }
                    }
                }
                colInfo.ModifyDataTable(ResultData, gTotal);
            }

            // once all have been initialized
            ColumnRenderer.InitializeColumns(renderer, columns);

            #region Column Headers
            // Header rows exist only for the four formats below; any other delivery format gets no
            // header line.
            if (!TheReportSettings.HideHeaders)
            {
                switch (renderer.DeliveryFormat)
                {
                    case ReportDeliveryFormat.Web:
                    case ReportDeliveryFormat.EmailHtml:
                        sb.Append("<thead><tr>\r\n");
                        for (int i = 0; i < columns.Length; i++)
                        {
                            var cInfo = columns[i];
                            //Check if theres an override for the header text and use it if needed
                            var headerOverride = "";
                            // Overrides are keyed by column position, not by column name. Key 0
                            // renames the first built column, whatever it is.
                            if (TheReportSettings.ColumnHeaderOverrideDict != null && TheReportSettings.ColumnHeaderOverrideDict.TryGetValue(i, out headerOverride))
                                cInfo.RenderFormatHeader(sb, TheReportSettings.ColumnHeaderOverrideDict[i]);
                            else
                                cInfo.RenderHeader(sb);
                        } 
                        sb.Append("</tr></thead>\r\n");
                        break;
                    // The comma goes before every column except the first, so a three-column table
                    // gives "A,B,C" followed by CRLF.
                    case ReportDeliveryFormat.ExportCommaSeparated:
                        {
                            int sepCounter = 0;
                            for (int i = 0; i < columns.Length; i++)
                            {
                                var cInfo = columns[i];
                                if (sepCounter == 0)
                                    sepCounter = 1;
                                else
                                    sb.Append(",");
                                //Check if theres an override for the header text and use it if needed
                                var headerOverride = "";
                                if (TheReportSettings.ColumnHeaderOverrideDict != null && TheReportSettings.ColumnHeaderOverrideDict.TryGetValue(i, out headerOverride))
                                    cInfo.RenderFormatHeader(sb, TheReportSettings.ColumnHeaderOverrideDict[i]);
                                else
                                    cInfo.RenderHeader(sb);
                            }
                            sb.Append("\r\n");
                            break;
                        }
                    case ReportDeliveryFormat.ExportTabDelimited:
                        {
                            int sepCounter = 0;
                            for (int i = 0; i < columns.Length; i++)
                            {
                                var cInfo = columns[i];
                                if (sepCounter == 0)
                                    sepCounter = 1;
                                else
                                    sb.Append("\t");
                                //Check if theres an override for the header text and use it if needed
                                var headerOverride = "";
                                if (TheReportSettings.ColumnHeaderOverrideDict != null && TheReportSettings.ColumnHeaderOverrideDict.TryGetValue(i, out headerOverride))
                                    cInfo.RenderFormatHeader(sb, TheReportSettings.ColumnHeaderOverrideDict[i]);
                                else
                                    cInfo.RenderHeader(sb);
                            }

                            sb.Append("\r\n");
                            break;
                        }
                    // Plain-text email joins headers with ", " and ends the line with a space
                    // before CRLF.
                    case ReportDeliveryFormat.EmailPlainText:
                        {
                            var w = 0;
                            for (int i = 0; i < columns.Length; i++)
                            {
                                var cInfo = columns[i];
                                w++;
                                if (w != 1)
                                    sb.Append(", ");
                                //Check if theres an override for the header text and use it if needed
                                var headerOverride = "";
                                if (TheReportSettings.ColumnHeaderOverrideDict != null && TheReportSettings.ColumnHeaderOverrideDict.TryGetValue(i, out headerOverride))
                                    cInfo.RenderFormatHeader(sb, TheReportSettings.ColumnHeaderOverrideDict[i]);
                                else
                                    cInfo.RenderHeader(sb);
                            }

                            sb.Append(" \r\n");
                            break;
                        }
                }
            }
            #endregion Column Headers

            #region Result Rows
            // This 1-based counter is both the row number passed to RenderRow and, after the loop,
            // one more than the number of rows rendered.
            int maxRowCounter = 1;

            if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                sb.Append("<tbody>\r\n");

            // Only generate the report rows until we reach the MaxCount setting, <= 0 means we always go until the end
            foreach (DataRow dr in ResultData.Rows)
            {
                // For example, with MaxRows 3 and 5 data rows, rows 1 to 3 are rendered and the
                // counter ends at 4, so the other rows are skipped.
                if (TheReportSettings.MaxRows >= maxRowCounter || TheReportSettings.MaxRows <= 0)
                    ColumnRenderer.RenderRow(renderer, columns, sb, dr, maxRowCounter++);
            }

            if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                sb.Append("</tbody>\r\n");

            //Render empty rows until the row count, if needed
            while (TheReportSettings.MinRows > 0 && maxRowCounter <= TheReportSettings.MinRows)
            {
                ColumnRenderer.RenderBlankRow(renderer, columns, sb);
                maxRowCounter++;
            }
            #endregion Result Rows

            #region Footer Items
            if (!TheReportSettings.HideFooters)
            {
                bool showTotal = false;
                // A total footer row is requested when at least one column has ShowTotal set.
                foreach (var col in columns)
                {
                    if (col.ShowTotal)
                        showTotal = true;
                }

                GenerateFooterItems(renderer, showTotal, sb, columns);
            }
            #endregion Footer Items

            TableHtml = sb.ToString();
        }

        /// <summary>
        /// Generates html code for footer items
        /// </summary>
        /// <param name="renderer">The renderer</param>
        /// <param name="doTotal">Whether or not to include the "total" footer item - This and the "other item" are reserved footer items and can be omitted via this parameter</param>
        /// <param name="sb">The StringBuilder that is holding the rest of the html string</param>
        /// <param name="columnInfos">An array of column meta-data</param>
        private void GenerateFooterItems(ReportRendererBase renderer, bool doTotal, StringBuilder sb, ColumnBase[] columnInfos)
        {
            // Shared between the "other" and "total" rows so their alt classes alternate across
            // both rows.
            var tCounter = 0;
            // The predicate never looks at the column. For Web and EmailHtml every column is kept;
            // for any other format the array becomes empty, so plain-text footer rows carry no
            // cells.
            columnInfos = columnInfos.Where(c => renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || renderer.DeliveryFormat == ReportDeliveryFormat.Web).ToArray();
            // Export formats get no footer at all.
            if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText || renderer.DeliveryFormat == ReportDeliveryFormat.Web)
            {
                var tmpTable = new StringBuilder();
                if (renderer.DeliveryFormat != ReportDeliveryFormat.EmailPlainText)
                    tmpTable.Append("<tfoot>\r\n");
                if (FooterData != null)
                {
                    GenerateFooterItem(renderer, tmpTable, columnInfos, "other", ref tCounter);
                    if (doTotal)
                        GenerateFooterItem(renderer, tmpTable, columnInfos, "total", ref tCounter);
                }
                if (renderer.DeliveryFormat != ReportDeliveryFormat.EmailPlainText)
                    tmpTable.Append("</tfoot>\r\n");
                // The footer is added only when something was written between the tags, or, for
                // plain text, when anything was written at all.
                if (tmpTable.ToString() != "<tfoot>\r\n</tfoot>\r\n" && tmpTable.ToString() != "")
                    sb.Append(tmpTable);
            }
        }

        /// <summary>
        /// Generates a HTML row for a particular type of footer item
        /// </summary>
        /// <param name="tmpTable">Table item that is being used as the string writer</param>
        /// <param name="columnInfos">Column metadata</param>
        /// <param name="itemName">Type of footer</param>
        /// <param name="counter">Byref column counter</param>
        private void GenerateFooterItem(ReportRendererBase renderer, StringBuilder tmpTable, ColumnBase[] columnInfos, string itemName, ref int counter)
        {
            // Picks the localized title and CSS class for the footer kind. An unknown itemName is
            // used as its own title, and the class defaults to FooterTotal.
            string title = itemName;
            string cCss = "FooterTotal";
            switch (itemName)
            {
                case "total":
                    title = GlobalStrings.Total;
                    break;
                case "average":
                    title = GlobalStrings.ReportFooter_Average;
                    cCss = "FooterAverages";
                    break;
                case "min":
                    title = GlobalStrings.ReportFooter_Minimum;
                    break;
                case "max":
                    title = GlobalStrings.ReportFooter_Maximum;
                    break;
                case "other":
                    title = GlobalStrings.OtherItems_Count;
                    break;
                case "filter":
                    // Passing "{0}" as the first argument leaves a literal {0} in the title, which
                    // the count fills in later in this method.
                    title = string.Format(GlobalStrings.FilteredItems_Count, "{0}", TheReportSettings.FilterSetName);
                    cCss = "FooterFilter";
                    break;
                default:
                    break;
            }
            // The caller checks FooterData for null first. Each footer row whose first column
            // equals itemName produces one output row.
            foreach (var dr in FooterData.Rows.Cast<DataRow>().Where(dr => (string)dr[0] == itemName))
            {
                if (itemName == "other" || itemName == "filter")
                {
                    // For count footers, the second column must be a boxed long. A zero count
                    // leaves the method entirely, so no row is written for that kind.
                    if ((long) dr[1] == 0)
                        return;

                    title = string.Format(title, (long)dr[1]);
                }

                bool firstTitleAdded = false;
                bool titleColumnCompleted = false;

                string cssString = "";
                // Even counter values get the alt class. When both footers are drawn, "other" uses
                // 0 and gets alt, while "total" uses 1 and does not.
                if (counter++%2 == 0)
                    cssString = "alt";

                if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                    tmpTable.AppendFormat("<tr class='{0}'>\r\n", cssString);

                var first = true;
                for (int colCounter = 0; colCounter < columnInfos.Length; colCounter++)
                {
                    var cInfo = columnInfos[colCounter];
                    var isLast = colCounter == columnInfos.Length - 1;
                    var isFirst = first;
                    // Each cell gets the footer class plus the column's own CSS with "rank"
                    // removed.
                    var cCss1 = cCss + " " + cInfo.GetCssString(!first).Replace("rank", "");
                    first = false;
                    // The first rank column writes the title, spanning two cells in HTML. Setting
                    // titleColumnCompleted then makes the next column that shows no total or
                    // average emit nothing, since the span already covers it.
                    if (cInfo is ColumnRank)
                    {
                        if (!firstTitleAdded)
                        {
                            int cSpan = 2;
                            if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                                tmpTable.AppendFormat("<td class='{2} al' colspan={1}>{0}</td>\r\n", title, cSpan, cCss1);
                            else if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
                            {
                                if (!isFirst)
                                    tmpTable.Append(", ");
                                tmpTable.AppendFormat("{0}", title);
                            }
                            else
                                tmpTable.AppendFormat("{0}\t", title);
                            firstTitleAdded = true;
                            titleColumnCompleted = true;
                        }
                    }
                    else
                    {
                        // Averages are written only for SEO reports. For SEO rank columns, 0 shows
                        // as NA, and a value above SeoMaxRanking shows as the GreaterThan text;
                        // with a maximum of 100, a value of 150 gives the GreaterThan string
                        // formatted with 100.
                        if (cInfo.ShowAverage && TheReportSettings.IsSeo)
                        {
                            // Convert.ToInt64 throws on DBNull, so average columns must be filled
                            // in the footer row.
                            var avgColVal = Convert.ToInt64(dr[cInfo.ColumnName]);
                            var isRankColumn = cInfo is ColumnSeoRank;
                            var avgString = avgColVal.ToString("N0");
                            if (isRankColumn)
                            {
                                if (avgColVal == 0)
                                    avgString = GlobalStrings.NA;
                                else if (avgColVal > TheReportSettings.SeoMaxRanking)
                                    avgString = string.Format(GlobalStrings.GreaterThan, TheReportSettings.SeoMaxRanking);
                            }

                            if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                                tmpTable.AppendFormat("<td class='{1}'>{0}</td>\r\n", avgString, cCss1);
                            else if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
                            {
                                if (!isFirst)
                                    tmpTable.Append(", ");
                                tmpTable.AppendFormat("{0}", avgString);
                            }
                            else
                                tmpTable.AppendFormat("{0}\t", avgString);
                        }
                        else if (cInfo.ShowTotal)
                        {
                            // Totals use the column's own cell formatting for the footer row.
                            var cellVal = cInfo.GetCellValue(dr, false);
                            if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                                tmpTable.AppendFormat("<td class='{1}'>{0}</td>\r\n", cellVal, cCss1);
                            else if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
                            {
                                var e = cellVal;
                                if (!isFirst)
                                    tmpTable.Append(", ");
                                tmpTable.AppendFormat("{0}", e);
                            }
                            else
                                tmpTable.AppendFormat("{0}\t", cellVal);
                        }
                        else if (titleColumnCompleted)
                        {
                            // Clearing the flag means exactly one cell is skipped, the one covered
                            // by the rank title's colspan.
                            titleColumnCompleted = false;
                        }
                        else if (!firstTitleAdded)
                        {
                            // With no rank column before it, the title goes into the first column
                            // that shows no total or average.
                            if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                                tmpTable.AppendFormat("<td class='{1} al'>{0}</td>\r\n", title, cCss1);
                            else if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
                            {
                                if (!isFirst)
                                    tmpTable.Append(", ");
                                tmpTable.AppendFormat("{0}", title);
                            }
                            else
                                tmpTable.AppendFormat("{0}\t", title);
                            firstTitleAdded = true;
                        }
                        else
                        {
                            // Any later column without a value gets an empty cell, so the row
                            // keeps its width.
                            if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                                tmpTable.AppendFormat("<td class='{0}'>&nbsp;</td>\r\n", cCss1);
                            else if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
                                tmpTable.Append(", ");
                            else
                                tmpTable.Append(" \t");
                        }

                        // A column that spans several visible cells gets a blank cell for each
                        // extra one. For example, VisibleColumns 3 adds two cells, and on the last
                        // column the final extra cell also gets the rc class.
                        for (int i1 = 1; i1 < cInfo.VisibleColumns; i1++)
                        {
                            if (isLast && i1 == (cInfo.VisibleColumns - 1))
                                cCss1 += " rc";
                            if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                                tmpTable.AppendFormat("<td class='{0}'>&nbsp;</td>\r\n", cCss1);
                            else if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailPlainText)
                                tmpTable.Append(", ");
                            else
                                tmpTable.Append(" \t");
                        }
                    }
                }

                // Non-HTML rows end with a space before CRLF, matching the header line.
                if (renderer.DeliveryFormat == ReportDeliveryFormat.EmailHtml || renderer.DeliveryFormat == ReportDeliveryFormat.Web)
                    tmpTable.Append("</tr>\r\n");
                else
                    tmpTable.Append(" \r\n");
            }            
        }

        /// <summary>
        /// Generate a chart for drawing if appropriate
        /// </summary>
        /// <param name="args">The args</param>
        /// <param name="renderer">The renderer</param>
        /// <param name="seriesColors">The colors for the axis</param>
        protected void GenerateChart(ColumnRendererBuildArgs args, ReportRendererBase renderer, Color[] seriesColors)
        {
            // Duplicate y columns are dropped while keeping their order, so ["a","b","a"] becomes
            // "a,b". With no y columns the method returns and leaves ChartUrl unchanged.
            string yvals = string.Join(",", TheReportSettings.ChartYVals.Distinct());
            if (yvals.IsNullOrEmpty())
                return;

            
            //If chart output mode is set to none, don't do it
            if (TheReportSettings.ChartType == "NONE")
            {
                // The NONE chart type clears any earlier chart URL.
                ChartUrl = "";
                return;
            }

            //Map, if a map chart engine and output type, then return. Note: Only the top yWal is output
            string chartEngine = TheReportItem.ChartRenderEngine;
            // Map engines draw only the first y column. ChartRenderInfo names the map config, and
            // the legend title is the localized header of that column.
            if (chartEngine == "GEO_COUNTRY" || chartEngine == "GEO_REGION")
            {
                var yCol = TheReportItem.GetColumn(yvals.Split(',')[0]);
                ChartUrl = GenerateMap(TheReportItem.ChartRenderInfo, yvals.Split(',')[0], ResourceManager.GetGlobalResourceString("@ReportHeader_" + yCol.ColumnID));
                return;
            }

            //Generate chart
            using (var chart = new HyperChartControl())
            {
                // A nonzero override rotates seriesColors instead of using the XML colors. For
                // example, with four colors and an override of 1, the series use colors 1, 2, 3,
                // 0.
                if (TheReportSettings.ChartColorOverride == 0)
                    chart.SeriesColors = StandardColors;
                else
                {
                    var colorSet = new Color[seriesColors.Length];
                    for (int i = 0; i < colorSet.Length; i++)
                        colorSet[i] = seriesColors[(i + TheReportSettings.ChartColorOverride) % seriesColors.Length];
                    chart.SeriesColors = colorSet;
                }
                chart.ChartDimensions = TheReportSettings.ChartDimensions;
                chart.UniqueColorsPerPoint = TheReportSettings.AllowPointColors;

                // The 3D and flat variants of each type map to the same series type; any other
                // type is drawn as a spline.
                var chartType = SeriesChartType.Spline;
                if (TheReportSettings.ChartType == "AREA3D" || TheReportSettings.ChartType == "AREA")
                    chartType = SeriesChartType.SplineArea;
                else if (TheReportSettings.ChartType == "PIE3D" || TheReportSettings.ChartType == "PIE")
                    chartType = SeriesChartType.Pie;
                else if (TheReportSettings.ChartType == "BAR3D" || TheReportSettings.ChartType == "BAR")
                    chartType = SeriesChartType.Column;

                // Picks the x-axis label mode. DATE_BYGROUPBY is tested before the general DATE_
                // prefix because it also starts with DATE_. Pie charts that match no other rule
                // label slices with the x value, and everything else falls back to the 1-based row
                // index.
                var labelMode = ReportLabelModes.Index;
                var labelFormat = "";
                var xCol = TheReportItem.GetColumn(TheReportItem.ChartXColumn);
                if (xCol != null && xCol.RenderEngine.EqualsInvariant("DATE_BYGROUPBY"))
                {
                    //Over-ride for DateByGroup
                    labelMode = ReportLabelModes.Date;
                    // The quarter ("q") and hourly ("h tt") formats are not passed to ToString
                    // directly; GetAxisLabel handles them specially. Any GroupBy not listed, such
                    // as daily, uses month and day.
                    switch (TheReportSettings.GroupBy.ToLowerInvariant())
                    {
                        case "hourly":
                            labelFormat = "h tt";
                            break;
                        case "weekly":
                            labelFormat = "d";
                            break;
                        case "monthly":
                            labelFormat = "MMM yyyy";
                            break;
                        case "quarterly":
                            labelFormat = "q";
                            break;
                        case "dayofweek":
                            labelFormat = "ddd";
                            break;
                        default:
                            labelFormat = "MMM d";
                            break;
                    }
                }
                else if (xCol != null && xCol.RenderEngine.StartsWith("DATE_"))
                {
                    labelMode = ReportLabelModes.Date;
                    labelFormat = xCol.DateFormatStringShort;
                }
                else if (xCol != null && xCol.RenderEngine == TableColumn.ColumnTypes.COLUMN_DATE.ToString())
                {
                    if (TheReportSettings.ChartType == "PIE3D" || TheReportSettings.ChartType == "PIE")
                        labelMode = ReportLabelModes.ResponseCodes;
                }
                else if (xCol != null && xCol.RenderEngine == TableColumn.ColumnTypes.DATA_SITETUNINGISSUETYPE.ToString())
                {
                    if (TheReportSettings.ChartType == "PIE3D" || TheReportSettings.ChartType == "PIE")
                        labelMode = ReportLabelModes.SiteTuningIssueTypes;
                }
                else if (xCol != null && xCol.RenderEngine == TableColumn.ColumnTypes.DATA_SITETUNINGISSUEPRIORITY.ToString())
                    labelMode = ReportLabelModes.SiteTuningIssuePriorities;
                else if (TheReportSettings.ChartType == "PIE3D" || TheReportSettings.ChartType == "PIE")
                    labelMode = ReportLabelModes.Value;


                // Repeats the same column build and "other" total step as GenerateTableInternal,
                // so the chart reads the same prepared data as the table.
                var columns = ColumnRenderer.Build(renderer, TheReportItem, args);

                foreach (var colInfo in columns)
                {
                    // Get footer total
                    double gTotal = 0;
                    if (FooterData != null)
                    {
                        foreach (var dr in FooterData.Rows.Cast<DataRow>().Where(dr => (string)dr[0] == "other"))
                        {
                            if (dr.Table.Columns.Cast<DataColumn>().Any(p => p.ColumnName == colInfo.ColumnName))
                            {
                                var fv = dr[colInfo.ColumnName];
                                if (fv != null && fv != DBNull.Value && double.TryParse(dr[colInfo.ColumnName].ToString(), out var tryGTotal))
                                {
                                    gTotal = tryGTotal;
                                }
                            }
                        }
                    }
                    colInfo.ModifyDataTable(ResultData, gTotal);
                }

                // Y Vals
                var names = new List<string>();
                var identifiers = new List<string>();
                // For each y value, every column whose name matches it without regard to case adds
                // one series name and one unit. Quotes in header text are doubled and <br> becomes
                // a space. names[i] and identifiers[i] line up with yvalList[i] only when each y
                // value matches exactly one column.
                foreach (var s in yvals.Split(','))
                    foreach (var ci in columns)
                    {
                        if (ci.ColumnName.ToLower(CultureInfo.InvariantCulture) != s.ToLower(CultureInfo.InvariantCulture))
                            continue;
                        names.Add(ResourceManager.GetGlobalResourceString(ci.HeaderResourceID).Replace("\"", "\"\"").Replace("<br>", " "));
                        identifiers.Add(ResourceManager.GetGlobalResourceString("~ReportUnits_" + ci.Units));
                    }
                
                string[] yvalList = yvals.Split(',');
                for (int i = 0; i < yvalList.Length; i++)
                {
                    // Each series has its own label counter, captured by LabelFunc and increased
                    // on every call, which gives 1-based index labels. ind copies i because a
                    // lambda that captured the for-loop variable would see its final value.
                    int counter = 0;

                    int ind = i;
                    var seriesDefinition = new HyperChartControl.SeriesDataDefinition<DataRow>()
                    {
                        ChartType = chartType,
                        DataSet = ResultData.AsEnumerable(),
                        MaxRows = (chartType == SeriesChartType.Pie || chartType == SeriesChartType.Doughnut ? 5 : 10),
                        OtherItemsText = GlobalStrings.OtherItems_NoCount,
                        LabelFunc = p => GetAxisLabel(args, labelMode, labelFormat, p, TheReportItem.ChartXColumn, ++counter),
                        SeriesName = names[i],
                        SeriesUnits = identifiers[i],
                        DataFuncs = new List<Func<DataRow, double>>() { p => Convert.ToDouble(p[yvalList[ind]]) },
                        TotalOfOtherRowsNotPassed = 0
                    };
                    // Date labels override the row limit with 0 instead of 5 or 10.
                    if (labelMode == ReportLabelModes.Date)
                        seriesDefinition.MaxRows = 0;
                    chart.AddSeries<DataRow>(seriesDefinition);
                }

                // Stores whatever file name RenderToFile returns, which GetChartHtmlCode then
                // wraps in an img tag.
                ChartUrl = chart.RenderToFile(Constants.PhysicalChartImagesPathNS);
            }
        }

        private static string GetAxisLabel(ColumnRendererBuildArgs args, ReportLabelModes labelMode, string formatString, DataRow row, string xColumn, int rowCounter)
        {
            // The 1-based row counter is the fallback label when no x column is set, and it is the
            // whole label in Index mode.
            string id = rowCounter.ToString();

            switch (labelMode)
            {
                case ReportLabelModes.ResponseCodes:
                    if (xColumn == "")
                        return id;

                    // The label is a localized resource whose key is the prefix plus the raw x
                    // value.
                    return ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent("@ResultCode_" + row[xColumn]);
                case ReportLabelModes.SiteTuningIssueTypes:
                    if (xColumn == "")
                        return id;

                    return ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent("~SiteTuning_" + row[xColumn]);
                case ReportLabelModes.SiteTuningIssuePriorities:
                    if (xColumn == "")
                        return id;

                    return ResourceManager.GetGlobalResourceStringNoReplaceIfNotPresent("@" + row[xColumn]);
                case ReportLabelModes.Date:
                    // The x cell must be a boxed long holding a UTC Windows file time. "q" builds
                    // a quarter-and-year label, "h tt" goes through Get24HourTimeString, and any
                    // other format goes straight to DateTime.ToString.
                    var dt = DateTime.FromFileTimeUtc((long)row[xColumn]);
                    if (formatString == "q")
                        return string.Format(GlobalStrings.DateFormat_Quarter, dt.Quarter(), dt.Year);
                    if (formatString == "h tt")
                        return ColumnDate.Get24HourTimeString(dt);
                    return dt.ToString(formatString);
                case ReportLabelModes.DayOfWeek:
                    string[] labels = new string[7];
                    for (int i = 0; i < 7; i++)
                    {
                        labels[i] = new DateTime(2005, 6, 26).AddDays(i).ToString(formatString);
                    }
                    // The x cell must be a boxed int from 0 to 6, used as an index into the seven
                    // labels.
                    return labels[(int)row[xColumn]];
                case ReportLabelModes.Index:
                    return id;
                case ReportLabelModes.Value:
                    if (xColumn == "")
                        return id;
                    
                    // Handle chart X axis data that is a PagesKey column and has an assigned Page Alias
                    var xColumnValue = ColumnBase.NamePlaceholder(row[xColumn].ToString());
                    var pageAlias = GetPageAlias(args, xColumnValue);
                    xColumnValue = (pageAlias == "" ? xColumnValue : pageAlias);

                    // We have to remove the <i> formatting for chart data labels because otherwise, the chart
                    //   values would show up as formatted text, we don't want that to happen
                    if (ColumnBase.CopyValueAndCheckForSpecialText(xColumnValue, out string normalText))
                        normalText = normalText.Replace("<i>", "").Replace("</i>", "");
                    
                    // <i> tags are stripped only when CopyValueAndCheckForSpecialText returns
                    // true; otherwise the out value is returned as it is.
                    return normalText;

            }

            return "";
        }

        private static string GetPageAlias(ColumnRendererBuildArgs args, string s)
        {
            // Returns an empty string when there is no site or it has no settings.
            ConfigSiteSettings settings = args.site?.GetSiteSettings();
            if (settings == null)
                return "";
            
            // Matches the page without regard to case and returns the first alias found; an empty
            // string means no alias matched.
            PageAlias pageAlias = settings.pageAliasList.ToList().FirstOrDefault(p => p.page.ToLower() == s.ToLower());
            
            if (pageAlias == null)
                return "";
            
            return pageAlias.alias;
        }
    }
}
