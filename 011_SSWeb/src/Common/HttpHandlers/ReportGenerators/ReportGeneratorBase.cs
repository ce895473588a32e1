/*
 * Turns a report item's columns and rows into a PNG file on disk and returns the file's path.
 * RenderChartFile picks the route: ordinary chart types are drawn by HyperChartControl, while
 * "geo" charts go to GenerateMap. GenerateMap loads and caches a per-region map config, sums row
 * values per map region, ranks the regions into color buckets, recolors a source map bitmap and
 * draws a legend strip under it. The palettes are static and loaded lazily from ReportColors.xml
 * by FillColorArrays, which every color property getter calls first.
 */
namespace SSWeb.Common.HttpHandlers.ReportGenerators
{
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Drawing.Imaging;
	using System.Globalization;
	using System.IO;
	using System.Linq;
	using System.Web;
	using System.Xml.Linq;
	using EvbeDex.Common.ExtensionMethods;
	using EvbeDex.Common.Reporting.Charts;
	using EvbeDex.Web;
	using SSWeb.Common.HttpHandlers.JsonObjects;
	using SSWeb.HelperClasses;
	using SSWeb.HelperClasses.Files;

	public class ReportGeneratorBase
	{
		/// <summary>
		///   Loaded map color files
		/// </summary>
		private static readonly Dictionary<string, MapConfigFile> MapConfigFiles = new Dictionary<string, MapConfigFile>();

		/// <summary>
		///   Default color set
		/// </summary>
		private static Color[] _standardColors;

		/// <summary>
		///   Map color set
		/// </summary>
		private static Color[] _mapColors;

		/// <summary>
		///   Map neutral
		/// </summary>
		private static Color _mapNeutralColor;

		/// <summary>
		///   Map ocean
		/// </summary>
		private static Color _mapOceanColor;

		/// <summary>
		///   If color values have been read
		/// </summary>
		private static bool _colorsLoaded;

		/// <summary>
		/// Renders the specified report
		/// </summary>
		/// <param name="context"></param>
		/// <param name="generatedReport"></param>
		public virtual void RenderReport(HttpContext context, ReportHandlerResult generatedReport)
		{
			// Do nothing
		}

		/// <summary>
		/// Renders the specified report item
		/// </summary>
		/// <param name="reportItem"></param>
		/// <param name="widthInPixels"></param>
		/// <param name="fontSizeMultiplier"></param>
		/// <returns></returns>
		public static string RenderChartFile(ReportHandlerResult.ReportItem reportItem, int widthInPixels = 620, float fontSizeMultiplier = 1.0F)
		{
			// Geographic charts need at least two visible columns, and the second visible one
			// supplies the plotted value. The region code is matched case-insensitively to a map
			// ID, so "150" becomes EUROPE and loads EUROPEConfig.xml; any other or null region
			// falls back to World.
			if (reportItem.Chart.ChartType == "geo")
			{
				if (reportItem.Columns.Count(p => p.visible) > 1)
				{
					string regionType = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) { { "002", "AFRICA" }, { "142", "ASIA" }, { "150", "EUROPE" }, { "021", "NORTHAMERICA" }, { "005", "SOUTHAMERICA" }, { "009", "OCEANIA" }, { "CA", "CANADA" }, { "US", "US" } }.GetValueOrDefault(reportItem.Chart.GeographicRegion ?? "") ?? "World";

					var yProp = reportItem.Columns.Where(p => p.visible).Skip(1).First();
					return GenerateMap(regionType, yProp.id, yProp.label, reportItem, widthInPixels);
				}
				// With fewer than two visible columns no map is drawn.
				return null;
			}

			// Height is a third of the width, using integer division, so the default 620 gives a
			// 620x206 chart.
			var c = new HyperChartControl
			{
				FontSizeMultiplier = fontSizeMultiplier,
				LineSizeMultiplier = 2.0F,
				UseSecondaryAxis = false,
				ChartDimensions = new Size(widthInPixels, widthInPixels/3)
			};

			// Get index info
			var indexLabel = -1;
			// The first non-number column, visible or not, becomes the label axis, and every other
			// visible number column becomes a series. For example, columns [date, hits, hidden
			// bytes] give label index 0 and value indexes [1].
			var indexValues = new List<int>();
			for (var i = 0; i < reportItem.Columns.Count; i++)
			{
				var col = reportItem.Columns[i];
				if (indexLabel == -1 && col.type != ReportDataColumnProperties.ColumnTypes.number)
					indexLabel = i;
				else if (col.type == ReportDataColumnProperties.ColumnTypes.number && col.visible)
					indexValues.Add(i);
			}

