/*
 * Tallies hits per status code and spider ID, and defines the record layout these daily totals
 * share. ProtocolStatusStatsItem_Spider fills IntStatsItemRecord_Spider records keyed by the pair.
 * DailyTotalStatsRecordBase holds four counters and writes and reads them in one fixed order. The
 * spider record prefixes those counters with a byte size, the spider ID and the status value.
 */
using System.IO;
using System.Diagnostics;
using System.Data.SqlTypes;
using SStatSvc;
using SStatSvc.Data;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.Config;
using SStatSvc.Utility;

namespace SStatSvc.Stats
{
	public class ProtocolStatusStatsItem_Spider : DailyTotalStatsBase
	{
		public ProtocolStatusStatsItem_Spider(SiteSettings detailsIn) : base(detailsIn,"spdrprotocolstatus") { }
	
		public override void Process(LogFileEntry logEntry, StatsEntryInfo statsEntry, Hit theHit, SessionItemRecord theSession, SiteSettings details) 
		{
			// One record per pair of status and spider, e.g. 200 from spider 3 and 200 from spider
			// 5 are kept apart.
			int key = logEntry.ProtocolStatus;
			int spiderID = theHit.SpiderID;

			IntStatsItemRecord_Spider theValue = GetOrAddIntItem_Spider(key,spiderID);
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

		public override DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
		{
			IntStatsItemRecord_Spider theItem = new IntStatsItemRecord_Spider();
			theItem.Load(reader);
			return theItem;
		}
	}

	public class DailyTotalStatsRecordBase : ItemRecordBase
	{
		public int Hits;
		public int Sessions;
		public int PageViews;
		public long Bandwidth;
		public override string ToString() { return Key.ToString(); }
		public override int GetHashCode() { return Key.GetHashCode(); }

		/// <summary>
		/// The base key is 0; ToString and GetHashCode both go through Key, so subclasses override
		/// it to give records their identity.
		/// </summary>
		public virtual object Key
		{
			get
			{
				return 0;
			}
		}

		private const int SizeHits = 4;
		private const int SizeSessions = 4;
		private const int SizePageViews = 4;
		private const int SizeBandwidth = 8;
		/// <summary>
		/// 4+4+4+8 = 20 bytes, the length that SaveHourlyData writes.
		/// </summary>
		protected const int DataSize = SizeHits+SizeSessions+SizePageViews+SizeBandwidth;

		/// <summary>
		/// Field order must match LoadHourlyData exactly, or every count read back is shifted.
		/// </summary>
		protected void SaveHourlyData( BinaryWriter writer )
		{
			writer.Write( Hits );
			writer.Write( Sessions );
			writer.Write( PageViews );
			writer.Write( Bandwidth );
		}

		protected void LoadHourlyData( BinaryReader reader )
		{
			Hits = reader.ReadInt32();
			Sessions = reader.ReadInt32();
			PageViews = reader.ReadInt32();
			Bandwidth = reader.ReadInt64();
		}
		public override void Clear()
		{
			Hits = 0;
			Sessions = 0;
			PageViews = 0;
			Bandwidth = 0;
		}
	}

	public class IntStatsItemRecord_Spider : DailyTotalStatsRecordBase
	{
		public int Value;
		public override object Key
		{
			get
			{
				return Value;
			}
		}
		public int SpiderID = -1;

		public override void Save( BinaryWriter writer )
		{
			// The size counts the bytes that follow it: 4 for SpiderID, 4 for Value and 20 for the
			// counters, 28 in all.
			writer.Write(4+4+DataSize);
			writer.Write(SpiderID);
			writer.Write(Value);
			SaveHourlyData(writer);
		}

		public override void Load( BinaryReader reader )
		{
			// The size prefix is consumed so that the reads after it line up with Save's layout.
			int size = reader.ReadInt32();
			SpiderID = reader.ReadInt32();
			Value = reader.ReadInt32();
			LoadHourlyData(reader);
		}
		public override void Clear()
		{
			// Restores the field initializer values, then zeroes the counters through the base
			// class.
			SpiderID = -1;
			Value = 0;
			base.Clear();
		}
	}
}
