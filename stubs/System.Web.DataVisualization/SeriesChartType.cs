// Stand-in for System.Web.UI.DataVisualization.Charting.SeriesChartType (framework assembly
// System.Web.DataVisualization, which Mono lacks at run time), written from the callers in this
// tree: the kinds of chart they ask for.
namespace System.Web.UI.DataVisualization.Charting
{
    public enum SeriesChartType
    {
        Column,
        Spline,
        SplineArea,
        Area,
        Pie,
        Doughnut
    }
}
