/*
 * Accumulates per-URI-stem daily totals from each processed hit, keyed by the raw URIStem text of
 * the log entry rather than by its lookup ID.
 */
using System;
using System.ServiceProcess;
using System.Diagnostics;
using System.IO;

using RalveLia.Data;
using SStatSvc.Utility;
using SStatSvc.Config;
using SStatSvc.SQL;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;

using ICSharpCode.SharpZipLib;

namespace SStatSvc.Stats
{
	[global::System.Serializable()]
	public class URIStatsItem : DailyTotalStatsBase
	{
		public URIStatsItem(SiteSettings detailsIn)
			: base(detailsIn, "uristems")
		{
		}

		// --------------------------------------------------------
		//	void Process(LogFileEntry, StatsEntryInfo, Hit, SessionItemRecord, SiteSettings)
		// --------------------------------------------------------

		public override void Process(SStatSvc.LogFiles.LogFileEntry logEntry, SStatSvc.Stats.StatsEntryInfo statsEntry, SStatSvc.LogFiles.Smarter.Hit theHit, SStatSvc.LogFiles.Smarter.SessionItemRecord theSession, SStatSvc.Config.SiteSettings details)
		{
			// Statuses of 400 and above are skipped entirely. A 206 partial response adds
			// bandwidth, and a session if it is the session's first hit on this URL, but no hit or
			// page view.
			if (theHit.ProtocolStatus < 400)
			{
				TextStatsItemRecord record = GetOrAddTextItem(logEntry.URIStem);
				if (theHit.ProtocolStatus != 206)
				{
					record.Hits++;
					if (statsEntry.IsPageView) record.PageViews++;
				}
				if (theHit.FirstHitOnThisURLForSession) record.Sessions++;
				// Bandwidth is the entry's bytes received plus bytes sent.
				record.Bandwidth += logEntry.BytesReceived + logEntry.BytesSent;
				HasChanged = true;
			}
		}
		public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
		{
			TextStatsItemRecord newItem = new TextStatsItemRecord();
			newItem.Load(reader);
			return newItem;
		}
	}
}
