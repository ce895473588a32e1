/*
 * Adds referrer statistics per day for responses under status 400, counting each one against the
 * text record for its referrer. A 206 response still adds bandwidth but no hit or page view.
 * Sessions count on the first page of a session, and bandwidth adds bytes received plus bytes
 * sent. LoadItem rebuilds one TextStatsItemRecord per stored record.
 */
using SStatSvc.LogFiles.Smarter;
using SStatSvc.Config;
using SStatSvc.LogFiles;
using SStatSvc.Utility;
using System.IO;

namespace SStatSvc.Stats
{
    public class ReferrerStatsItem:DailyTotalStatsBase
    {
        public ReferrerStatsItem(SiteSettings detailsIn,bool IsCaseSensitiveIn): base(detailsIn,"referrers")
        {         
        }

        public override void Process(LogFileEntry logEntry, StatsEntryInfo statsEntry, Hit theHit, SessionItemRecord theSession, SiteSettings details)
        {
            if (theHit.ProtocolStatus < 400)
            {
                TextStatsItemRecord subData = GetOrAddTextItem(logEntry.Referrer);

                if (theHit.ProtocolStatus != 206)
                {
                    subData.Hits++;
                    if (statsEntry.IsPageView)
                        subData.PageViews++;
                }

                if (statsEntry.IsFirstPageOfSession)
                    subData.Sessions++;

                subData.Bandwidth += logEntry.BytesReceived + logEntry.BytesSent;

                HasChanged = true;
            }
        }

        public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
        {
            TextStatsItemRecord item = new TextStatsItemRecord();
            item.Load(reader);
            return item;
        }
    }
}
