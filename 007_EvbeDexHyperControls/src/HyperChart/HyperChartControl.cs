using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.Web.UI.DataVisualization.Charting;

namespace EvbeDex.HyperControls.HyperChart
{
    /// <summary>
    /// Draws report data as a spline, area, column, pie or doughnut chart into a PNG file.
    /// </summary>
    public class HyperChartControl : IDisposable
    {
        /// <summary>
        /// One series: a label and, for each of DataFuncs, a value per row of DataSet.
        /// </summary>
        public class SeriesDataDefinition<T>
        {
            public SeriesChartType ChartType = SeriesChartType.Spline;
            public IEnumerable<T> DataSet = null;
            public Func<T, string> LabelFunc = null;
            public List<Func<T, double>> DataFuncs = new List<Func<T, double>>();
            /// <summary>
            /// Rows past this many are added up into one point labelled OtherItemsText; 0 draws
            /// every row.
            /// </summary>
            public int MaxRows = 0;
            public string OtherItemsText = "Other";
            public string SeriesName = string.Empty;
            public string SeriesUnits = string.Empty;
            /// <summary>
            /// The total of rows left out of DataSet, added to the other point.
            /// </summary>
            public double TotalOfOtherRowsNotPassed = 0;
        }

        private class Series
        {
            public SeriesChartType ChartType;
            public string Name;
            public List<string> Labels = new List<string>();
            public List<double> Values = new List<double>();
        }

        public Color[] SeriesColors = { Color.SteelBlue, Color.DarkOrange, Color.ForestGreen, Color.Firebrick, Color.MediumPurple, Color.Goldenrod };
        public Size ChartDimensions = new Size(620, 210);
        /// <summary>
        /// Gives each column of a single-series chart its own colour; pies always do.
        /// </summary>
        public bool UniqueColorsPerPoint = false;
        private List<Series> series = new List<Series>();

        public void AddSeries<T>(SeriesDataDefinition<T> data)
        {
            List<T> rows = new List<T>(data.DataSet ?? new T[0]);
            int shown = data.MaxRows > 0 && rows.Count > data.MaxRows ? data.MaxRows : rows.Count;
            List<string> labels = new List<string>();
            for (int i = 0; i < shown; i++)
                labels.Add(data.LabelFunc != null ? data.LabelFunc(rows[i]) : (i + 1).ToString());
            bool other = shown < rows.Count || data.TotalOfOtherRowsNotPassed > 0;
            if (other)
                labels.Add(data.OtherItemsText);
            foreach (Func<T, double> func in data.DataFuncs)
            {
                Series s = new Series { ChartType = data.ChartType, Name = data.SeriesUnits.Length > 0 ? data.SeriesName + " (" + data.SeriesUnits + ")" : data.SeriesName };
                s.Labels = labels;
                for (int i = 0; i < shown; i++)
                    s.Values.Add(func(rows[i]));
                if (other)
                {
                    double rest = data.TotalOfOtherRowsNotPassed;
                    for (int i = shown; i < rows.Count; i++)
                        rest += func(rows[i]);
                    s.Values.Add(rest);
                }
                series.Add(s);
            }
        }

        /// <summary>
        /// Writes the chart into the folder and returns the new file's name.
        /// </summary>
        public string RenderToFile(string folder)
        {
            Directory.CreateDirectory(folder);
            string name = "chart_" + Guid.NewGuid().ToString("N") + ".png";
            using (Bitmap bmp = Render())
                bmp.Save(Path.Combine(folder, name), ImageFormat.Png);
            return name;
        }

        private Color ColorAt(int i)
        {
            return SeriesColors[i % SeriesColors.Length];
        }

        private Bitmap Render()
        {
            Bitmap bmp = new Bitmap(ChartDimensions.Width, ChartDimensions.Height);
            using (Graphics g = Graphics.FromImage(bmp))
            using (Font font = new Font(FontFamily.GenericSansSerif, 7.5f))
            {
                g.SmoothingMode = SmoothingMode.AntiAlias;
                g.Clear(Color.White);
                if (series.Count > 0 && (series[0].ChartType == SeriesChartType.Pie || series[0].ChartType == SeriesChartType.Doughnut))
                    DrawPie(g, font, series[0]);
                else if (series.Count > 0)
                    DrawAxes(g, font);
            }
            return bmp;
        }

