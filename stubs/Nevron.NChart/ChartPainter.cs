// Part of the Nevron chart stand-in (no counterpart in the outside assemblies): draws a chart
// control's first chart and legend flat with System.Drawing. A pie series is drawn as a pie; bar,
// area and line series share one value axis, with the X axis labels the callers set.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Web.UI.WebControls;
using Nevron.NChart;
using Nevron.Standard;

namespace Nevron.NChartServer
{
    internal class ChartPainter
    {
        private static readonly Color[] Palette =
        {
            Color.SteelBlue, Color.DarkOrange, Color.ForestGreen, Color.Firebrick, Color.MediumPurple,
            Color.SaddleBrown, Color.HotPink, Color.Gray, Color.Olive, Color.DarkCyan
        };

        private readonly NChartServerControl _control;
        private readonly Graphics _graphics;
        private readonly Size _size;
        private readonly Nevron.NChart.NChart _chart;

        public ChartPainter(NChartServerControl control, Graphics graphics, Size size)
        {
            _control = control;
            _graphics = graphics;
            _size = size;
            // Only the control's first chart is painted and any further charts are ignored. With
            // no chart at all, an empty one is painted. Nevron itself renders every chart in the
            // collection.
            _chart = control.Charts.Count > 0 ? control.Charts[0] : new Nevron.NChart.NChart();
        }

        public void Paint()
        {
            _graphics.SmoothingMode = _control.Settings.EnableAntialiasing ? SmoothingMode.AntiAlias : SmoothingMode.None;
            Rectangle all = new Rectangle(Point.Empty, _size);
            using (Brush background = _control.Background.FillEffect.CreateBrush(all, Color.White))
                _graphics.FillRectangle(background, all);
            using (Font font = ControlFont())
            {
                List<KeyValuePair<string, Color>> entries = LegendEntries();
                float legendWidth = PaintLegend(entries, font);
                RectangleF margins = _chart.Margins;
                float width = _size.Width - legendWidth;
                RectangleF plot = new RectangleF(width * margins.X / 100, _size.Height * margins.Y / 100,
                    width * margins.Width / 100, _size.Height * margins.Height / 100);
                if (plot.Width < 10 || plot.Height < 10)
                    return;
                // The pie path is taken only when the first series is a pie, and then only that
                // series is drawn, flat; all other series are skipped.
                NPieSeries pie = _chart.Series.Count > 0 ? _chart.Series[0] as NPieSeries : null;
                if (pie != null)
                    PaintPie(pie, plot);
                else
                    PaintXY(plot, font);
            }
        }

        private Font ControlFont()
        {
            FontInfo info = _control.Font;
            FontStyle style = (info.Bold ? FontStyle.Bold : 0) | (info.Italic ? FontStyle.Italic : 0) |
                (info.Underline ? FontStyle.Underline : 0) | (info.Strikeout ? FontStyle.Strikeout : 0);
            Unit size = info.Size.Unit;
            if (size.IsEmpty || size.Value <= 0)
                return new Font(info.Name.Length > 0 ? info.Name : "Arial", 8f, style, GraphicsUnit.Point);
            return new Font(info.Name.Length > 0 ? info.Name : "Arial", (float)size.Value, style,
                size.Type == UnitType.Pixel ? GraphicsUnit.Pixel : GraphicsUnit.Point);
        }

        private static Color SeriesColor(NSeries series, int index)
        {
            NFillEffect fill = series.SeriesFill;
            return fill != null && !fill.Color.IsEmpty ? fill.Color : Palette[index % Palette.Length];
        }

        private static Color PointColor(NDataPoint point, int index)
        {
            return point.FillEffect != null && !point.FillEffect.Color.IsEmpty ? point.FillEffect.Color : Palette[index % Palette.Length];
        }

        private List<KeyValuePair<string, Color>> LegendEntries()
        {
            List<KeyValuePair<string, Color>> entries = new List<KeyValuePair<string, Color>>();
            for (int i = 0; i < _chart.Series.Count; i++)
            {
                NSeries series = _chart.Series[i];
                if (series.Legend.Mode == SeriesLegendMode.DataPoints)
                    for (int p = 0; p < series.Points.Count; p++)
                        entries.Add(new KeyValuePair<string, Color>((series.Points[p].Label ?? "").Trim(), PointColor(series.Points[p], p)));
                else
                    entries.Add(new KeyValuePair<string, Color>(series.Name ?? "", SeriesColor(series, i)));
            }
            return entries;
        }

