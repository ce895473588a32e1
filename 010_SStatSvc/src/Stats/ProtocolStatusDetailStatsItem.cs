/*
 * For requests with status 400 or above, counts hits, page views, sessions and the bytes sent plus
 * received, per status code and URL stem, under the "protocolstatusdetail" name.
 */
using System;
using System.IO;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.Config;

namespace SStatSvc.Stats
{
	public class ProtocolStatusDetailStatsItem : DailyTotalStatsBase
	{
		public ProtocolStatusDetailStatsItem(SiteSettings detailsIn) : base(detailsIn,"protocolstatusdetail") { }

		public override void Process(LogFileEntry logEntry, StatsEntryInfo statsEntry, Hit theHit, SessionItemRecord theSession, SiteSettings details)
		{
			if(theHit.ProtocolStatus >= 400)
			{
				// The key joins status and stem with '|', e.g. "404|/missing.html".
				string key = String.Format("{0}|{1}",logEntry.ProtocolStatus,logEntry.URIStem);
				TextStatsItemRecord theValue = GetOrAddTextItem(key);
				theValue.Hits++;
				if(statsEntry.IsPageView)
				{
					theValue.PageViews++;
				}
				// Sessions here counts the first hit on this URL in each session, not new
				// sessions.
				if(theHit.FirstHitOnThisURLForSession)
				{
					theValue.Sessions++;
				}
				theValue.Bandwidth += logEntry.BytesReceived + logEntry.BytesSent;
				HasChanged = true;
			}
		}

		public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
		{
			TextStatsItemRecord theItem = new TextStatsItemRecord();
			theItem.Load(reader);
			return theItem;
		}
	}
}
