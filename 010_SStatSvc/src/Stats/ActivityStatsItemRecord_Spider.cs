/*
 * Stores the spider-traffic hourly counts: hits, sessions, page views, bandwidth and raw bandwidth
 * for up to 31 days, each as a 31×24 array. The binary layout is the same as
 * ActivityStatsItemRecord. Save writes an int length and then one packed buffer, Load reads them
 * back at the same offsets, and Clear zeroes every cell.
 */
using System;
using System.IO;

namespace SStatSvc.Stats
{
    public class ActivityStatsItemRecord_Spider : Utility.ItemRecordBase
    {
        /// <summary>
        /// 744 cells × 4 bytes = 2976 for each Int32 array; the Int64 arrays below take 744 × 8 =
        /// 5952.
        /// </summary>
        const int SizeHits= 2976;
        public int[,] HourlyHits = new Int32[31, 24];

        const int SizeSessions = 2976;
        public int[,] HourlySessions = new Int32[31, 24];

        const int SizePageViews = 2976;
        public int[,] HourlyPageViews = new Int32[31, 24];

        const int SizeBandwidth = 5952;
        public Int64[,] HourlyBandwidth = new Int64[31, 24];

        const int SizeRawBandwidth = 5952;
        public Int64[,] HourlyRawBandwidth = new Int64[31, 24];
        
        /// <summary>
        /// Initializes a new instance of the <see cref="ActivityStatsItemRecord_Spider"/> class.
        /// </summary>
        public ActivityStatsItemRecord_Spider()
        {

        }

        /// <summary>
        /// The buffer is 20832 bytes. Offsets are cumulative: sessions start at 2976, page views at
        /// 5952, bandwidth at 8928 and raw bandwidth at 14880.
        /// </summary>
        public override void Save(BinaryWriter writer)
        {
            byte[] data = new byte[SizeHits + SizeSessions + SizePageViews + SizeBandwidth + SizeRawBandwidth];
            Buffer.BlockCopy(HourlyHits, 0, data, 0, SizeHits); 
            Buffer.BlockCopy(HourlySessions, 0, data, SizeHits, SizeSessions); 
            Buffer.BlockCopy(HourlyPageViews, 0, data, SizeHits + SizeSessions, SizePageViews);
            Buffer.BlockCopy(HourlyBandwidth, 0, data, SizeHits + SizeSessions + SizePageViews, SizeBandwidth);
            Buffer.BlockCopy(HourlyRawBandwidth, 0, data, SizeHits + SizeSessions + SizePageViews + SizeBandwidth, SizeRawBandwidth); 
     
            // This prefix is written but never checked on Load, which always reads a fixed 20832
            // bytes.
            writer.Write(SizeHits + SizeSessions + SizePageViews + SizeBandwidth + SizeRawBandwidth);
            writer.Write(data);            
        }

        public override void Load(BinaryReader reader)
        {          
            byte[] data = new byte[SizeHits + SizeSessions + SizePageViews + SizeBandwidth + SizeRawBandwidth];
            // Skips the length prefix written by Save.
            reader.ReadInt32();
            // A short read at the end of the stream returns fewer bytes, and the copies below then
            // throw.
            data = reader.ReadBytes(SizeHits + SizeSessions + SizePageViews + SizeBandwidth + SizeRawBandwidth);
            Buffer.BlockCopy(data, 0, HourlyHits, 0, SizeHits);
            Buffer.BlockCopy(data, SizeHits, HourlySessions, 0, SizeSessions);
            Buffer.BlockCopy(data, SizeHits + SizeSessions, HourlyPageViews, 0, SizePageViews);
            Buffer.BlockCopy(data, SizeHits + SizeSessions + SizePageViews, HourlyBandwidth, 0, SizeBandwidth);
            Buffer.BlockCopy(data, SizeHits + SizeSessions + SizePageViews + SizeBandwidth, HourlyRawBandwidth, 0, SizeRawBandwidth);
        }

        public override void Clear()
        { 
            // 31 * 24 is the element count of the whole array, not of one row.
            Array.Clear(HourlyHits, 0, (31 * 24));
            Array.Clear(HourlySessions, 0, (31 * 24));
            Array.Clear(HourlyPageViews, 0, (31 * 24)); 
            Array.Clear(HourlyBandwidth, 0, (31 * 24));
            Array.Clear(HourlyRawBandwidth, 0, (31 * 24)); 
        }
    }
}
