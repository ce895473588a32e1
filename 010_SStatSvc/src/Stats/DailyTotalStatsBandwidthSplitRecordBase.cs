/*
 * Holds one day's totals for a keyed stats item (hits, sessions, page views, and bandwidth split
 * into inbound and outbound bytes). It writes and reads them in a fixed binary layout.
 */
using System;
using System.IO;
using SStatSvc.Resources;
using SStatSvc.Utility;

namespace SStatSvc.Stats
{
	/// <summary>A record to track item totals for a single day</summary>
	public class DailyTotalStatsBandwidthSplitRecordBase : SStatSvc.Utility.ItemRecordBase
	{
		public int Hits;
		public int Sessions;
		public int PageViews;
		public Int64 BandwidthIn;
		public Int64 BandwidthOut;

		public override string ToString()
		{
			return Key.ToString();
		}

		public override int GetHashCode()
		{
			return Key.GetHashCode();
		}
		
		/// <summary>
		/// Base key is 0; subclasses override it, and ToString and GetHashCode both go through it.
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
        private const int SizeBandwidthIn = 8;
        private const int SizeBandwidthOut = 8;

		/// <summary>
		/// Byte size of the hourly block: 4+4+4+8+8 = 28.
		/// </summary>
		protected const int DataSize = 28;

		public DailyTotalStatsBandwidthSplitRecordBase()
		{
		}
		
		/// <summary>
		/// Field order must match LoadHourlyData exactly, or every value after a mismatch is
		/// misread.
		/// </summary>
		protected void SaveHourlyData(BinaryWriter writer)
		{
			writer.Write(Hits);
			writer.Write(Sessions);
			writer.Write(PageViews);
			writer.Write(BandwidthIn);
			writer.Write(BandwidthOut);
		}

		protected void LoadHourlyData(BinaryReader reader)
		{
			Hits = reader.ReadInt32();
			Sessions = reader.ReadInt32();
			PageViews = reader.ReadInt32();
			BandwidthIn = reader.ReadInt64();
			BandwidthOut = reader.ReadInt64();
		}

		public override void Clear()
		{
			Hits = 0;
			Sessions = 0;
			PageViews = 0;
			BandwidthIn = 0;
			BandwidthOut = 0;
		}
	}
}
