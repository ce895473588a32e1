// Stand-in for the Nevron.NChart types the callers in this tree use (outside Nevron chart
// assemblies): a chart with its axes, walls, view and series, and the legend. They hold the
// callers' data and settings; ChartPainter draws them.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using Nevron.GraphicsCore;
using Nevron.Standard;

namespace Nevron.NChart
{
    public enum ChartWallType
    {
        Back,
        Floor,
        Left
    }

    public enum StandardAxis
    {
        PrimaryX,
        PrimaryY,
        PrimaryZ,
        Depth
    }

    public enum SeriesType
    {
        Bar,
        Line,
        Area,
        Pie
    }

    public enum MultiBarMode
    {
        Series,
        Clustered
    }

    public enum BarStyle
    {
        Bar,
        Box
    }

    public enum MultiLineMode
    {
        Series,
        Overlapped
    }

    public enum LineSeriesStyle
    {
        Line,
        Tape
    }

    public enum SeriesLegendMode
    {
        Series,
        SeriesName,
        DataPoints
    }

    public enum DataLabelsMode
    {
        None
    }

    public enum AppearanceFillMode
    {
        Series,
        Predefined,
        DataPoints,
        Individual
    }

    public enum PieStyle
    {
        Pie,
        Doughnut,
        Layered
    }

    public enum PieLabelMode
    {
        External,
        PointerLabel,
        Always
    }

    public enum DataSeriesMask
    {
        DataValue,
        SeriesDrawType
    }

    public enum DataSeriesSortOrder
    {
        Ascending,
        Descending
    }

    public class NLightModel
    {
        public bool EnableLighting { get; set; }

        /// <summary>
        /// Does nothing in this stub, so the chosen scheme never changes the chart; in Nevron Chart
        /// it sets up the chart's lights from the predefined scheme.
        /// </summary>
        public void SetPredefinedScheme(LightScheme scheme)
        {
        }
    }

    public class NChartWall
    {
        public int Width { get; set; }
    }

    public class NChartView
    {
        public ProjectionType Projection { get; private set; }

        public void SetPredefinedProjection(PredefinedProjection projection)
        {
            // This stub records only whether the projection is perspective or orthogonal, while
            // Nevron Chart also sets the rotation and elevation of the predefined view.
            Projection = projection.ToString().StartsWith("Perspective") ? ProjectionType.Perspective : ProjectionType.Orthogonal;
        }
    }

    public class NNumericScale
    {
        public NNumericScale()
        {
            MaxTickCount = 7;
        }

        public int MaxTickCount { get; set; }
    }

    public class NDimensionScale
    {
        public NDimensionScale()
        {
            AutoLabels = true;
        }

        /// <summary>False: the axis shows its Labels instead of the data point numbers.</summary>
        public bool AutoLabels { get; set; }

        /// <summary>Points between two labels shown; 0 or 1 shows every label.</summary>
        public int NumberOfDataPointsBetweenLabels { get; set; }
    }

    public class NAxis
    {
        private readonly NNumericScale _numericScale = new NNumericScale();
        private readonly NDimensionScale _dimensionScale = new NDimensionScale();
        private readonly NTextProperties _text = new NTextProperties();
        private readonly List<string> _labels = new List<string>();
        private readonly NLineProperties _minorTickLine = new NLineProperties(1, Color.Gray);
        private readonly NLineProperties _outerTickLine = new NLineProperties(1, Color.Black);

        public NAxis()
        {
            Visible = true;
        }

        public bool Visible { get; set; }

        public NNumericScale NumericScale
        {
            get { return _numericScale; }
        }

        public NDimensionScale DimensionScale
        {
            get { return _dimensionScale; }
        }

        public NTextProperties Text
        {
            get { return _text; }
        }

        public List<string> Labels
        {
            get { return _labels; }
        }

        public NLineProperties MinorTickLine
        {
            get { return _minorTickLine; }
        }

        public NLineProperties OuterTickLine
        {
            get { return _outerTickLine; }
        }

        /// <summary>
        /// Empty in this stub, so major grid lines are not placed on any wall, whereas in Nevron
        /// Chart this decides on which wall the axis' major grid lines are shown.
        /// </summary>
        public void SetMajorShowAtWall(ChartWallType wall, bool show)
        {
        }

        /// <summary>
        /// Empty in this stub; Nevron Chart applies the chosen layout to the axis labels.
        /// </summary>
        public void SetPredefinedTextLayout(PredefinedTextLayout layout)
        {
        }
    }

