/*
 * Builds the HTML and image pieces of one rendered report item. Callers fill settings and chartUrl
 * and pass query results to LoadReportResults, which supplies the rows for GenerateMap.
 * GetChartHTMLCode wraps a chart file reference in markup suited to web or email delivery.
 * GenerateMap uses the static palettes from FillColorArrays to recolor a region map by per-region
 * totals, draws a legend strip, and writes a PNG into the chart images folder. The color caches,
 * the map ocean and neutral colors, and the JPEG codec lookup are static, so they are loaded once
 * and shared by every instance.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using EvbeDex.Web;
using EvbeDex.Common;
using RalveLia.Config.V3;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using SSWeb.HelperClasses.Utility;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
namespace SSWeb.HelperClasses
{
    /// <summary>
    /// Class to build report html from a reportitem
    /// </summary>
    public class ReportRenderItemBase
    {
        #region Instance Members

        /// <summary>
        /// Public flag with no use in this class; callers read or set it.
        /// </summary>
        public bool SaveToEmailReportLog = false;

        /// <summary>
        /// Per-item options; reportItemId, nameOverride and maxRows are read here for color seeding
        /// and map scaling.
        /// </summary>
        public ReportSettings settings = new ReportSettings();
        public string queryString = "";
        public string tableHtml = "";
        /// <summary>
        /// A chart file name under the Temp folder for web output, or a ready-made reference for
        /// email output whose text before any '@' carries the file extension.
        /// </summary>
        public string chartUrl = "";
        public ReportItem ri;
        /// <summary>
        /// Rows for the report body; GenerateMap reads its CountryCode, RegionCode and value
        /// columns.
        /// </summary>
        public DataTable resultData;
        public DataTable footerData;
        public bool isResultSetEmpty;
        #endregion

        #region Constructor

        public ReportRenderItemBase()
        {

        }

        #endregion
        public void LoadReportResults(QueryDataReturn results)
        {
            // Both tables are kept as given; neither is copied.
            resultData = results.TableData;
            footerData = results.FooterData;
        }
        protected string GetChartHTMLCode(ReportDeliveryFormat deliveryFormat)
        {
            // An empty chartUrl, or an extension other than jpg, gif, png, svg or svgz, produces
            // an empty string.
            var codeString = "";

            if (chartUrl != "")
            {

                var extension = "";
                // Web delivery points at the application's Temp folder, for example Temp/abc.png
                // under the virtual app path.
                string imgUrl = string.Format("{0}Temp/{1}", WebPath.VirtualAppPath, chartUrl);

                if (deliveryFormat == ReportDeliveryFormat.EmailHtml || deliveryFormat == ReportDeliveryFormat.EmailPlainText)
                {
                    // Email formats use chartUrl as given. The extension is read from the part
                    // before '@', so "chart.png@x" is treated as png.
                    imgUrl = chartUrl;
                    extension = Path.GetExtension(chartUrl.Split('@')[0].ToLowerInvariant());
                }
                else
                    extension = Path.GetExtension(chartUrl.ToLowerInvariant());

                if (extension.EndsWith("jpg") || extension.EndsWith("gif") || extension.EndsWith("png"))
                {
                    codeString = string.Format("<img src=\"{0}\" />", imgUrl);
                }
                else if (extension.EndsWith("svg") || extension.EndsWith("svgz"))
                {
                    // SVG charts are emitted through script calls with an embed fallback for
                    // browsers with scripts off; the same image URL is used in both.
                    codeString = "<script language=\"JavaScript\">\r\n" + "  <!--\r\n" + "  checkAndGetSVGViewer();\r\n" + "  emitSVG('src=\"" + imgUrl + "\" DefaultAntialias=\"0\" name=\"SVGEmbed\" height=\"200\" width=\"100%\" type=\"image/svg-xml\"');\r\n" + "  // -->\r\n" + "</script>\r\n" + "<noscript>\r\n" + "  <embed DefaultAntialias=\"0\" src=\"" + imgUrl + "\" name=\"SVGEmbed\" height=\"200\" width=\"100%\" type=\"image/svg-xml\"     pluginspage=\"http://www.adobe.com/svg/viewer/install/\">\r\n" + "</noscript>";
                }

            }

            return codeString;

        }
        #region Colors

        /// <summary>
        /// Cache for GetEncoderInfo, shared by all instances.
        /// </summary>
        protected static ImageCodecInfo cachedCodecInfo = null;

        /// <summary>
        /// Static palettes filled once by FillColorArrays and then shared by all instances.
        /// </summary>
        protected static Color[] _colorArrayCache = null;
        protected static Color[] _colorArrayCachePie = null;
        protected static Color[] _colorArrayCacheMap = null;
        /// <summary>
        /// Site-wide map colors. They keep these defaults unless ReportColors.xml supplies
        /// MapColorNeutral or MapColorOcean rows.
        /// </summary>
        protected static Color _colorMapNeutral = Color.Gray;
        protected static Color _colorMapOcean = Color.Blue;
        protected void FillColorArrays()
        {

            // The file is read only while the general or pie cache is still null, so later edits
            // to ReportColors.xml are not picked up.
            if (_colorArrayCache == null || _colorArrayCachePie == null)
            {
                DataSet xmlSet = null;
                DataTable xmlTable = null;
                var rand = new Random();

                var tmp = new List<Color>();
                var tmpPie = new List<Color>();
                var tmpMap = new List<Color>();

                try
                {
                    xmlSet = new DataSet();
                    // Each Color row feeds both the general and the pie palette. For the ocean and
                    // neutral tables every row overwrites the value, so the last row wins.
                    xmlSet.ReadXml(WebPath.PhysicalAppPath + "App_Data\\Config\\ReportColors.xml");

                    xmlTable = xmlSet.Tables["Color"];

                    foreach (DataRow dr in xmlTable.Rows)
                    {
                        tmp.Add(ColorTranslator.FromHtml(dr["value"].ToString()));
                        tmpPie.Add(ColorTranslator.FromHtml(dr["value"].ToString()));
                    }


                    xmlTable = xmlSet.Tables["MapColor"];

                    foreach (DataRow dr in xmlTable.Rows)
                    {
                        tmpMap.Add(ColorTranslator.FromHtml(dr["value"].ToString()));
                    }


                    xmlTable = xmlSet.Tables["MapColorOcean"];

                    foreach (DataRow dr in xmlTable.Rows)
                    {
                        _colorMapOcean = ColorTranslator.FromHtml(dr["value"].ToString());
                    }


                    xmlTable = xmlSet.Tables["MapColorNeutral"];

                    foreach (DataRow dr in xmlTable.Rows)
                    {
                        _colorMapNeutral = ColorTranslator.FromHtml(dr["value"].ToString());
                    }
                }
                catch
                {
                }
                finally
                {
                    if (xmlTable != null)
                        xmlTable.Dispose();
                    if (xmlSet != null)
                        xmlSet.Dispose();
                    xmlTable = null;
                    xmlSet = null;

                }

                // At least 4 general and 10 pie colors are guaranteed, with random colors filling
                // any gap. The map palette is not padded and may be empty.
                while (tmp.Count < 4)
                    tmp.Add(Color.FromArgb(rand.Next(255), rand.Next(255), rand.Next(255)));

                _colorArrayCache = tmp.ToArray();

                while (tmpPie.Count < 10)
                    tmpPie.Add(Color.FromArgb(rand.Next(255), rand.Next(255), rand.Next(255)));

                _colorArrayCachePie = tmpPie.ToArray();
                _colorArrayCacheMap = tmpMap.ToArray();
            }
        }

        protected Random GetRandomizer(string rptID)
        {
            Random rand;
            // Because && binds tighter than ||, a non-null reportItemId seeds the generator even
            // when empty, and nameOverride is used only when it is non-empty. The same ID gives
            // the same seed each time.
            if (settings.reportItemId != null || settings.nameOverride != null && settings.nameOverride.Length > 0)
            {
                var _ID = settings.reportItemId;
                if (_ID == null) _ID = settings.nameOverride;
                // An ID longer than 8 characters has its first 4 characters dropped, so for
                // example "rpt_1234abcd" seeds with "1234abcd".
                if (settings.reportItemId != null && settings.reportItemId.Length > 8) _ID = settings.reportItemId.Substring(4); //we switched from word to guid + suffix
                rand = new Random(_ID.GetHashCode());
            }
            else
            {
                rand = new Random();
            }

            return rand;
        }
        protected Color[] GetColorArray()
        {
            // The returned generator is not kept; the colors come from the cached palette only.
            GetRandomizer(settings.reportItemId);

            var colorList = new List<Color>();
            FillColorArrays();
            // A copy is returned, so callers may change it without touching the cache.
            colorList.AddRange(_colorArrayCache);

            return colorList.ToArray();
        }
        protected Color[] GetPieColorArray()
        {
            FillColorArrays();

            // Pie and map calls return the cached arrays themselves, not copies.
            return _colorArrayCachePie;
        }
        protected Color[] GetMapColorArray()
        {
            FillColorArrays();

            return _colorArrayCacheMap;
        }
        #endregion

        /// <summary>
        /// Returns the name of the generated PNG. Totals are summed per bucket ID from the map
        /// config, turned into palette indexes, and used to recolor the map image.
        /// </summary>
        protected string GenerateMap(string MapID, string YVal)
        {
            DataSet xmlSet = null;
            DataTable xmlTable = null;
            var neutralColor = Color.Transparent;
            var oceanColor = Color.Transparent;
            var colors = GetMapColorArray();
            var numbers = new int[colors.Length];
            var mapColors = new Dictionary<string, Color>();
            var data = new Dictionary<string, long>();
            var colorAssignments = new Dictionary<string, int>();
            var configPath = "";
            var mapPath = "";
            var hasStateAndProv = false;
            var columnName = YVal;
            int i;
            Color standardNeutral = _colorMapNeutral;
            Color standardOcean = _colorMapOcean;

            // The config file is named after MapID; US and CANADA maps also sum by region code as
            // well as country code.
            configPath = WebSiteConstants.PhysicalConfigPath + "Maps\\" + MapID + "Config.xml";
            if (MapID.ToUpper() == "CANADA" || MapID.ToUpper() == "US")
                hasStateAndProv = true;

            try
            {
                // Both colors default to transparent when the config omits them.
                if (configPath != "")
                {
                    xmlSet = new DataSet("Config");
                    xmlSet.ReadXml(configPath);
                    xmlTable = xmlSet.Tables["NeutralColor"];
                    if (xmlTable != null && xmlTable.Rows.Count > 0)
                    {
                        neutralColor = Color.FromArgb(Convert.ToInt32(xmlTable.Rows[0]["Red"]), Convert.ToInt32(xmlTable.Rows[0]["Green"]), Convert.ToInt32(xmlTable.Rows[0]["Blue"]));
                    }
                    xmlTable = xmlSet.Tables["OceanColor"];
                    if (xmlTable != null && xmlTable.Rows.Count > 0)
                    {
                        oceanColor = Color.FromArgb(Convert.ToInt32(xmlTable.Rows[0]["Red"]), Convert.ToInt32(xmlTable.Rows[0]["Green"]), Convert.ToInt32(xmlTable.Rows[0]["Blue"]));
                    }
                    xmlTable = xmlSet.Tables["Image"];
                    if (xmlTable != null && xmlTable.Rows.Count > 0)
                    {
                        mapPath = WebSiteConstants.PhysicalConfigPath + @"Maps\" + xmlTable.Rows[0]["File"];
                    }
                    xmlTable = xmlSet.Tables["ColorMap"];
                    if (xmlTable != null)
                    {
                        foreach (DataRow dr in xmlTable.Rows)
                        {
                            // Every bucket declared in ColorMap starts at zero. Result rows whose
                            // codes match no bucket are ignored.
                            data[dr["BucketID"].ToString()] = 0;
                            // Each bucket's distinct RGB color in the source image is the color
                            // that will be remapped.
                            mapColors[dr["BucketID"].ToString()] = Color.FromArgb(int.Parse(dr["Red"].ToString()), int.Parse(dr["Green"].ToString()), int.Parse(dr["Blue"].ToString()));
                        }
                    }
                }
            }
            finally
            {
                if (xmlTable != null)
                    xmlTable.Dispose();
                if (xmlSet != null)
                    xmlSet.Dispose();
                xmlTable = null;
                xmlSet = null;
            }

            // Codes are upper-cased before lookup, so the bucket IDs in the config must be upper
            // case. A row in a US or Canada map can add to both its region bucket and its country
            // bucket.
            foreach (DataRow row in resultData.Rows)
            {
                string CountryCode = "--";
                string RegionCode = "--|--";
                if (hasStateAndProv) // If it has this, it should always have all.
                {
                    RegionCode = row["RegionCode"].ToString();
                    CountryCode = row["CountryCode"].ToString();

                    if (data.ContainsKey(RegionCode.ToUpper()))
                    {
                        var oldValue = data[RegionCode.ToUpper()];
                        long oldValueNumber;
                        if (oldValue == null)
                            oldValueNumber = 0;
                        else
                            oldValueNumber = Convert.ToInt64(oldValue);
                        oldValueNumber = oldValueNumber + Convert.ToInt64(row[columnName]);
                        data[RegionCode.ToUpper()] = oldValueNumber;
                    }
                    if (data.ContainsKey(CountryCode.ToUpper()))
                    {
                        var oldValue = data[CountryCode.ToUpper()];
                        long oldValueNumber;
                        if (oldValue == null)
                            oldValueNumber = 0;
                        else
                            oldValueNumber = Convert.ToInt64(oldValue);
                        oldValueNumber = oldValueNumber + Convert.ToInt64(row[columnName]);
                        data[CountryCode.ToUpper()] = oldValueNumber;
                    }
                }
                else
                {
                    CountryCode = row["CountryCode"].ToString();

                    if (data.ContainsKey(CountryCode.ToUpper()))
                    {
                        var oldValue = data[CountryCode.ToUpper()];
                        long oldValueNumber;
                        if (oldValue == null)
                            oldValueNumber = 0;
                        else
                            oldValueNumber = Convert.ToInt64(oldValue);
                        oldValueNumber = oldValueNumber + Convert.ToInt64(row[columnName]);
                        data[CountryCode.ToUpper()] = oldValueNumber;
                    }
                }
            }
            var lst = new List<long>(data.Count);
            foreach (var key in data.Keys)
            {
                lst.Add(long.Parse(data[key].ToString()));
            }
            // After the ascending sort, minVal below is set to the largest total, and maxVal is
            // the lower bound of the scale.
            lst.Sort();

            long minVal = 1;
            long maxVal = 0;
            if (lst.Count > 0)
            {
                // With a positive maxRows smaller than the bucket count, the lower bound is the
                // first nonzero value among the top maxRows totals. For example, totals
                // [0,0,5,10,20,40] with maxRows 3 start at lst[3]=10, so maxVal=10. Otherwise the
                // scale starts at 0.
                if (lst.Count > settings.maxRows && settings.maxRows > 0)
                {
                    maxVal = lst[lst.Count - settings.maxRows];
                    for (var v = lst.Count - settings.maxRows; v < lst.Count; v++)
                    {
                        if (maxVal == 0)
                            maxVal = lst[v];
                    }
                }
                else
                {
                    maxVal = 0;
                }
                minVal = lst[lst.Count - 1];
            }

            // Legend thresholds. Index 0 is reserved for zero, and the rest step from maxVal
            // toward the largest total using integer math. With maxVal 10, largest 40 and 5 colors
            // this gives 0, 10, 17, 25, 32.
            for (var p = 0; p < numbers.Length; p++)
            {
                if (p == 0)
                    numbers[p] = 0;
                else
                    numbers[p] = (int)(maxVal + (minVal - maxVal) * (p - 1) / (colors.Length - 1));
            }

            foreach (var key in data.Keys)
            {
                var val = data[key];
                // A zero total keeps palette index 0; every nonzero total gets an index from 1 to
                // colors.Length-1.
                if (val == 0)
                    colorAssignments[key] = 0;
                else
                {
                    // Bucket totals are used as 64-bit values here.
                    var tmp = (int)Math.Floor((double)(((val - maxVal) * (colors.Length - 1)) / (minVal - maxVal + 1)));

                    if (tmp + 1 < 1)
                        colorAssignments[key] = 1;
                    else if (tmp + 1 >= colors.Length)
                        colorAssignments[key] = colors.Length - 1;
                    else
                        colorAssignments[key] = tmp + 1;
                }
            }

            Bitmap img = null, output = null;
            Graphics g = null;
            ImageAttributes ia = new ImageAttributes();
            try
            {
                img = (Bitmap)Bitmap.FromFile(mapPath);

                var additionalColors = 0;

                // The neutral and ocean entries are added only when the site colors are not
                // transparent, so the array length matches the entries filled below.
                if (standardNeutral.ToArgb() != Color.Transparent.ToArgb())
                    additionalColors++;
                if (standardOcean.ToArgb() != Color.Transparent.ToArgb())
                    additionalColors++;

                var remap = new ColorMap[mapColors.Count + additionalColors];
                i = 0;
                foreach (string col in mapColors.Keys)
                {
                    remap[i] = new ColorMap();
                    remap[i].OldColor = mapColors[col];
                    // Looks up a palette entry for each bucket; this relies on the map palette
                    // holding at least as many colors as the highest index assigned.
                    remap[i].NewColor = colors[Convert.ToInt32(colorAssignments[col])];
                    i++;
                }

                if (standardNeutral.ToArgb() != Color.Transparent.ToArgb())
                {
                    remap[i] = new ColorMap();
                    remap[i].OldColor = neutralColor;
                    remap[i].NewColor = standardNeutral;
                    i++;
                }
                if (standardOcean.ToArgb() != Color.Transparent.ToArgb())
                {
                    remap[i] = new ColorMap();
                    remap[i].OldColor = oceanColor;
                    remap[i].NewColor = standardOcean;
                    i++;
                }

                if (remap.Length > 0)
                {
                    ia.SetRemapTable(remap);
                }

                // Fits the map into 620x320 while keeping its aspect ratio. For example, a
                // 1000x400 image scales by 0.62 to 620x248.
                double width = 620;
                double height = 320;
                double wFactor = width / img.Width;
                double hFactor = height / img.Height;

                int newWidth,
                newHeight;

                if (wFactor < hFactor)
                {
                    newWidth = (int)(img.Width * (wFactor));
                    newHeight = (int)(img.Height * (wFactor));
                }
                else
                {
                    newWidth = (int)(img.Width * (hFactor));
                    newHeight = (int)(img.Height * (hFactor));
                }


                // Adds 20 extra pixel rows under the map as a white strip for the legend.
                output = new Bitmap(newWidth, newHeight + 20);

                g = Graphics.FromImage(output);
                g.InterpolationMode = InterpolationMode.HighQualityBilinear;
                g.DrawImage(img, new Rectangle(0, 0, newWidth, newHeight), 0, 0, img.Width, img.Height,
                    GraphicsUnit.Pixel, ia);
                g.FillRectangle(new SolidBrush(Color.White), 0, newHeight, newWidth, 20);

                i = 0;
                foreach (Color col in colors)
                {
                    // Each swatch is 15x10, placed at an equal share of the width inside a
                    // 10-pixel margin, with its label 20 pixels to the right.
                    g.FillRectangle(new SolidBrush(col), 10 + ((newWidth - 20) * i / colors.Length), newHeight + 5, 15, 10);
                    g.DrawRectangle(new Pen(Color.Black), 10 + ((newWidth - 20) * i / colors.Length), newHeight + 5, 15, 10);
                    var bandwidthString = "";
                    if (i == 0)
                    {
                        if (YVal.ToLower() == "bandwidth")
                        {
                            // Units are chosen by the largest total; for example, 150000 bandwidth
                            // picks the megabyte label.
                            if (minVal >= 100000000)
                            {
                                bandwidthString = " " + ResourceManager.GetGlobalResourceString("@Abrev_Gigabyte");
                            }
                            else if (minVal >= 100000)
                            {
                                bandwidthString = " " + ResourceManager.GetGlobalResourceString("@Abrev_MegaByte");
                            }
                            else
                            {
                                bandwidthString = " " + ResourceManager.GetGlobalResourceString("@Abrev_KiloByte");
                            }
                        }
                        else if (YVal.ToLower() == "bandwidthmb")
                        {
                            bandwidthString = " " + ResourceManager.GetGlobalResourceString("@Abrev_MegaByte");
                        }

                        var start = (int)((minVal - maxVal + 1) * i / colors.Length);
                        var end = (int)(((minVal - maxVal + 1) * (i + 1) / colors.Length) - 1);
                        // The first legend entry always reads "0" plus the unit; start and end are
                        // computed but not shown.
                        g.DrawString(string.Format("0{1}", start, bandwidthString), new Font("arial", 10f, GraphicsUnit.Pixel), new SolidBrush(Color.Black), 10 + ((newWidth - 20) * i / colors.Length) + 20, newHeight + 5);
                    }
                    else
                    {
                        int start, end;

                        // Ranges run from one past the previous threshold to the next. The last
                        // one ends at the largest total, so with thresholds 10, 17, 25, 32 and
                        // largest 40 they are 10-17, 18-25, 26-32 and 33-40.
                        if (i == 1)
                            start = numbers[i];
                        else
                            start = numbers[i] + 1;

                        if (i == colors.Length - 1)
                            end = (int)(minVal);
                        else
                            end = numbers[i + 1];

                        if (YVal.ToLower() == "bandwidthmb")
                        {
                            bandwidthString = " " + ResourceManager.GetGlobalResourceString("@Abrev_MegaByte");
                        }
                        else if (minVal >= 100000000)
                        {
                            if (YVal.ToLower() == "bandwidth")
                            {
                                bandwidthString = " " + ResourceManager.GetGlobalResourceString("@Abrev_GigaByte");
                            }
                            else
                            {
                                bandwidthString = " " + ResourceManager.GetGlobalResourceString("@Abrev_Millions");
                            }
                            // Large scales divide both ends by a million, or by a thousand below,
                            // to match the Millions or Thousands label. Integer division can make
                            // neighboring ranges print the same numbers.
                            start = start / 1000000;
                            end = end / 1000000;
                        }
                        else if (minVal >= 100000)
                        {
                            if (YVal.ToLower() == "bandwidth")
                            {
                                bandwidthString = " " + ResourceManager.GetGlobalResourceString("@Abrev_MegaByte");
                            }
                            else
                            {
                                bandwidthString = " " + ResourceManager.GetGlobalResourceString("@Abrev_Thousands");
                            }
                            start = start / 1000;
                            end = end / 1000;
                        }
                        else if (YVal.ToLower() == "bandwidth")
                        {
                            bandwidthString = " " + ResourceManager.GetGlobalResourceString("@Abrev_KiloByte");
                        }
                        g.DrawString(string.Format("{0:N0} - {1:N0}{2}", start, end, bandwidthString), new Font("arial", 10f, GraphicsUnit.Pixel), new SolidBrush(Color.Black), 10 + ((newWidth - 20) * i / colors.Length) + 20, newHeight + 5);
                    }
                    i++;
                }

                // A new GUID name keeps concurrent renders from overwriting each other's files.
                var fileName = Guid.NewGuid().ToString() + ".png";

                OutputPng(output, WebSiteConstants.PhysicalChartImagesPath + fileName);

                return fileName;
            }
            finally
            {
                // The bitmaps, graphics and image attributes are released whether or not saving
                // succeeded.
                if (g != null)
                    g.Dispose();
                if (img != null)
                    img.Dispose();
                if (output != null)
                    output.Dispose();
                ia.Dispose();
            }
        }

        protected static void OutputPng(Bitmap bmp, string filename)
        {
            bmp.Save(filename, ImageFormat.Png);
        }

        protected static void OutputJpegWithQualitySetting(Bitmap bmp, string filename, long quality)
        {

            // GDI+ treats the quality parameter as a 0 to 100 scale, with higher values giving
            // less compression.
            var encParms = new EncoderParameters(1);
            encParms.Param[0] = new EncoderParameter(Encoder.Quality, quality);
            var info = GetEncoderInfo("image/jpeg");
            bmp.Save(filename, info, encParms);
        }

        protected static ImageCodecInfo GetEncoderInfo(String mimetype)
        {
            // Once an encoder has been found it is cached, and every later call returns it without
            // scanning, whatever MIME type is passed.
            if (cachedCodecInfo != null)
            {
                return cachedCodecInfo;
            }
            var encoders = ImageCodecInfo.GetImageEncoders();
            for (var i = 0; i < encoders.Length; i++)
            {
                // The MIME match ignores case. If no installed encoder matches, null is returned
                // and nothing is cached.
                if (String.Compare(encoders[i].MimeType, mimetype, true) == 0)
                {
                    cachedCodecInfo = encoders[i];
                    return encoders[i];
                }
            }
            return null;
        }
    }
}