        /// <summary>Draws the legend at the right side and gives its width.</summary>
        private float PaintLegend(List<KeyValuePair<string, Color>> entries, Font font)
        {
            if (entries.Count == 0 || _control.Legends.Count == 0)
                return 0;
            // Only the first legend is used, and it is always placed at the right edge, vertically
            // centred and capped at 40% of the width, whatever its own docking settings say.
            NLegend legend = _control.Legends[0];
            Font textFont = legend.Data.TextProps.Font ?? font;
            float lineHeight = textFont.GetHeight(_graphics) + 2;
            float width = 0;
            foreach (KeyValuePair<string, Color> entry in entries)
                width = Math.Max(width, _graphics.MeasureString(entry.Key, textFont).Width);
            string header = legend.Header.Text;
            if (!string.IsNullOrEmpty(header))
                width = Math.Max(width, _graphics.MeasureString(header, legend.Header.TextProps.Font ?? font).Width - lineHeight);
            width = Math.Min(width + lineHeight + 8, _size.Width * 0.4f);
            float height = lineHeight * (entries.Count + (string.IsNullOrEmpty(header) ? 0 : 1)) + 4;
            RectangleF box = new RectangleF(_size.Width - width - 4, Math.Max(2, (_size.Height - height) / 2), width, Math.Min(height, _size.Height - 4));
            using (Brush back = legend.Backplane.FillEffect.CreateBrush(box, Color.White))
                _graphics.FillRectangle(back, box);
            float y = box.Y + 2;
            if (!string.IsNullOrEmpty(header))
            {
                _graphics.DrawString(header, legend.Header.TextProps.Font ?? font, Brushes.Black, box.X + 2, y);
                y += lineHeight;
            }
            foreach (KeyValuePair<string, Color> entry in entries)
            {
                if (y + lineHeight > box.Bottom + 1)
                    break;
                using (Brush swatch = new SolidBrush(entry.Value))
                    _graphics.FillRectangle(swatch, box.X + 2, y + 2, lineHeight - 4, lineHeight - 4);
                _graphics.DrawString(entry.Key, textFont, Brushes.Black, box.X + lineHeight + 2, y);
                y += lineHeight;
            }
            return width + 8;
        }

        private void PaintPie(NPieSeries pie, RectangleF plot)
        {
            float side = Math.Min(plot.Width, plot.Height);
            RectangleF circle = new RectangleF(plot.X + (plot.Width - side) / 2, plot.Y + (plot.Height - side) / 2, side, side);
            double total = 0;
            foreach (NDataPoint point in pie.Points)
                total += Math.Max(0, point.Value);
            if (total <= 0)
            {
                _graphics.DrawEllipse(Pens.Gray, circle);
                return;
            }
            float angle = -90;
            for (int i = 0; i < pie.Points.Count; i++)
            {
                float sweep = (float)(360 * Math.Max(0, pie.Points[i].Value) / total);
                if (sweep <= 0)
                    continue;
                using (Brush brush = new SolidBrush(PointColor(pie.Points[i], i)))
                    _graphics.FillPie(brush, circle.X, circle.Y, circle.Width, circle.Height, angle, sweep);
                _graphics.DrawPie(Pens.White, circle.X, circle.Y, circle.Width, circle.Height, angle, sweep);
                angle += sweep;
            }
            if (pie.PieStyle == PieStyle.Doughnut)
                using (Brush hole = _control.Background.FillEffect.CreateBrush(circle, Color.White))
                    _graphics.FillEllipse(hole, circle.X + side / 4, circle.Y + side / 4, side / 2, side / 2);
        }