    /// <summary>One value of a series, with what is drawn for it.</summary>
    public class NDataPoint
    {
        public double Value { get; set; }

        public string Label { get; set; }

        public double Offset { get; set; }

        public NFillEffect FillEffect { get; set; }
    }

    /// <summary>The data points of a series, to sort them.</summary>
    public class NDataSeriesCollection
    {
        private readonly List<NDataPoint> _points;

        internal NDataSeriesCollection(List<NDataPoint> points)
        {
            _points = points;
        }

        public void Sort(DataSeriesSortOrder order)
        {
            _points.Sort((a, b) => order == DataSeriesSortOrder.Ascending ? a.Value.CompareTo(b.Value) : b.Value.CompareTo(a.Value));
        }
    }

    public class NSeriesLegend
    {
        public SeriesLegendMode Mode { get; set; }

        public string Format { get; set; }
    }

    public class NDataLabels
    {
        public DataLabelsMode Mode { get; set; }

        public string Format { get; set; }

        public float ArrowLength { get; set; }

        public float ArrowPointerLength { get; set; }
    }

    public class NSeriesAppearance
    {
        private readonly List<NFillEffect> _fillEffects = new List<NFillEffect>();

        public AppearanceFillMode FillMode { get; set; }

        public List<NFillEffect> FillEffects
        {
            get { return _fillEffects; }
        }
    }

    public abstract class NSeries
    {
        private readonly List<NDataPoint> _points = new List<NDataPoint>();
        private readonly NSeriesLegend _legend = new NSeriesLegend();
        private readonly NDataLabels _dataLabels = new NDataLabels();
        private readonly NSeriesAppearance _appearance = new NSeriesAppearance();

        public string Name { get; set; }

        public NSeriesLegend Legend
        {
            get { return _legend; }
        }

        public NDataLabels DataLabels
        {
            get { return _dataLabels; }
        }

        public NSeriesAppearance Appearance
        {
            get { return _appearance; }
        }

        public List<NDataPoint> Points
        {
            get { return _points; }
        }

        public void Add(double value)
        {
            Add(value, null);
        }

        public void Add(double value, string label)
        {
            _points.Add(new NDataPoint { Value = value, Label = label });
        }

        /// <summary>The fill the series is drawn with, or null for the next palette color.</summary>
        internal virtual NFillEffect SeriesFill
        {
            get { return _appearance.FillEffects.Count > 0 ? _appearance.FillEffects[0] : null; }
        }
    }

    public class NBarSeries : NSeries
    {
        private readonly NLineProperties _barBorder = new NLineProperties(0, Color.Black);
        private readonly NFillEffect _barFillEffect = new NFillEffect();

        public MultiBarMode MultiBarMode { get; set; }

        public BarStyle BarStyle { get; set; }

        public float GapPercent { get; set; }

        public float DepthPercent { get; set; }

        public NLineProperties BarBorder
        {
            get { return _barBorder; }
        }

        public NFillEffect BarFillEffect
        {
            get { return _barFillEffect; }
        }

        internal override NFillEffect SeriesFill
        {
            get { return _barFillEffect.Color.IsEmpty ? base.SeriesFill : _barFillEffect; }
        }
    }

    public class NAreaSeries : NSeries
    {
        private readonly NFillEffect _areaFillEffect = new NFillEffect();

        public NFillEffect AreaFillEffect
        {
            get { return _areaFillEffect; }
        }

        internal override NFillEffect SeriesFill
        {
            get { return _areaFillEffect.Color.IsEmpty ? base.SeriesFill : _areaFillEffect; }
        }
    }

    public class NMarkers
    {
        private readonly NFillEffect _fillEffect = new NFillEffect();
        private readonly NLineProperties _border = new NLineProperties();

        public NFillEffect FillEffect
        {
            get { return _fillEffect; }
        }

        public NLineProperties Border
        {
            get { return _border; }
        }

        public PointStyle Style { get; set; }

        public bool Visible { get; set; }

        public float Depth { get; set; }

        public float Width { get; set; }

        public float Height { get; set; }
    }

    public class NLineSeries : NSeries
    {
        private readonly NLineProperties _lineBorder = new NLineProperties(2, Color.Empty);
        private readonly NFillEffect _lineFillEffect = new NFillEffect();
        private readonly NMarkers _markers = new NMarkers();

        public LineSeriesStyle LineStyle { get; set; }

        public MultiLineMode MultiLineMode { get; set; }

        public float DepthPercent { get; set; }

        public NLineProperties LineBorder
        {
            get { return _lineBorder; }
        }