			// Determine chart type
			System.Web.UI.DataVisualization.Charting.SeriesChartType chartType;
			switch (reportItem.Chart.ChartType)
			{
				case "line":
					chartType = System.Web.UI.DataVisualization.Charting.SeriesChartType.Spline;
					break;

				case "area":
					chartType = System.Web.UI.DataVisualization.Charting.SeriesChartType.Area;
					break;

				case "column":
					chartType = System.Web.UI.DataVisualization.Charting.SeriesChartType.Column;
					break;

				case "pie":
					chartType = System.Web.UI.DataVisualization.Charting.SeriesChartType.Pie;
					// A pie chart shows a single series, so only the first value column is kept.
					if (indexValues.Count > 1)
						indexValues = new List<int> { indexValues[0] };
					break;

				case "geo":
					return null;

				// Unknown chart types produce no file.
				default:
					return null;
			}

			// A chart needs both a label column and at least one value column.
			if (indexValues.Count == 0 || indexLabel == -1)
				return null;

			foreach (var yVal in indexValues)
			{
				var index = yVal;
				var yProp = reportItem.Columns[index];

				c.AddSeries(chartType, yProp.label, yProp.label, reportItem.Rows, p => p.DataPoints[indexLabel].FormattedValue ?? p.DataPoints[indexLabel].RawValue, p => Convert.ToDouble(p.DataPoints[index].RawValue));
			}

			// Output image to disk and return file path
			var imageOutputFile = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Temp", Guid.NewGuid().ToString("n") + ".png");
			// The image goes under App_Data/Temp with a random GUID name, so concurrent renders
			// never share a file.
			c.RenderToSpecificFile(imageOutputFile);
			return imageOutputFile;
		}


