/*
 * Adds each log entry's hit, page view, new session and bytes sent plus received into a record
 * keyed by its status code, under the "protocolstatus" name.
 */
using System.IO;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.Config;

namespace SStatSvc.Stats
{
	public class ProtocolStatusStatsItem : DailyTotalStatsBase
	{
		public ProtocolStatusStatsItem(SiteSettings detailsIn) : base(detailsIn,"protocolstatus") { }

		public override void Process(LogFileEntry logEntry, StatsEntryInfo statsEntry, Hit theHit, SessionItemRecord theSession, SiteSettings details)
		{
			IntStatsItemRecord theValue = GetOrAddIntItem(logEntry.ProtocolStatus);
			theValue.Hits++;
			if(statsEntry.IsPageView)
			{
				theValue.PageViews++;
			}
			if(statsEntry.IsNewSession)
			{
				theValue.Sessions++;
			}
			theValue.Bandwidth += logEntry.BytesReceived + logEntry.BytesSent;
			HasChanged = true;
		}

		/// <summary>
		/// Reads back the same record type that Process creates.
		/// </summary>
		public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
		{
			IntStatsItemRecord theItem = new IntStatsItemRecord();
			theItem.Load(reader);
			return theItem;
		}
	}
}
