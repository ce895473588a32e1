using System.IO;
using SStatSvc.Config;
using SStatSvc.LogFiles;
using SStatSvc.Utility;
using SStatSvc.LogFiles.Smarter;

namespace SStatSvc.Stats
{
    /// <summary>
    /// Text value record per spider for saving to a file
    /// </summary>
    public class TextStatsItemRecord_Spider : DailyTotalStatsRecordBase
    {
        /// <summary>
        /// The unique key for the record
        /// </summary>
        public override object Key
        {
            get { return Value; }
        }

        # region Member Variables

        public string Value = string.Empty;
        public int SpiderID = -1;

        #endregion

        /// <summary>
        /// Saves the object to the record
        /// </summary>
        /// <param name="writer">Output stream</param>
        public override void Save(BinaryWriter writer)
        {
            // One more four-byte field than the plain text record, for the spider ID written ahead
            // of the value.
            int recordLength = Value.Length + 1 + 4 + 4 + 4 + 4 + 4 + 4;	// For the string, the spider ID, plus hours
            writer.Write(recordLength);

            writer.Write(SpiderID);
            writer.Write(Value);

            SaveHourlyData(writer);
        }

        /// <summary>
        /// Loads the record from storage
        /// </summary>
        /// <param name="reader">The record input stream</param>
        public override void Load(BinaryReader reader)
        {
            // Fields are read in the order Save writes them: length, spider ID, value, hourly
            // data.
            reader.ReadInt32();	// Don't care about length
            SpiderID = reader.ReadInt32();
            Value = reader.ReadString();// Read the value
            LoadHourlyData(reader);
        }

        /// <summary>
        /// Clears all stored data
        /// </summary>
        public override void Clear()
        {
            SpiderID = -1;
            Value = string.Empty;

            base.Clear();
        }
    }
}