        private void DrawPie(Graphics g, Font font, Series s)
        {
            double total = 0;
            foreach (double v in s.Values)
                total += Math.Max(v, 0);
            int size = ChartDimensions.Height - 20;
            Rectangle rect = new Rectangle(10, 10, size, size);
            float start = -90;
            for (int i = 0; i < s.Values.Count; i++)
            {
                double part = total > 0 ? Math.Max(s.Values[i], 0) / total : 0;
                using (Brush brush = new SolidBrush(ColorAt(i)))
                {
                    g.FillPie(brush, rect, start, (float)(part * 360));
                    // Legend beside the pie: colour, label and share.
                    g.FillRectangle(brush, size + 30, 12 + i * 16, 10, 10);
                }
                g.DrawString(string.Format("{0} ({1:P0})", s.Labels[i], part), font, Brushes.Black, size + 44, 10 + i * 16);
                start += (float)(part * 360);
            }
            if (s.ChartType == SeriesChartType.Doughnut)
                g.FillEllipse(Brushes.White, rect.X + size / 4, rect.Y + size / 4, size / 2, size / 2);
        }

        private void DrawAxes(Graphics g, Font font)
        {
            double max = 0;
            int count = 0;
            foreach (Series s in series)
            {
                count = Math.Max(count, s.Values.Count);
                foreach (double v in s.Values)
                    max = Math.Max(max, v);
            }
            // Four gridlines at a round step: 1, 2 or 5 times a power of ten.
            double step = Math.Pow(10, Math.Floor(Math.Log10(Math.Max(max, 1) / 4)));
            foreach (double f in new double[] { 1, 2, 5, 10 })
                if (step * f * 4 >= max) { step *= f; break; }
            double top = step * 4;

            float left = g.MeasureString(top.ToString("N0"), font).Width + 8;
            RectangleF plot = new RectangleF(left, 20, ChartDimensions.Width - left - 10, ChartDimensions.Height - 40);
            for (int i = 0; i <= 4; i++)
            {
                float y = plot.Bottom - plot.Height * i / 4;
                g.DrawLine(Pens.Gainsboro, plot.Left, y, plot.Right, y);
                string text = (step * i).ToString("N0");
                g.DrawString(text, font, Brushes.Black, plot.Left - g.MeasureString(text, font).Width - 2, y - 6);
            }
            g.DrawLine(Pens.Gray, plot.Left, plot.Bottom, plot.Right, plot.Bottom);

            float slot = count > 0 ? plot.Width / count : plot.Width;
            List<string> labels = series[0].Labels;
            // Labels are thinned out so that they do not overlap.
            int every = Math.Max(1, (int)Math.Ceiling(count * 60 / plot.Width));
            for (int i = 0; i < labels.Count; i += every)
                g.DrawString(labels[i], font, Brushes.Black, plot.Left + slot * i, plot.Bottom + 3);

            float legendX = plot.Left;
            for (int si = 0; si < series.Count; si++)
            {
                Series s = series[si];
                Color color = ColorAt(si);
                using (Brush brush = new SolidBrush(color))
                {
                    g.FillRectangle(brush, legendX, 5, 10, 10);
                    g.DrawString(s.Name, font, Brushes.Black, legendX + 12, 4);
                    legendX += g.MeasureString(s.Name, font).Width + 30;
                }
                PointF[] points = new PointF[s.Values.Count];
                for (int i = 0; i < points.Length; i++)
                    points[i] = new PointF(plot.Left + slot * i + slot / 2, plot.Bottom - (float)(plot.Height * Math.Max(s.Values[i], 0) / top));
                if (s.ChartType == SeriesChartType.Column)
                {
                    float width = slot * 0.8f / series.Count;
                    for (int i = 0; i < points.Length; i++)
                        using (Brush brush = new SolidBrush(UniqueColorsPerPoint && series.Count == 1 ? ColorAt(i) : color))
                            g.FillRectangle(brush, plot.Left + slot * i + slot * 0.1f + width * si, points[i].Y, width, plot.Bottom - points[i].Y);
                }
                else if (points.Length > 1)
                {
                    if (s.ChartType == SeriesChartType.SplineArea || s.ChartType == SeriesChartType.Area)
                    {
                        List<PointF> area = new List<PointF>(points);
                        area.Add(new PointF(points[points.Length - 1].X, plot.Bottom));
                        area.Add(new PointF(points[0].X, plot.Bottom));
                        using (Brush brush = new SolidBrush(Color.FromArgb(96, color)))
                            g.FillPolygon(brush, area.ToArray());
                    }
                    using (Pen pen = new Pen(color, 2))
                        g.DrawCurve(pen, points, 0.3f);
                }
                else if (points.Length == 1)
                    using (Brush brush = new SolidBrush(color))
                        g.FillEllipse(brush, points[0].X - 3, points[0].Y - 3, 6, 6);
            }
        }

        public void Dispose()
        {
            series.Clear();
        }
    }
}
