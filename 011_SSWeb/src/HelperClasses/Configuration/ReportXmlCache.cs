using System.Configuration;
using EvbeDex.Common;
using EvbeDex.Common.IO;
using EvbeDex.Web;

namespace SSWeb.HelperClasses.Configuration
{
    /// <summary>
    /// A class to manage reading / writing of the report xml cache.  
    /// This was created because the official stream method for RalveLia Config's ReportManager was failing too frequently, which is 
    /// why there is a backup method here.
    /// </summary>
    public class ReportXmlCache
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public ReportXmlCache()
        {
        }
    }
}
