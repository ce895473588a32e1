/*
 * Keeps hour-by-hour hits, sessions, page views, bandwidth and raw bandwidth for up to 31 days as
 * five fixed 31×24 arrays. Save writes them to a binary stream as one length-prefixed block, and
 * Load reads them back. Both must use the same array order and byte offsets.
 */
using System;
using System.IO;

namespace SStatSvc.Stats
{
    public class ActivityStatsItemRecord : Utility.ItemRecordBase
    {
        /// <summary>
        /// Byte sizes: 31 days × 24 hours = 744 cells, times 4 bytes per Int32 = 2976, or times 8
        /// bytes per Int64 = 5952.
        /// </summary>
        const int SizeHits = 2976;
        public Int32[,] HourlyHits = new Int32[31, 24];

        const int SizeSessions = 2976;
        public Int32[,] HourlySessions = new Int32[31, 24];

        const int SizePageViews = 2976;
        public Int32[,] HourlyPageViews = new Int32[31, 24];

        const int SizeBandwidth = 5952;
        public Int64[,] HourlyBandwidth = new Int64[31, 24];

        const int SizeRawBandwidth = 5952;
        public Int64[,] HourlyRawBandwidth = new Int64[31, 24];

        /// <summary>
        /// Initializes a new instance of the <see cref="ActivityStatsItemRecord"/> class.
        /// </summary>
        public ActivityStatsItemRecord()
        { 

        }

        /// <summary>
        /// Packs the arrays back to back into one 20832-byte buffer (2976 × 3 + 5952 × 2) in the
        /// order hits, sessions, page views, bandwidth, raw bandwidth. Each array is copied
        /// row-major, day then hour.
        /// </summary>
        public override void Save(BinaryWriter writer)
        {
            byte[] data = new byte[SizeHits + SizeSessions + SizePageViews + SizeBandwidth + SizeRawBandwidth];
            Buffer.BlockCopy(HourlyHits, 0, data, 0, SizeHits);
            Buffer.BlockCopy(HourlySessions, 0, data, SizeHits, SizeSessions);
            Buffer.BlockCopy(HourlyPageViews, 0, data, SizeHits + SizeSessions, SizePageViews);
            Buffer.BlockCopy(HourlyBandwidth, 0, data, SizeHits+ SizeSessions + SizePageViews, SizeBandwidth);
            Buffer.BlockCopy(HourlyRawBandwidth, 0, data, SizeHits+ SizeSessions + SizePageViews + SizeBandwidth, SizeRawBandwidth);

            // Load reads this length prefix but ignores it and always expects 20832 bytes.
            writer.Write(SizeHits + SizeSessions + SizePageViews + SizeBandwidth + SizeRawBandwidth);
            writer.Write(data);            
        }

        public override void Load(BinaryReader reader)
        {
            byte[] data = new byte[SizeHits + SizeSessions + SizePageViews + SizeBandwidth + SizeRawBandwidth];
            reader.ReadInt32();
            // If the stream holds fewer bytes, ReadBytes returns a shorter array and the block
            // copies below throw.
            data = reader.ReadBytes(SizeHits + SizeSessions + SizePageViews + SizeBandwidth + SizeRawBandwidth);
            Buffer.BlockCopy(data, 0, HourlyHits, 0, SizeHits);
            Buffer.BlockCopy(data,SizeHits, HourlySessions, 0, SizeSessions);
            Buffer.BlockCopy(data,SizeHits + SizeSessions, HourlyPageViews, 0, SizePageViews);
            Buffer.BlockCopy(data, SizeHits + SizeSessions + SizePageViews, HourlyBandwidth, 0, SizeBandwidth);
            Buffer.BlockCopy(data, SizeHits + SizeSessions + SizePageViews + SizeBandwidth, HourlyRawBandwidth, 0, SizeRawBandwidth);
        }

        public override void Clear()
        {
            // 744 is the total element count, since Array.Clear treats a multidimensional array as
            // flat.
            Array.Clear(HourlyHits, 0, (31 * 24));
            Array.Clear(HourlySessions, 0, (31 * 24));
            Array.Clear(HourlyPageViews, 0, (31 * 24));
            Array.Clear(HourlyBandwidth, 0, (31 * 24));
            Array.Clear(HourlyRawBandwidth, 0, (31 * 24));
        }
    }
}
