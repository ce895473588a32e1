using System;
using System.IO;
using System.Text;
using ICSharpCode.SharpZipLib.Zip;
using SStatSvc.Config;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.Utility;

namespace SStatSvc.Stats
{
    /// <summary>
    /// Ralvelia activity hourly information
    /// </summary>
    public class ActivityStatsItem_Spider : StatsItemBase
    {
        #region Member Variables
        /// <summary>
        /// Static, so saves and loads for every site and instance take turns on this one lock.
        /// </summary>
        public static object ActivityStatsLocker = "Activity Stats Locker"; //Monitor on file access

        //Member Variables
        private SiteSettings details;
        /// <summary>
        /// MinValue means no month is loaded, so the next Load reads from disk.
        /// </summary>
        private DateTime CurrentlyLoaded = DateTime.MinValue;
        public ActivityStatsItemRecord record = new ActivityStatsItemRecord();
        private StandardHeader header = new StandardHeader("RalveLia.Activity", 100);
        #endregion

        #region Constructors
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="detailsIn">The website details for this item</param>
        public ActivityStatsItem_Spider(SiteSettings detailsIn)
        {
            //Create the stats item and the timespan object for the current stats item
            this.details = detailsIn;
            this.Clear();
        }
        #endregion

        #region Processing and Save/Load
        /// <summary>
        /// Process log file information
        /// </summary>
        public override void Process(LogFileEntry logEntry, StatsEntryInfo statsEntry, Hit theHit, SessionItemRecord theSession, SiteSettings details)
        {
            //Get the stat data converted to local time and stat time for proper timespan values
            DateTime dt = details.StatTime(logEntry.LogTime); ;

            // Arrays are indexed by zero-based day and by hour 0 to 23. For example, the 15th at
            // 14:30 maps to [14, 14].
            int day = dt.Day - 1;
            int hour = dt.Hour;

            // Only statuses below 400 count toward hits, page views, sessions and bandwidth.
            if (theHit.ProtocolStatus < 400)
            {
                //206 = partial download....would incorrectly inflate stats if counted
                if (theHit.ProtocolStatus != 206)
                {
                    record.HourlyHits[day, hour]++;
                    if (statsEntry.IsPageView)
                        record.HourlyPageViews[day, hour]++;
                }

                // A 206 response still counts toward sessions and bandwidth, just not toward hits
                // or page views.
                if (statsEntry.IsNewSession)
                    record.HourlySessions[day, hour]++;

                record.HourlyBandwidth[day, hour] += logEntry.BytesReceived + logEntry.BytesSent;
            }
            // Raw bandwidth counts every response, whatever its status.
            record.HourlyRawBandwidth[day, hour] += logEntry.BytesReceived + logEntry.BytesSent; //not protocol dependent
        }

        /// <summary>
        /// Save this stats item
        /// </summary>
        /// <param name="Day">The day being saved</param>
        public override void Save(DateTime Day, bool AutoCommit)
        {
            string path = string.Empty;
            BinaryWriter writer = null;
            ZipOutputStream zipOutputStream = null;

            try
            {
                lock (ActivityStatsLocker)
                {
                    // There is one file per month, and FileMode.Create overwrites it completely
                    // with the current in-memory record.
                    path = FileHelper.GetSaveFileByMonth("spdractivity", this.details.FullSmarterLogPath, Day, true);
                    
                    zipOutputStream = new ZipOutputStream(FileHelper.SafeOpenFile(path, FileMode.Create, FileAccess.Write));
                    zipOutputStream.SetLevel(ServerSettings.Settings.CompressionLevel);
                    zipOutputStream.PutNextEntry(new ZipEntry("Activity"));
                    // ASCII encoding must match the reader in Load.
                    writer = new BinaryWriter(zipOutputStream, System.Text.Encoding.ASCII);
                    //Set the header date time values
                    StatsItemQuery.GetMonthlyHeaderDates(ref this.header.DateStart, ref this.header.DateEnd, Day);

                    //Write
                    header.Write(writer);
                    record.Save(writer);

                    //Close streams
                    zipOutputStream.CloseEntry();
                    // Finish writes the zip trailer so that ZipFile can open the archive in Load.
                    zipOutputStream.Finish();
                    zipOutputStream.Close();
                }
            }
            finally
            {
                //Close
                if (writer != null)
                {
                    writer.Close();
                    writer = null;
                }
            }
        }

        /// <summary>
        /// Load this stats item
        /// </summary>
        /// <param name="Day">The day being loaded</param>
        public override void Load(DateTime Day)
        {
            string path = string.Empty;
            BinaryReader reader = null;
            Stream stream = null;
            ZipFile zipFile = null;

            //If loaded, then we are done here
            if (CurrentlyLoaded.Year == Day.Year && CurrentlyLoaded.Month == Day.Month)
                return;

            this.Clear();
            // Set before reading; if reading throws, the data and the loaded month are cleared
            // again so a later call reads from disk. A missing file leaves an empty record for the month.
            CurrentlyLoaded = Day;
            try
            {
                path = FileHelper.GetSaveFileByMonth("spdractivity", this.details.FullSmarterLogPath, Day, true);

                //If the file exists, load it
                if (System.IO.File.Exists(path))
                {
                    lock (ActivityStatsLocker)
                    {
                        //Create the stream and file
                        zipFile = new ZipFile(FileHelper.SafeOpenFile(path, System.IO.FileMode.Open, System.IO.FileAccess.Read));
                        ZipEntry zipEntry = zipFile.GetEntry("Activity");
                        stream = zipFile.GetInputStream(zipEntry);
                        reader = new BinaryReader(stream, System.Text.Encoding.ASCII);
                        //Read the header and check the version
                        header.Read(reader);

                        //If something bad happened and the data offset is not the length of the header, then read the difference
                        //to correct the position.
                        if (header.DataOffset - header.Length > 0)
                            reader.ReadBytes(header.DataOffset - header.Length);

                        //Read the items
                        record.Load(reader);
                    }
                }
            }
            catch
            {
                Clear();
                throw;
            }
            finally
            {
                //Close
                if (stream != null)
                    stream.Close();
                if (reader != null)
                {
                    reader.Close();
                    reader = null;
                }
                if (zipFile != null)
                    zipFile.Close();
            }
        }
        #endregion

        /// <summary>
        /// Clear all data
        /// </summary>
        public override void Clear()
        {
            this.header.Clear();
            // Resetting CurrentlyLoaded forces the next Load to read from disk.
            this.record.Clear();
            
            //Set to unloaded
            CurrentlyLoaded = DateTime.MinValue;
        }
    }
}
