using System;
using System.IO;
using SStatSvc.Config;
using SStatSvc.LogFiles;
using SStatSvc.Utility;
using SStatSvc.LogFiles.Smarter;

namespace SStatSvc.Stats
{
    /// <summary>
    /// Uri optimization stats that track the time taken to get to pages
    /// </summary>
    public class UriOptimizationStatsItemRecord_Spider : DailyTotalStatsBandwidthSplitRecordBase
    {
        #region Member Variables

        public string uri = string.Empty; // The URI to track
        public int spiderID = -1; // The SpiderID

        public long timeTakenMS = 0; // Time taken

        #endregion

        /// <summary>
        /// Gets the unique key for the record
        /// </summary>
        public override object Key
        {
            get { return uri; }
        }

        /// <summary>
        /// Saves the item to the stream
        /// </summary>
        /// <param name="writer">Binary output stream</param>
        public override void Save(BinaryWriter writer)
        {
            int temp = 0;
            // The length prefix counts one byte per character plus one for the string length
            // prefix, so it only matches the written size for short ASCII URIs.
            temp = uri.Length + 1;					// For the uri
            temp += 8 + 4 + 28;						// For the extra integer and the reads so far
            writer.Write(temp);

            writer.Write(spiderID);
            writer.Write(uri);
            writer.Write(timeTakenMS);

            SaveHourlyData(writer);
        }

        /// <summary>
        /// Loads the record from the reader
        /// </summary>
        /// <param name="reader">Binary input stream</param>
        public override void Load(BinaryReader reader)
        {
            // The length prefix is skipped rather than checked, so records are read purely by
            // field order.
            reader.ReadInt32();	    // Don't care about length
            spiderID = reader.ReadInt32(); // Read the spider ID
            uri = reader.ReadString(); // Read the URI
            timeTakenMS = reader.ReadInt64(); // Read the time taken
            LoadHourlyData(reader);
        }

        /// <summary>
        /// Clears all stored data
        /// </summary>
        public override void Clear()
        {
            spiderID = -1;
            uri = string.Empty;
            timeTakenMS = 0;

            base.Clear();
        }
    }
}
