/*
 * Totals hits, page views, sessions and bandwidth per user name and spider ID for the daily stats,
 * ignoring responses with status 400 or above.
 */
using RalveLia.Config;
using SStatSvc.Config;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;
using System.IO;

namespace SStatSvc.Stats
{
	public class UsernameStatsItem_Spider : DailyTotalStatsBase
	{
		public UsernameStatsItem_Spider(SiteSettings detailsIn) : base(detailsIn, "spdrusernames") { }

		public override void Process(LogFileEntry logEntry, StatsEntryInfo statsEntry, Hit theHit, SessionItemRecord theSession, SiteSettings details)
		{
			if (theHit.ProtocolStatus >= 400)
				return;
			TextStatsItemRecord_Spider item = GetOrAddTextItem_Spider(logEntry.UserName, theHit.SpiderID);
			// Partial-content (206) responses add no hit or page view but still count toward
			// sessions and bandwidth.
			if (theHit.ProtocolStatus != 206)
			{
				item.Hits++;

				if (statsEntry.IsPageView)
					item.PageViews++;
			}

			if (statsEntry.IsNewSession)
				item.Sessions++;
			
			// Bandwidth counts bytes in both directions: for example, 500 received plus 2000 sent
			// adds 2500.
			item.Bandwidth += logEntry.BytesReceived + logEntry.BytesSent;
			HasChanged = true;
		}

		public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
		{
			TextStatsItemRecord_Spider rec = new TextStatsItemRecord_Spider();
			rec.Load(reader);
			return rec;
		}
	}
}
