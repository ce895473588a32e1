/*
 * Defines counters of hits, sessions, page views and bandwidth, written as one binary record, and
 * a string-keyed subclass. The subclass writes a leading Int32 size, then the string, then the
 * counters; Load reads the same fields in the same order and discards the size. The base Key is 0,
 * the subclass keys on Value, and ToString and GetHashCode follow the key.
 */
using SStatSvc.LogFiles.Smarter;
using SStatSvc.Utility;
using System.IO;

namespace SStatSvc.Stats
{
    public class AdvancedStatsItem : ItemRecordBase
    {
        private const int SizeHits = 4;
        private const int SizeSessions = 4;
        private const int SizePageViews = 4;
        private const int SizeBandwidth = 8;
        /// <summary>
        /// 4 + 4 + 4 + 8 = 20, the bytes written by SaveHoulyData for three Int32 counters and one
        /// Int64.
        /// </summary>
        protected const int DataSize =  20;
        public int Hits = 0;
        public int Sessions = 0;
        public int PageViews = 0;
        public long Bandwidth = 0;

        public override string ToString()
        {
            return Key.ToString();
        }

        public override int GetHashCode()
        {
            return Key.GetHashCode();
        }

        public virtual object Key
        {
            get
            {
                return 0;
            }
        }

        protected AdvancedStatsItem()
        { 
        }

        /// <summary>
        /// The write order here must match LoadHourlyData's read order, or every later field is
        /// misread.
        /// </summary>
        protected void SaveHoulyData(BinaryWriter writer)
        {
            writer.Write(Hits);
            writer.Write(Sessions);
            writer.Write(PageViews);
            writer.Write(Bandwidth);
        }

        protected void LoadHourlyData(BinaryReader reader)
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

    public class AdvancedStatsItemString : AdvancedStatsItem
    {
        public string Value = string.Empty;

        public AdvancedStatsItemString()
        {
        }

        public override object Key
        {
            get
            {
                return Value;
            }
        }

        public override void Save(BinaryWriter writer)
        {
            // For "abc" this writes 3 + 1 + 20 = 24. BinaryWriter prefixes the string with a 7-bit
            // length and writes it as UTF-8, so the figure equals the bytes written only for ASCII
            // strings under 128 characters.
            writer.Write(Value.Length + 1 + DataSize);
            writer.Write(Value);
            SaveHoulyData(writer);
        }

        public override void Load(BinaryReader reader)
        {
            // The size is read only to advance the stream; its value is not checked.
            reader.ReadInt32();
            Value = reader.ReadString();
            LoadHourlyData(reader);
        }

        public override void Clear()
        {
            Value = string.Empty;
            base.Clear();
        }
    }
}
