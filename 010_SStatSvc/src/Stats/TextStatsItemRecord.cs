using System.IO;
using SStatSvc.Config;
using SStatSvc.LogFiles;
using SStatSvc.Utility;
using SStatSvc.LogFiles.Smarter;

namespace SStatSvc.Stats
{
    /// <summary>
    /// Text value record for saving to a file
    /// </summary>
    public class TextStatsItemRecord : DailyTotalStatsRecordBase
    {
        # region Member Variables

        public string Value = string.Empty; // The text value

        #endregion 

        /// <summary>
        /// The unique key for the record
        /// </summary>
        public override object Key
        {
            get { return Value; }
        }

        /// <summary>
        /// Saves the object to the record
        /// </summary>
        /// <param name="writer">Output stream</param>
        public override void Save(BinaryWriter writer)
        {
            // Characters plus one length byte, plus five four-byte values for the hourly part,
            // giving 13 for a three-character value.
            int recordLength = Value.Length + 1 + 4 + 4 + 4 + 4 + 4;	// For the string plus hours
            writer.Write(recordLength);
            writer.Write(Value);

            SaveHourlyData(writer);
        }

        /// <summary>
        /// Loads the record from storage
        /// </summary>
        /// <param name="reader">The record input stream</param>
        public override void Load(BinaryReader reader)
        {
            // The leading length is read and discarded; the layout is the value string followed by
            // the hourly data.
            reader.ReadInt32();	// Don't care about length
            Value = reader.ReadString();// Read the value
            LoadHourlyData(reader);
        }

        /// <summary>
        /// Clears all stored data
        /// </summary>
        public override void Clear()
        {
            Value = string.Empty;

            base.Clear();
        }
    }
}
