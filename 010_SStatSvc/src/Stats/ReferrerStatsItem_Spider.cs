/*
 * Counts daily traffic per referrer and spider ID, adding to a record kept by the base class and
 * marking the item changed so it is saved.
 */
using System.IO;
using SStatSvc.Config;
using SStatSvc.LogFiles;

namespace SStatSvc.Stats
{
    /// <summary>
    /// A daily stats counter for the referrers on pages within the
    /// site
    /// </summary>
    public class ReferrerStatsItem_Spider : DailyTotalStatsBase
    {
        public ReferrerStatsItem_Spider(SiteSettings detailsIn, bool IsCaseSensitiveIn) : base(detailsIn, "spdrreferrers") { }

        public override void Process(LogFileEntry logEntry, StatsEntryInfo statsEntry, SStatSvc.LogFiles.Smarter.Hit theHit, SStatSvc.LogFiles.Smarter.SessionItemRecord theSession, SiteSettings details)
        {
            // Only responses below 400 count; a 206 partial response adds bandwidth and sessions
            // but no hit or page view.
            if (theHit.ProtocolStatus < 400)
            {
                TextStatsItemRecord_Spider temp = this.GetOrAddTextItem_Spider(logEntry.Referrer, theHit.SpiderID);
                if (theHit.ProtocolStatus != 206)
                {
                    temp.Hits++;
                    if (statsEntry.IsPageView)
                    {
                        temp.PageViews++;
                    }
                }

                if (statsEntry.IsFirstPageOfSession)
                {
                    // Sessions count only on the hit that starts a session.
                    temp.Sessions++;
                }
                // Bandwidth adds the bytes in both directions.
                temp.Bandwidth += logEntry.BytesReceived + logEntry.BytesSent;
                this.HasChanged = true;
            }
        }

        public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
        {
            // Reads back the same record type that Process creates.
            TextStatsItemRecord_Spider temp = new TextStatsItemRecord_Spider();
            temp.Load(reader);
            return temp;
        }
	}
}
