using System.Web.UI.WebControls;
using Nevron.GraphicsCore;
using Nevron.NChart;
using Nevron.Standard;

namespace SSWeb.HelperClasses.ChartRendering
{
    /// <summary>
    /// Class to render a chart of type area
    /// </summary>
    public class ChartArea : ChartBase
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        /// <param name="is3D">True for 3D charts</param>
        public ChartArea(bool is3D)
            : base(is3D)
        {
        }
    }
}