        private void PaintXY(RectangleF plot, Font font)
        {
            int count = 0;
            double min = 0, max = 0;
            foreach (NSeries series in _chart.Series)
            {
                count = Math.Max(count, series.Points.Count);
                foreach (NDataPoint point in series.Points)
                {
                    min = Math.Min(min, point.Value);
                    max = Math.Max(max, point.Value);
                }
            }
            NAxis yAxis = _chart.Axis(StandardAxis.PrimaryY);
            NAxis xAxis = _chart.Axis(StandardAxis.PrimaryX);
            double step = NiceStep((max - min) / Math.Max(1, yAxis.NumericScale.MaxTickCount - 1));
            min = Math.Floor(min / step) * step;
            max = Math.Max(min + step, Math.Ceiling(max / step) * step);
            Func<double, float> toY = v => (float)(plot.Bottom - (v - min) / (max - min) * plot.Height);

            // value axis with its grid
            Font yFont = yAxis.Text.Font ?? font;
            using (Brush yText = new SolidBrush(TextColor(yAxis)))
            using (Pen grid = new Pen(Color.FromArgb(60, yAxis.MinorTickLine.Color)))
                for (double v = min; v <= max + step / 2; v += step)
                {
                    float y = toY(v);
                    _graphics.DrawLine(grid, plot.Left, y, plot.Right, y);
                    string text = v.ToString("#,0.##");
                    SizeF textSize = _graphics.MeasureString(text, yFont);
                    _graphics.DrawString(text, yFont, yText, plot.Left - textSize.Width - 3, y - textSize.Height / 2);
                }
            using (Pen axis = new Pen(xAxis.OuterTickLine.Color))
            {
                _graphics.DrawLine(axis, plot.Left, plot.Top, plot.Left, plot.Bottom);
                _graphics.DrawLine(axis, plot.Left, toY(0), plot.Right, toY(0));
            }
            if (count == 0)
                return;

            float slot = plot.Width / count;
            Func<int, float> toX = i => plot.Left + slot * (i + 0.5f);
            PaintXLabels(xAxis, count, slot, toX, plot, font);

            // Only bar, area and line series are drawn on the value axis; any other series kind
            // contributes to the axis range and point count but is not painted, unlike Nevron,
            // which renders its other series types.
            List<NBarSeries> bars = new List<NBarSeries>();
            for (int s = 0; s < _chart.Series.Count; s++)
            {
                NSeries series = _chart.Series[s];
                if (series is NBarSeries)
                    bars.Add((NBarSeries)series);
                else if (series is NAreaSeries && series.Points.Count > 0)
                {
                    List<PointF> polygon = new List<PointF> { new PointF(toX(0), toY(0)) };
                    for (int i = 0; i < series.Points.Count; i++)
                        polygon.Add(new PointF(toX(i), toY(series.Points[i].Value)));
                    polygon.Add(new PointF(toX(series.Points.Count - 1), toY(0)));
                    using (Brush brush = new SolidBrush(Color.FromArgb(200, SeriesColor(series, s))))
                        _graphics.FillPolygon(brush, polygon.ToArray());
                }
            }
            float barWidth = slot * 0.8f / Math.Max(1, bars.Count);
            for (int b = 0; b < bars.Count; b++)
            {
                NBarSeries series = bars[b];
                Color color = SeriesColor(series, _chart.Series.IndexOf(series));
                for (int i = 0; i < series.Points.Count; i++)
                {
                    float top = toY(Math.Max(0, series.Points[i].Value));
                    RectangleF bar = new RectangleF(plot.Left + slot * i + slot * 0.1f + barWidth * b, top, barWidth, Math.Abs(toY(series.Points[i].Value) - toY(0)));
                    if (bar.Height <= 0)
                        continue;
                    using (Brush brush = series.BarFillEffect.Color.IsEmpty ? new SolidBrush(color) : series.BarFillEffect.CreateBrush(bar, color))
                        _graphics.FillRectangle(brush, bar);
                    if (series.BarBorder.Width > 0)
                        using (Pen border = new Pen(series.BarBorder.Color, series.BarBorder.Width))
                            _graphics.DrawRectangle(border, bar.X, bar.Y, bar.Width, bar.Height);
                }
            }
            for (int s = 0; s < _chart.Series.Count; s++)
            {
                NLineSeries series = _chart.Series[s] as NLineSeries;
                if (series == null || series.Points.Count == 0)
                    continue;
                PointF[] line = new PointF[series.Points.Count];
                for (int i = 0; i < line.Length; i++)
                    line[i] = new PointF(toX(i), toY(series.Points[i].Value));
                Color color = series.LineBorder.Color.IsEmpty ? SeriesColor(series, s) : series.LineBorder.Color;
                using (Pen pen = new Pen(color, Math.Max(1, series.LineBorder.Width)))
                    if (line.Length > 1)
                        _graphics.DrawLines(pen, line);
                    else
                        _graphics.DrawEllipse(pen, line[0].X - 3, line[0].Y - 3, 6, 6);
            }
        }

        private void PaintXLabels(NAxis xAxis, int count, float slot, Func<int, float> toX, RectangleF plot, Font font)
        {
            int every = Math.Max(1, xAxis.DimensionScale.NumberOfDataPointsBetweenLabels);
            NSeries first = _chart.Series.Count > 0 ? _chart.Series[0] : null;
            Font xFont = xAxis.Text.Font ?? font;
            using (Brush xText = new SolidBrush(TextColor(xAxis)))
                for (int i = 0; i < count; i += every)
                {
                    string text;
                    if (!xAxis.DimensionScale.AutoLabels)
                        text = i < xAxis.Labels.Count ? xAxis.Labels[i] : "";
                    else if (first != null && i < first.Points.Count && first.Points[i].Label != null)
                        text = first.Points[i].Label;
                    else
                        text = (i + 1).ToString();
                    if (string.IsNullOrEmpty(text))
                        continue;
                    SizeF textSize = _graphics.MeasureString(text, xFont);
                    RectangleF box = new RectangleF(toX(i) - Math.Max(slot * every, textSize.Width) / 2, plot.Bottom + 3, Math.Max(slot * every, textSize.Width), textSize.Height);
                    _graphics.DrawString(text, xFont, xText, box, new StringFormat { Alignment = StringAlignment.Center, Trimming = StringTrimming.EllipsisCharacter });
                }
        }

        private static Color TextColor(NAxis axis)
        {
            return axis.Text.FillEffect.Color.IsEmpty ? Color.Black : axis.Text.FillEffect.Color;
        }

        /// <summary>The smallest step of 1, 2 or 5 times a power of ten that is at least raw.</summary>
        private static double NiceStep(double raw)
        {
            if (raw <= 0)
                return 1;
            double power = Math.Pow(10, Math.Floor(Math.Log10(raw)));
            foreach (double factor in new[] { 1.0, 2.0, 5.0, 10.0 })
                if (factor * power >= raw)
                    return factor * power;
            return 10 * power;
        }
    }
}