        public NFillEffect LineFillEffect
        {
            get { return _lineFillEffect; }
        }

        public NMarkers Markers
        {
            get { return _markers; }
        }

        internal override NFillEffect SeriesFill
        {
            get { return _lineFillEffect.Color.IsEmpty ? base.SeriesFill : _lineFillEffect; }
        }
    }

    public class NPieSeries : NSeries
    {
        public PieStyle PieStyle { get; set; }

        public PieLabelMode LabelMode { get; set; }

        public float PieEdgePercent { get; set; }

        public void AddPie(double value, double offset, string label, NFillEffect fillEffect, NLineProperties border)
        {
            // The border argument is dropped here, so a slice keeps no border of its own, whereas
            // Nevron Chart stores it as that data point's border.
            Points.Add(new NDataPoint { Value = value, Offset = offset, Label = label, FillEffect = fillEffect });
        }

        /// <summary>The data points of the series, sorted by their values when asked.</summary>
        public NDataSeriesCollection GetDataSeries(DataSeriesMask sortBy, DataSeriesMask include, bool addMissing)
        {
            return new NDataSeriesCollection(Points);
        }
    }

    public class NSeriesCollection : Collection<NSeries>
    {
        public NSeries Add(SeriesType type)
        {
            NSeries series;
            switch (type)
            {
                case SeriesType.Line:
                    series = new NLineSeries();
                    break;
                case SeriesType.Area:
                    series = new NAreaSeries();
                    break;
                case SeriesType.Pie:
                    series = new NPieSeries();
                    break;
                default:
                    series = new NBarSeries();
                    break;
            }
            Add(series);
            return series;
        }

        /// <summary>The series of that name, or null.</summary>
        public NSeries this[string name]
        {
            get
            {
                foreach (NSeries series in this)
                    if (series.Name == name)
                        return series;
                return null;
            }
        }
    }

    public class NChart
    {
        private readonly NLightModel _lightModel = new NLightModel();
        private readonly NChartView _view = new NChartView();
        private readonly NSeriesCollection _series = new NSeriesCollection();
        private readonly Dictionary<ChartWallType, NChartWall> _walls = new Dictionary<ChartWallType, NChartWall>();
        private readonly Dictionary<StandardAxis, NAxis> _axes = new Dictionary<StandardAxis, NAxis>();

        public NChart()
        {
            Margins = new RectangleF(10, 10, 80, 80);
        }

        public NLightModel LightModel
        {
            get { return _lightModel; }
        }

        public NChartView View
        {
            get { return _view; }
        }

        public NSeriesCollection Series
        {
            get { return _series; }
        }

        /// <summary>The plot area, in percent of the chart's size.</summary>
        public RectangleF Margins { get; set; }

        public MarginMode MarginMode { get; set; }

        public float Depth { get; set; }

        public float Width { get; set; }

        public NChartWall Wall(ChartWallType type)
        {
            NChartWall wall;
            if (!_walls.TryGetValue(type, out wall))
                _walls[type] = wall = new NChartWall();
            return wall;
        }

        public NAxis Axis(StandardAxis type)
        {
            NAxis axis;
            if (!_axes.TryGetValue(type, out axis))
                _axes[type] = axis = new NAxis();
            return axis;
        }
    }

    public class NChartCollection : Collection<NChart>
    {
        public NChart GetAt(int index)
        {
            return this[index];
        }
    }

    public class NLegendData
    {
        private readonly NLineProperties _horizontalLinesProps = new NLineProperties();
        private readonly NTextProperties _textProps = new NTextProperties();

        public NLineProperties HorizontalLinesProps
        {
            get { return _horizontalLinesProps; }
        }

        public NTextProperties TextProps
        {
            get { return _textProps; }
        }
    }

    public class NLegendHeader
    {
        private readonly NTextProperties _textProps = new NTextProperties();

        public NTextProperties TextProps
        {
            get { return _textProps; }
        }

        public string Text { get; set; }
    }

    public class NLegend
    {
        private readonly NBackplane _backplane = new NBackplane();
        private readonly NLegendData _data = new NLegendData();
        private readonly NLegendHeader _header = new NLegendHeader();

        public NBackplane Backplane
        {
            get { return _backplane; }
        }

        public NLegendData Data
        {
            get { return _data; }
        }

        public NLegendHeader Header
        {
            get { return _header; }
        }

        public VertAlign VertAlign { get; set; }
    }

    public class NLegendCollection : Collection<NLegend>
    {
        public NLegend GetAt(int index)
        {
            return this[index];
        }
    }
}
