using SStatSvc.Config;
using SStatSvc.Utility;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;

using ICSharpCode.SharpZipLib.Zip;
using EvbeDex.Web;


namespace SStatSvc.Stats
{
    // Per-entry flags used by the statistics items while processing a hit
    public class StatsEntryInfo
    {
        /// <summary>
        /// Set per hit by the caller before each stats item processes it.
        /// </summary>
        public bool IsFirstPageOfSession;
        public bool IsNewSession;
        public bool IsPageView;
    }
}
