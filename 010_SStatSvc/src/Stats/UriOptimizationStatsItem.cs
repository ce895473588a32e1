using System.IO;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;

namespace SStatSvc.Stats
{
    /// <summary>
    /// Per URI: hits, page views, sessions, bandwidth in and out, and the time taken to serve it.
    /// </summary>
    public class UriOptimizationStatsItem : DailyTotalStatsBandwidthSplitBase
    {
        public UriOptimizationStatsItem(Config.SiteSettings detailsIn) : base(detailsIn, "urioptimization")
        { }

        public override void Process(LogFileEntry logEntry, StatsEntryInfo statsEntry, Hit theHit, SessionItemRecord theSession, Config.SiteSettings details)
        {
            // The same rules as URIStatsItem: errors are left out, 206 adds no hit or page view.
            if (theHit.ProtocolStatus < 400)
            {
                UriOptimizationStatsItemRecord theItem = GetOrAddUriOptimizationItem(logEntry.URIStem);
                if (theHit.ProtocolStatus != 206)
                {
                    theItem.Hits += 1;
                    if (statsEntry.IsPageView)
                        theItem.PageViews += 1;
                }
                if (theHit.FirstHitOnThisURLForSession)
                    theItem.Sessions += 1;

                theItem.BandwidthIn += logEntry.BytesReceived;
                theItem.BandwidthOut += logEntry.BytesSent;
                theItem.timeTakenMS += logEntry.TimeTakenMS;
                HasChanged = true;
            }
        }

        public override DailyTotalStatsBandwidthSplitRecordBase LoadItem(BinaryReader reader)
        {
            UriOptimizationStatsItemRecord item = new UriOptimizationStatsItemRecord();
            item.Load(reader);
            return item;
        }
    }
}