		/// <summary>
		///   Generate Map
		/// </summary>
		/// <param name="mapID"></param>
		/// <param name="yVal"></param>
		/// <param name="yValName"></param>
		/// <returns></returns>
		public static string GenerateMap(string mapID, string yVal, string yValName, ReportHandlerResult.ReportItem reportItem, int widthInPixels)
		{
			// The map must fit inside a box as wide as the request and half as tall.
			var colors = MapColors;

			double maxWidth = widthInPixels;
			var maxHeight = widthInPixels / 2.0;

			// A value column whose id contains "bandwidth" gets byte-unit abbreviations in the
			// legend instead of thousands, millions and billions.
			var bytesGraph = yVal.ContainsInvariant("bandwidth");

			var configFilePath = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Reports", "Maps", mapID + "Config.xml");

			MapConfigFile configFile;
			// Config files are cached by full path. The cache is read, and on a miss the file is
			// loaded and stored, under the lock.
			using (MapConfigFiles.FullLock())
			{
				if ((configFile = MapConfigFiles.GetValueOrDefault(configFilePath)) == null)
				{
					configFile = MapConfigFile.Load(configFilePath);
					MapConfigFiles[configFilePath] = configFile;
				}
			}

			if (configFile == null)
				return null;

			// Every color in the config's source map becomes a point named by its key. It starts
			// at neutral color and zero value, so regions without data stay neutral.
			var pointInfo = configFile.SourceColorMap.Select(v => new MapPointInfo
			                                                      {
			                                                      	DestColor = MapNeutralColor,
			                                                      	SourceColor = v.Value,
			                                                      	PointName = v.Key,
			                                                      	PointValue = 0
			                                                      }).ToList();

			var mapCC = reportItem.Columns.FirstOrDefault(p => p.id.EqualsInvariant("CountryCode"));
			var mapCountry = reportItem.Columns.FirstOrDefault(p => p.id.EqualsInvariant("RegionCode"));
			var mapValue = reportItem.Columns.FirstOrDefault(p => p.id.EqualsInvariant(yVal));
			// This returns an empty string, not null, when there is neither a country nor a region
			// column, or when the value column is missing.
			if ((mapCC == null && mapCountry == null) || mapValue == null)
				return "";
			// The index defaults to 0 when the column is absent, but it is only read when the
			// matching column exists.
			var ccIndex = 0;
			for (var i = 0; i < reportItem.Columns.Count; i++)
				if (reportItem.Columns[i] == mapCC)
					ccIndex = i;
			var mapRegionIndex = 0;
			for (var i = 0; i < reportItem.Columns.Count; i++)
				if (reportItem.Columns[i] == mapCountry)
					mapRegionIndex = i;


			var indexValue = 0;
			for (var i = 0; i < reportItem.Columns.Count; i++)
				if (reportItem.Columns[i] == mapValue)
					indexValue = i;


			// Each row adds its value to the point matching its country code and also to the point
			// matching its region code, so one row can feed two points. Names with no point in the
			// config are ignored.
			foreach (var h in reportItem.Rows)
			{
				var yValue = Convert.ToInt64(h.DataPoints[indexValue].RawValue);
				if (mapCC != null)
				{
					var newCC = h.DataPoints[ccIndex].RawValue;
					var newPointInfo = pointInfo.FirstOrDefault(p => p.PointName.EqualsInvariant(newCC));
					if (newPointInfo != null)
						newPointInfo.PointValue += yValue;
				}

				if (mapCountry != null)
				{
					var newCCountry = h.DataPoints[mapRegionIndex].RawValue;
					var newPointInfo = pointInfo.FirstOrDefault(p => p.PointName.EqualsInvariant(newCCountry));
					if (newPointInfo != null)
						newPointInfo.PointValue += yValue;
				}
			}

			// Remove zeroed info points
			var pointinfoF = pointInfo.Where(p => p.PointValue > 0);

			var transColors = new List<ColorMap>();
			var totalPoints = pointinfoF.Count();
			var current = 0;
			long last = 0;
			var formattedVal = "0";

			// Transpose HEAT colors to folors
			foreach (var item in pointinfoF.OrderBy(p => p.PointValue))
			{
				// Points are ranked by ascending value into equal-sized buckets, so the largest
				// values get the last colors. With 3 colors and 6 points, positions 0–1 get color
				// 0, 2–3 get color 1 and 4–5 get color 2.
				var colorToChange = (int)Math.Floor((current * colors.Length) / (decimal)totalPoints);
				if (colorToChange >= colors.Length)
					colorToChange = colors.Length - 1;

				item.DestColor = colors[colorToChange];
				// Equal values reuse the previous label. GetValueAsString advances last through
				// its ref parameter and must not be called with a value equal to last.
				if (last != item.PointValue)
				{
					formattedVal = bytesGraph ?
									item.GetValueAsString(GlobalStrings.Abrev_KiloByte, GlobalStrings.Abrev_MegaByte, GlobalStrings.Abrev_Gigabyte, ref last) :
									item.GetValueAsString(GlobalStrings.Abrev_Thousands, GlobalStrings.Abrev_Millions, GlobalStrings.Abrev_Billions, ref last);
				}

				item.NumberFormatted = formattedVal;

				current++;
			}


			// A Transparent source color in the config means that color is not remapped.
			if (configFile.SourceNeutralColor.ToArgb() != Color.Transparent.ToArgb())
				transColors.Add(new ColorMap { OldColor = configFile.SourceNeutralColor, NewColor = MapNeutralColor });
			if (configFile.SourceOceanColor.ToArgb() != Color.Transparent.ToArgb())
				transColors.Add(new ColorMap { OldColor = configFile.SourceOceanColor, NewColor = MapOceanColor });

			// All points are remapped, including zero-valued ones, which map to the neutral color.
			transColors.AddRange(pointInfo.Select(item => new ColorMap { OldColor = item.SourceColor, NewColor = item.DestColor }));

			// Map
			using (var attr = new ImageAttributes())
			{
				using (var sImage = (Bitmap)Image.FromFile(Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Reports", "Maps", configFile.ImageFile)))
				{
					if (transColors.Count > 0)
						attr.SetRemapTable(transColors.ToArray());

					// The scale fits the map inside the box and keeps its aspect ratio. A 1000x500
					// image in a 620x310 box scales by 0.62 to 620x310.
					var scale = Math.Min((maxWidth / sImage.Width), (maxHeight / sImage.Height));
					var adjustedSize = ((maxWidth / sImage.Width) < (maxHeight / sImage.Height))
										? new Size((int)(sImage.Width * scale), (int)(sImage.Height * scale))
										: new Size((int)(sImage.Width * scale), (int)(sImage.Height * scale));

					// The 20 extra pixels hold the legend strip below the map.
					using (var bitmap = new Bitmap(adjustedSize.Width, adjustedSize.Height + 20))
					{
						using (var g = Graphics.FromImage(bitmap))
						{
							var f = new Font("arial", 8, GraphicsUnit.Point);
							var fSemiBold = new Font("arial", 8, FontStyle.Bold, GraphicsUnit.Point);
							g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBilinear;
							g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
							g.DrawImage(sImage, new Rectangle(0, 0, adjustedSize.Width, adjustedSize.Height), 0, 0, sImage.Width, sImage.Height, GraphicsUnit.Pixel, attr);

							g.FillRectangle(new SolidBrush(Color.White), 0, adjustedSize.Height, adjustedSize.Width, 20);

							// lx is the legend's vertical position, 3 px into the strip. rx is the
							// right edge of the free space and moves left as entries are drawn.
							var lx = adjustedSize.Height + 3;
							var rx = adjustedSize.Width - 10;
							// Colors are walked from highest bucket to lowest. Each color that was
							// used draws its lowest value's label with a 15x12 swatch left of it,
							// and the next entry starts 10 px further left.
							for (var i = colors.Length - 1; i >= 0; i--)
							{
								var clr = colors[i];

								var p = pointinfoF.OrderBy(pp => pp.PointValue).FirstOrDefault(pp => (pp.DestColor == clr));
								if (p != null && p.NumberFormatted.HasValueTrimmed())
								{
									var dStr = p.NumberFormatted;
									var strSize = g.MeasureString(dStr, f);
									var spotForBar = rx - strSize.Width;
									var barRightEdge = spotForBar - 19;
									g.DrawString(dStr, f, new SolidBrush(Color.Black), spotForBar, lx);
									g.FillRectangle(new SolidBrush(clr), barRightEdge, lx, 15, 12);
									g.DrawRectangle(new Pen(Color.Black), barRightEdge, lx, 15, 12);

									rx = (int)(barRightEdge - 10);
								}
							}

							// The value column's caption goes left of the last legend entry.
							var labelSize = g.MeasureString(yValName, fSemiBold);
							g.DrawString(yValName, fSemiBold, new SolidBrush(Color.FromArgb(51, 51, 51)), rx - labelSize.Width - 6, lx);

							// Map images are written to Constants.PhysicalChartImagesPath, not to
							// the App_Data/Temp folder that other charts use.
							string filename = string.Concat(Guid.NewGuid(), ".png");
							OutputPng(bitmap, Constants.PhysicalChartImagesPath + filename);

							return Constants.PhysicalChartImagesPath + filename;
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
		/// Holds one map region's source color, accumulated value, assigned color and legend label.
		/// </summary>
		private class MapPointInfo
		{
			public string PointName { get; set; }
			public long PointValue { get; set; }
			public Color SourceColor { get; set; }
			public Color DestColor { get; set; }
			public string NumberFormatted { get; set; }

			/// <summary>
			///   Gets the value as an abbreviated string, with only as many decimal places as needed to tell it apart from the last value.
			/// </summary>
			/// <param name="thousands"></param>
			/// <param name="millions"></param>
			/// <param name="billions"></param>
			/// <param name="lastValue"></param>
			/// <returns></returns>
			public string GetValueAsString(string thousands, string millions, string billions, ref long lastValue)
			{
				// The loop adds decimal places until this value and lastValue, shown at the same
				// scale, read differently, or until their scales differ. For 1,250,000 after
				// 1,200,000, "1" and "1.2" still match, while "1.25" differs, so charOpts is 2 and
				// the result is 1.25 plus the millions suffix and "+".
				var charOpts = 0;

				// First determine how many positions in are needed before the divergence
				while (true)
				{
					// The cascading checks leave the largest scale that applies, so 2,500,000,000
					// becomes 2.5 with pointType 1e9.
					var pointType = 1;
					double addValue = PointValue;
					if (addValue >= 1000000000)
					{
						pointType = 1000000000;
						addValue = PointValue / 1000000000.0;
					}
					if (addValue >= 1000000)
					{
						pointType = 1000000;
						addValue = PointValue / 1000000.0;
					}
					if (addValue >= 1000)
					{
						pointType = 1000;
						addValue = PointValue / 1000.0;
					}

					var lastType = 1;
					double lastAddVal = lastValue;
					if (lastAddVal >= 1000000000)
					{
						lastType = 1000000000;
						lastAddVal = lastValue / 1000000000.0;
					}
					if (lastAddVal >= 1000000)
					{
						lastType = 1000000;
						lastAddVal = lastValue / 1000000.0;
					}
					if (lastAddVal >= 1000)
					{
						lastType = 1000;
						lastAddVal = lastValue / 1000.0;
					}

					// Values at different scales already read differently through their suffixes,
					// so no decimals are needed.
					if (lastType != pointType)
						break;

					var addFormatted = FormatNumberNoRounding(addValue, charOpts);
					var lastFormatted = FormatNumberNoRounding(lastAddVal, charOpts);

					if (addFormatted != lastFormatted)
						break;

					charOpts++;
				}

				// The caller's last value is updated here for the next comparison.
				lastValue = PointValue;
				if (PointValue >= 1000000000)
					return string.Format("{0}{1}+", FormatNumberNoRounding(PointValue / 1000000000.0, charOpts), billions);
				if (PointValue >= 1000000)
					return string.Format("{0}{1}+", FormatNumberNoRounding(PointValue / 1000000.0, charOpts), millions);
				if (PointValue >= 1000)
					return string.Format("{0}{1}+", FormatNumberNoRounding(PointValue / 1000.0, charOpts), thousands);
				return string.Format("{0}{1}+", FormatNumberNoRounding(PointValue, charOpts), "");
			}

			/// <summary>
			///   Formats a number, don't round just truncate.
			/// </summary>
			/// <param name="val"></param>
			/// <param name="positions"></param>
			/// <returns></returns>
			private string FormatNumberNoRounding(double val, int positions)
			{
				string retVal;
				// "n9" gives nine decimals with the current culture's separators. Cutting the
				// string therefore truncates instead of rounding: 1.25 with 1 position becomes
				// "1.2".
				var withNoCommas = val.ToString("n9");

				var posOfDecimal = withNoCommas.IndexOf(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator);
				if (posOfDecimal == -1)
				{
					retVal = withNoCommas;
				}
				else
				{
					var newEndPos = posOfDecimal + CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator.Length + positions;
					// When more places are asked for than exist, the whole string is kept.
					retVal = newEndPos > withNoCommas.Length ? withNoCommas : withNoCommas.Substring(0, newEndPos);
				}
				// With 0 positions the cut leaves a bare separator, as in "1.", so it is removed.
				if (retVal.EndsWith(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator))
					retVal = retVal.Substring(0, retVal.Length - CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator.Length);
				return retVal;
			}
		}

		/// <summary>
		///   Standard color set
		/// </summary>
		protected static Color[] StandardColors
		{
			get
			{
				// Reading any palette property first triggers the one-time load from XML.
				FillColorArrays();
				return _standardColors;
			}
			set { _standardColors = value; }
		}

		/// <summary>
		///   Map color set
		/// </summary>
		private static Color[] MapColors
		{
			get
			{
				FillColorArrays();
				return _mapColors;
			}
			set { _mapColors = value; }
		}

		/// <summary>
		///   Map neutral
		/// </summary>
		private static Color MapNeutralColor
		{
			get
			{
				FillColorArrays();
				return _mapNeutralColor;
			}
			set { _mapNeutralColor = value; }
		}

		/// <summary>
		///   Map ocean
		/// </summary>
		private static Color MapOceanColor
		{
			get
			{
				FillColorArrays();
				return _mapOceanColor;
			}
			set { _mapOceanColor = value; }
		}

		/// <summary>
		///   Fills the color arrays with user set map colors
		/// </summary>
		private static void FillColorArrays()
		{
			// If the root element is not ChartTemplate, nothing is assigned, but the flag is still
			// set so the file is not read again.
			if (_colorsLoaded)
				return;

			// Read in color file for the web version
			var reportColorXml = XDocument.Load(Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Reports", "ReportColors.xml"));
			var chartTemplate = reportColorXml.Element("ChartTemplate");
			if (chartTemplate != null)
			{
				// Colors are HTML color strings read in document order. Entries with empty values
				// are skipped, and the MapColor order sets the buckets from lowest to highest
				// value.
				StandardColors = chartTemplate.Elements("Color")
					.Select(c => c.Attribute("value"))
					.Where(p => !string.IsNullOrEmpty(p.Value))
					.Select(p => p.Value)
					.Select(ColorTranslator.FromHtml)
					.ToArray();

				MapColors = chartTemplate.Elements("MapColor")
						.Select(c => c.Attribute("value"))
					.Where(p => !string.IsNullOrEmpty(p.Value))
					.Select(p => p.Value)
						.Select(ColorTranslator.FromHtml)
						.ToArray();

				// Defaults
				MapOceanColor = Color.Blue;
				// Ocean defaults to blue and neutral to gray unless the XML gives a value
				// attribute.
				var oceanColorElement = chartTemplate.Element("MapColorOcean");
				if (oceanColorElement != null)
				{
					var atr = oceanColorElement.Attribute("value");
					if (atr != null)
						MapOceanColor = ColorTranslator.FromHtml(atr.Value);
				}

				MapNeutralColor = Color.Gray;
				var neutralColorElement = chartTemplate.Element("MapColorNeutral");
				if (neutralColorElement != null)
				{
					var atr = neutralColorElement.Attribute("value");
					if (atr != null)
						MapNeutralColor = ColorTranslator.FromHtml(atr.Value);
				}
			}
			_colorsLoaded = true;
		}
	}
}
