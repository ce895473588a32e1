/*
 * Counts, per raw user-agent string, the hits, page views, sessions and bandwidth of requests with
 * status below 400. Each agent gets a TextStatsItemRecord stored under the name "useragents".
 */
using System.IO;

namespace SStatSvc.Stats
{
    /// <summary>
    /// Collects daily totals per user agent.
    /// </summary>
    public class UserAgentStatsItem : Stats.DailyTotalStatsBase
    {
		public UserAgentStatsItem(SStatSvc.Config.SiteSettings detailsIn)
			: base(detailsIn, "useragents")
		{
		}
		
        public override void Process(SStatSvc.LogFiles.LogFileEntry logEntry, Stats.StatsEntryInfo statsEntry, SStatSvc.LogFiles.Smarter.Hit theHit, SStatSvc.LogFiles.Smarter.SessionItemRecord theSession,
	        SStatSvc.Config.SiteSettings details)
        {
			if (theHit.ProtocolStatus < 400)
			{
                TextStatsItemRecord tr = GetOrAddTextItem(logEntry.UserAgent);
				// 206 partial responses add no hit or page view, but still count toward sessions
				// and bandwidth.
				if (theHit.ProtocolStatus != 206)
				{
					tr.Hits++;
					if (statsEntry.IsPageView)
					{
						tr.PageViews++;
					}
				}
				if (statsEntry.IsNewSession)
				{
					tr.Sessions++;
				}
				tr.Bandwidth += (logEntry.BytesReceived + logEntry.BytesSent);
				// Marks the item as changed so its data gets saved.
				HasChanged = true;
			}
        }

        /// <summary>
        /// Each stored entry is read back as a TextStatsItemRecord.
        /// </summary>
        public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
        {
            TextStatsItemRecord t = new TextStatsItemRecord();
			t.Load(reader);
			return t;
        }

	}
}
