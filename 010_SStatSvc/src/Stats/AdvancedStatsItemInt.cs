/*
 * A stats item keyed by a single int Value, written as type tag 24, then the Value, then the base
 * class's hourly data.
 */
using System.IO;

namespace SStatSvc.Stats
{
	public class AdvancedStatsItemInt : AdvancedStatsItem
	{
		public int Value;
        public AdvancedStatsItemInt()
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
            writer.Write(24); // item type
            writer.Write(Value);
            SaveHoulyData(writer);
        }

        /// <summary>
        /// Load must read in the same order Save writes; the type tag is read and discarded.
        /// </summary>
        public override void Load(BinaryReader reader)
        {
            reader.ReadInt32(); // pull the type out
            Value = reader.ReadInt32();
            LoadHourlyData(reader);
        }

        public override void Clear()
        {
            Value = 0;
            base.Clear();
        }
    

    
    }
}
