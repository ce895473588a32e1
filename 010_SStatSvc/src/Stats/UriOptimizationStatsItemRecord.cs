using System;

using System.IO;

using SStatSvc.Utility;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.Config;

namespace SStatSvc.Stats
{
    public class UriOptimizationStatsItemRecord : DailyTotalStatsBandwidthSplitRecordBase
    {
    
        #region Public Variables

        public string uri = string.Empty;
        public long timeTakenMS;

        #endregion

        #region Key Get Property
        public override object Key
        {
            get { return uri; }
        }
        #endregion

        #region Methods

        /// <summary>
        /// This function saves data for this object to the parameter Stream.
        /// </summary>
        /// <param name="writer">BinaryWriter</param>
        public override void Save(System.IO.BinaryWriter writer)
        {
            // Item Length: Int32
            int length = uri.Length + 1 + 8 + (7 * 4);
            writer.Write(length);

            // uri
            writer.Write(uri);

            // timeTakenMS
            writer.Write(timeTakenMS);

            // Save hour data
            SaveHourlyData(writer);
        }

        /// <summary>
        /// This function loads data from the parameter Stream into this object.
        /// </summary>
        /// <param name="reader">BinaryReader</param>
        public override void Load(System.IO.BinaryReader reader)
        {
            // The length is read only to move past it and is not used to check the record.
            int length = reader.ReadInt32();

            // uri
            uri = reader.ReadString();

            // timeTakenMS
            timeTakenMS = reader.ReadInt64();

            // Load hourly data
            LoadHourlyData(reader);
        }

        /// <summary>
        /// This function resets variables for reuse.
        /// </summary>
        public override void Clear()
        {
            uri = string.Empty;
            timeTakenMS = 0;

            // Reset the base
            base.Clear();
        }
        #endregion
    }
}
