using System.Linq;

namespace SSWeb.HelperClasses.Reports
{
    /// <summary>
    /// The type of report
    /// </summary>
    public enum ReportTypes
    {
        /// <summary>
        /// No report type has been set
        /// </summary>
        NotSet,
        /// <summary>
        /// A system report
        /// </summary>
        ReportItem,
        /// <summary>
        /// A saved favorite report
        /// </summary>
        Favorite,
        /// <summary>
        /// A custom report from the builder
        /// </summary>
        Custom,
        /// <summary>
        /// An interactive historical report
        /// </summary>
        Interactive = 5,
        /// <summary>
        /// Represents an unknown report type
        /// </summary>
        Unknown = 100,
    }
}
