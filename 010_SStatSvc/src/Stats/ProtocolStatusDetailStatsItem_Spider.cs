/*
 * Tallies error responses per spider under "spdrprotocolstatusdetail": each hit with status 400 or
 * above updates hits, page views, first-hit sessions and bandwidth in a record keyed by status and
 * URI stem together with the hit's spider id. LoadItem reads those spider text records back.
 */
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;
using SStatSvc.Config;

namespace SStatSvc.Stats
{
    public class ProtocolStatusDetailStatsItem_Spider : DailyTotalStatsBase
    {
        public ProtocolStatusDetailStatsItem_Spider(SiteSettings detailsIn)
            : base(detailsIn, "spdrprotocolstatusdetail")
	    {
	    }

        public override void Process(LogFileEntry logEntry, StatsEntryInfo statsEntry, Hit theHit, SessionItemRecord theSession, SiteSettings details)
	    {
            if (theHit.ProtocolStatus >= 400)
            {
                TextStatsItemRecord_Spider item;
                // The key joins status and stem with a pipe; a 404 on /a.htm gives "404|/a.htm".
                string key = string.Format("{0}|{1}", logEntry.ProtocolStatus, logEntry.URIStem);
                item = this.GetOrAddTextItem_Spider(key, theHit.SpiderID);
                item.Hits += 1;
                if (statsEntry.IsPageView)
                    item.PageViews += 1;
                if (theHit.FirstHitOnThisURLForSession)
                    item.Sessions += 1;
                // Bandwidth adds the bytes in both directions.
                item.Bandwidth += (logEntry.BytesReceived + logEntry.BytesSent);
                this.HasChanged = true;
            }
	    }

        public override SStatSvc.Stats.DailyTotalStatsRecordBase LoadItem(System.IO.BinaryReader reader)
        {
            TextStatsItemRecord_Spider rec = new TextStatsItemRecord_Spider();
            rec.Load(reader);
            return rec;
        }
    }
}
