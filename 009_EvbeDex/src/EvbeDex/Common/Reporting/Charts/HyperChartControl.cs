/*
 * Gathers series from caller rows through AddSeries and draws them when RenderToFile or
 * RenderToSpecificFile is called. Each AddSeries call turns the rows into label/value points at
 * once, so later changes to the rows do not reach the chart. Render paints a white bitmap, then
 * draws a pie when the first series is Pie or Doughnut and an axes chart of all series otherwise.
 * Colours cycle through SeriesColors, and Dispose only empties the series list.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Drawing.Text;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Web.UI.DataVisualization.Charting;

namespace EvbeDex.Common.Reporting.Charts
{
	/// <summary>
	/// Draws report charts (line, area, column and pie) to PNG files with System.Drawing.
	/// </summary>
	public class HyperChartControl : IDisposable
	{
		/// <summary>
		/// Describes one series taken from a set of rows: one label per row and one series per data
		/// function. With MaxRows above 0 the rows after the first MaxRows are summed, together with
		/// TotalOfOtherRowsNotPassed, into one last point labelled OtherItemsText.
		/// </summary>
		public class SeriesDataDefinition<T>
		{
			public SeriesChartType ChartType { get; set; }
			public IEnumerable<T> DataSet { get; set; }
			public int MaxRows { get; set; }
			public string OtherItemsText { get; set; }
			public Func<T, string> LabelFunc { get; set; }
			public string SeriesName { get; set; }
			public string SeriesUnits { get; set; }
			public List<Func<T, double>> DataFuncs { get; set; }
			public double TotalOfOtherRowsNotPassed { get; set; }
		}

		private class ChartSeries
		{
			public SeriesChartType ChartType;
			public string Name;
			public string Units;
			public List<KeyValuePair<string, double>> Points = new List<KeyValuePair<string, double>>();
		}

		private readonly List<ChartSeries> series = new List<ChartSeries>();

		public HyperChartControl()
		{
			SeriesColors = new[] { Color.FromArgb(65, 140, 240), Color.FromArgb(252, 180, 65), Color.FromArgb(224, 64, 10), Color.FromArgb(5, 100, 146), Color.FromArgb(191, 191, 191), Color.FromArgb(26, 59, 105) };
			ChartDimensions = new Size(620, 220);
			FontSizeMultiplier = 1.0F;
			LineSizeMultiplier = 1.0F;
		}

		public Color[] SeriesColors { get; set; }

		public Size ChartDimensions { get; set; }

		/// <summary>
		/// Gives each column or pie slice its own colour instead of one colour per series.
		/// </summary>
		public bool UniqueColorsPerPoint { get; set; }

		public float FontSizeMultiplier { get; set; }

		public float LineSizeMultiplier { get; set; }

		/// <summary>
		/// Scales the second and later series on their own axis, drawn on the right.
		/// </summary>
		public bool UseSecondaryAxis { get; set; }

		public void AddSeries<T>(SeriesDataDefinition<T> definition)
		{
			// The rows are read once so that the labels and every data function see the same rows;
			// a null label function or a null label gives an empty label.
			List<T> rows = (definition.DataSet ?? Enumerable.Empty<T>()).ToList();
			List<string> labels = rows.Select(r => definition.LabelFunc == null ? "" : definition.LabelFunc(r) ?? "").ToList();
			var funcs = definition.DataFuncs ?? new List<Func<T, double>>();
			// Each data function becomes one series with the same name and labels. Example:
			// MaxRows 3, values 5,4,3,2,1 and TotalOfOtherRowsNotPassed 10 give the points 5, 4, 3
			// and an other point of 13.
			for (int f = 0; f < funcs.Count; f++)
			{
				var s = new ChartSeries { ChartType = definition.ChartType, Name = definition.SeriesName, Units = definition.SeriesUnits };
				double other = definition.TotalOfOtherRowsNotPassed;
				// A non-zero carried total adds the other point even when no row lies past
				// MaxRows, but only while MaxRows is above 0.
				bool hasOther = other != 0;
				for (int i = 0; i < rows.Count; i++)
				{
					double v = funcs[f](rows[i]);
					if (definition.MaxRows > 0 && i >= definition.MaxRows)
					{
						other += v;
						hasOther = true;
					}
					else
						s.Points.Add(new KeyValuePair<string, double>(labels[i], v));
				}
				if (definition.MaxRows > 0 && hasOther)
					s.Points.Add(new KeyValuePair<string, double>(definition.OtherItemsText ?? "", other));
				series.Add(s);
			}
		}

		public void AddSeries<T>(SeriesChartType chartType, string seriesName, string seriesUnits, IEnumerable<T> dataSet, Func<T, object> labelFunc, Func<T, double> dataFunc)
		{
			// Wraps the one-function form; the label object becomes text in the current culture.
			AddSeries(new SeriesDataDefinition<T>
			{
				ChartType = chartType,
				SeriesName = seriesName,
				SeriesUnits = seriesUnits,
				DataSet = dataSet,
				LabelFunc = r => Convert.ToString(labelFunc(r), CultureInfo.CurrentCulture),
				DataFuncs = new List<Func<T, double>> { dataFunc }
			});
		}

		/// <summary>
		/// Draws the chart to a new PNG file in the folder and returns the file's name.
		/// </summary>
		public string RenderToFile(string folder)
		{
			// A fresh GUID name keeps each render from overwriting an earlier file in the folder.
			string name = Guid.NewGuid().ToString("n") + ".png";
			RenderToSpecificFile(Path.Combine(folder, name));
			return name;
		}

		public void RenderToSpecificFile(string fileName)
		{
			string dir = Path.GetDirectoryName(fileName);
			// A bare file name has no folder part, so nothing is created and the file goes to the
			// current directory.
			if (!string.IsNullOrEmpty(dir))
				Directory.CreateDirectory(dir);
			using (Bitmap bmp = Render())
				bmp.Save(fileName, ImageFormat.Png);
		}

		private Bitmap Render()
		{
			// Dimensions below 50 pixels are raised to 50.
			int width = Math.Max(ChartDimensions.Width, 50), height = Math.Max(ChartDimensions.Height, 50);
			Bitmap bmp = new Bitmap(width, height);
			using (System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(bmp))
			using (Font font = new Font(FontFamily.GenericSansSerif, 8F * FontSizeMultiplier))
			{
				g.SmoothingMode = SmoothingMode.AntiAlias;
				g.TextRenderingHint = TextRenderingHint.AntiAlias;
				g.Clear(Color.White);
				// With no series the result is a blank white image.
				if (series.Count == 0)
					return bmp;
				// Only the first series chooses the chart kind; a pie draws that series alone.
				if (series[0].ChartType == SeriesChartType.Pie || series[0].ChartType == SeriesChartType.Doughnut)
					DrawPie(g, font, series[0], new Rectangle(0, 0, width, height));
				else
					DrawAxesChart(g, font, new Rectangle(0, 0, width, height));
			}
			return bmp;
		}

		private Color ColorAt(int i)
		{
			// The index wraps around the palette, so with six colours the seventh item takes the
			// first colour. A null or empty palette falls back to a single colour.
			Color[] colors = SeriesColors != null && SeriesColors.Length > 0 ? SeriesColors : new[] { Color.SteelBlue };
			return colors[i % colors.Length];
		}

		private void DrawPie(System.Drawing.Graphics g, Font font, ChartSeries s, Rectangle area)
		{
			// Negative values count as zero in the total and in each slice.
			double total = s.Points.Sum(p => Math.Max(p.Value, 0));
			int legendWidth = area.Width / 3;
			// The pie fits in two thirds of the width, less 10 pixels, and the legend takes the
			// last third. Example: 620x220 gives a legend width of 206 and a pie size of min(414,
			// 220) - 10 = 210.
			int size = Math.Min(area.Width - legendWidth, area.Height) - 10;
			Rectangle pie = new Rectangle(area.X + 5, area.Y + (area.Height - size) / 2, size, size);
			// Slices begin at the top and run clockwise, each starting where the previous one
			// ended.
			float start = -90;
			float lineHeight = font.GetHeight(g) + 2;
			for (int i = 0; i < s.Points.Count; i++)
			{
				float sweep = total <= 0 ? 0 : (float)(Math.Max(s.Points[i].Value, 0) / total * 360);
				using (Brush b = new SolidBrush(ColorAt(i)))
				{
					if (sweep > 0)
						g.FillPie(b, pie, start, sweep);
					float y = area.Y + 5 + i * lineHeight;
					g.FillRectangle(b, pie.Right + 10, y + 2, lineHeight - 4, lineHeight - 4);
				}
				// The legend share is value over total; for example, 50 of 200 shows 25 percent.
				string text = string.Format(CultureInfo.CurrentCulture, "{0} ({1:P0})", s.Points[i].Key, total <= 0 ? 0 : s.Points[i].Value / total);
				g.DrawString(text, font, Brushes.Black, pie.Right + 10 + lineHeight, area.Y + 5 + i * lineHeight);
				start += sweep;
			}
			// A doughnut is a white disc of half the pie's diameter painted over the centre.
			if (s.ChartType == SeriesChartType.Doughnut)
				g.FillEllipse(Brushes.White, pie.X + size / 4, pie.Y + size / 4, size / 2, size / 2);
		}

		private void DrawAxesChart(System.Drawing.Graphics g, Font font, Rectangle area)
		{
			// The secondary axis needs at least two series; otherwise one scale covers all of
			// them.
			bool secondary = UseSecondaryAxis && series.Count > 1;
			double max1 = NiceMax(series.Take(secondary ? 1 : series.Count));
			double max2 = secondary ? NiceMax(series.Skip(1)) : max1;
			// Labels come from the series with the most points, so shorter series leave later
			// slots empty.
			List<string> labels = series.OrderByDescending(s => s.Points.Count).First().Points.Select(p => p.Key).ToList();
			float lineHeight = font.GetHeight(g);
			// The margins are sized to fit the widest axis value text.
			float left = g.MeasureString(FormatValue(max1), font).Width + 8;
			float right = secondary ? g.MeasureString(FormatValue(max2), font).Width + 8 : 10;
			// Extra top room holds the legend, which is drawn only when there are several series.
			float top = series.Count > 1 ? lineHeight + 8 : 8;
			RectangleF plot = new RectangleF(area.X + left, area.Y + top, area.Width - left - right, area.Height - top - lineHeight - 10);
			// An image too small for the margins keeps only its background.
			if (plot.Width <= 0 || plot.Height <= 0)
				return;

			using (Pen grid = new Pen(Color.Gainsboro))
				for (int i = 0; i <= 4; i++)
				{
					// Draws five grid lines, at 0, 1/4, 1/2, 3/4 and the full scale.
					float y = plot.Bottom - plot.Height * i / 4;
					g.DrawLine(grid, plot.Left, y, plot.Right, y);
					g.DrawString(FormatValue(max1 * i / 4), font, Brushes.DimGray, area.X + 2, y - lineHeight / 2);
					if (secondary)
						g.DrawString(FormatValue(max2 * i / 4), font, Brushes.DimGray, plot.Right + 4, y - lineHeight / 2);
				}
			g.DrawLine(Pens.Gray, plot.Left, plot.Bottom, plot.Right, plot.Bottom);

			int count = Math.Max(labels.Count, 1);
			float slot = plot.Width / count;
			// Only every n-th label is drawn. n is the widest label plus 6 pixels, divided by the
			// slot width and rounded up; for example, 60-pixel labels in 25-pixel slots draw every
			// third label.
			int every = Math.Max(1, (int)Math.Ceiling(labels.Select(l => g.MeasureString(l, font).Width + 6).DefaultIfEmpty(0).Max() / slot));
			for (int i = 0; i < labels.Count; i += every)
			{
				SizeF size = g.MeasureString(labels[i], font);
				g.DrawString(labels[i], font, Brushes.DimGray, plot.Left + slot * i + (slot - size.Width) / 2, plot.Bottom + 3);
			}

			// Column series share each slot side by side: after a 10% gap, 80% of the slot is
			// split among the column series.
			int columns = series.Count(s => s.ChartType == SeriesChartType.Column);
			int column = 0;
			for (int si = 0; si < series.Count; si++)
			{
				ChartSeries s = series[si];
				double max = secondary && si > 0 ? max2 : max1;
				// Point i sits at the centre of slot i, and its height is scaled by its own axis
				// maximum; negative values sit on the baseline.
				Func<int, PointF> at = i => new PointF(plot.Left + slot * (i + 0.5F), plot.Bottom - (float)(Math.Max(s.Points[i].Value, 0) / max * plot.Height));
				if (s.ChartType == SeriesChartType.Column)
				{
					float barWidth = slot * 0.8F / columns;
					for (int i = 0; i < s.Points.Count; i++)
						using (Brush b = new SolidBrush(ColorAt(UniqueColorsPerPoint ? i : si)))
						{
							PointF p = at(i);
							g.FillRectangle(b, plot.Left + slot * i + slot * 0.1F + barWidth * column, p.Y, barWidth, plot.Bottom - p.Y);
						}
					// Moves the next column series one bar width to the right within each slot.
					column++;
					continue;
				}
				PointF[] points = Enumerable.Range(0, s.Points.Count).Select(at).ToArray();
				if (points.Length == 0)
					continue;
				bool curve = s.ChartType == SeriesChartType.Spline || s.ChartType == SeriesChartType.SplineArea;
				// An area fill needs two points. The path follows the line, drops to the baseline
				// and returns to the first point, and it is filled half-transparent before the
				// line is drawn over it.
				if ((s.ChartType == SeriesChartType.Area || s.ChartType == SeriesChartType.SplineArea) && points.Length > 1)
					using (GraphicsPath path = new GraphicsPath())
					using (Brush b = new SolidBrush(Color.FromArgb(160, ColorAt(si))))
					{
						if (curve) path.AddCurve(points, 0.5F); else path.AddLines(points);
						path.AddLine(points[points.Length - 1], new PointF(points[points.Length - 1].X, plot.Bottom));
						path.AddLine(new PointF(points[points.Length - 1].X, plot.Bottom), new PointF(points[0].X, plot.Bottom));
						path.CloseFigure();
						g.FillPath(b, path);
					}
				using (Pen pen = new Pen(ColorAt(si), 1.5F * LineSizeMultiplier))
				{
					// A single point is drawn as a small circle, because a line needs two points.
					if (points.Length == 1)
						g.DrawEllipse(pen, points[0].X - 2, points[0].Y - 2, 4, 4);
					else if (curve)
						g.DrawCurve(pen, points, 0.5F);
					else
						g.DrawLines(pen, points);
				}
			}

			// The legend runs along the top, with one coloured square and name per series.
			if (series.Count > 1)
			{
				float x = plot.Left;
				for (int si = 0; si < series.Count; si++)
				{
					using (Brush b = new SolidBrush(ColorAt(si)))
						g.FillRectangle(b, x, area.Y + 4, lineHeight - 2, lineHeight - 2);
					string text = series[si].Name ?? "";
					g.DrawString(text, font, Brushes.Black, x + lineHeight, area.Y + 2);
					// Each entry moves the next one right by the square, the text width and a
					// 10-pixel gap.
					x += lineHeight + g.MeasureString(text, font).Width + 10;
				}
			}
		}

		/// <summary>
		/// The largest value of the series rounded up to 1, 2, 2.5 or 5 times a power of ten.
		/// </summary>
		private static double NiceMax(IEnumerable<ChartSeries> list)
		{
			// Example: a maximum of 370 gives a power of 100 and tries 100, 200, 250 and 500, so
			// it returns 500. A zero, negative, NaN or infinite maximum gives 1, which keeps the
			// scaling from dividing by zero.
			double max = list.SelectMany(s => s.Points).Select(p => p.Value).DefaultIfEmpty(0).Max();
			if (max <= 0 || double.IsNaN(max) || double.IsInfinity(max))
				return 1;
			double power = Math.Pow(10, Math.Floor(Math.Log10(max)));
			foreach (double step in new[] { 1, 2, 2.5, 5, 10 })
				if (step * power >= max)
					return step * power;
			return 10 * power;
		}

		private static string FormatValue(double v)
		{
			// Whole numbers and values of 10 or more show no decimals, others up to two; for
			// example, 2.5 stays 2.5 and 12.7 shows 13.
			return v.ToString(v >= 10 || v == Math.Floor(v) ? "N0" : "0.##", CultureInfo.CurrentCulture);
		}

		public void Dispose()
		{
			// Clears the series; the bitmaps, fonts and brushes are disposed where they are used.
			series.Clear();
		}
	}
}
