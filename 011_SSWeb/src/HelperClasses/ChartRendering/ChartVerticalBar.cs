using System.Web.UI.WebControls;
using Nevron.GraphicsCore;
using Nevron.NChart;

namespace SSWeb.HelperClasses.ChartRendering
{
    /// <summary>
    /// Class to render a chart with vertical bars
    /// </summary>
    public class ChartVerticalBar : ChartBase
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        /// <param name="is3D">True for 3D charts</param>
        public ChartVerticalBar(bool is3D)
            : base(is3D)
        {
        }

        /// <summary>
        /// Initialize the chart with all necessary defaults
        /// </summary>
        public override void SetupChartObject()
        {
            // The base setup runs first, and only its light scheme is replaced.
            base.SetupChartObject();
            var chart = chartControl.Charts.GetAt(0);
            chart.LightModel.SetPredefinedScheme(LightScheme.NightHawk);
        }
    }
}
