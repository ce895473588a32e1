using System;
using System.IO;
using System.Text;
using ICSharpCode.SharpZipLib.Zip;
using SStatSvc.Config;
using SStatSvc.Utility;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;

namespace SStatSvc.Stats
{
	#region ActivityStatsItem Stats Item

	/// <summary>
	/// Activity stats item that tracks hourly hits, page views, sessions and bandwidth for a month
	/// </summary>
    public class ActivityStatsItem : StatsItemBase
    {
        #region Member Variables

        public ActivityStatsItemRecord record = new ActivityStatsItemRecord();
        public static object ActivityStatsLocker = "Activity Stats Locker"; // ACTIVITY STATS LOCKER - this should not need to be synched across sites, but it will be

        SiteSettings details = null;
        private StandardHeader header = new StandardHeader("RalveLia.Activity", (byte)100);
        private DateTime CurrentlyLoaded = DateTime.MinValue;

        #endregion

        /// <summary>
        /// Default constructor
        /// </summary>
        public ActivityStatsItem(SiteSettings detailsIn)
        {
            this.details = detailsIn;
            Clear();
        }

        /// <summary>
        /// Processes logfile data for the item
        /// </summary>
        /// <param name="logEntry">Current log entry data</param>
        /// <param name="statsEntry">Current stats entry data</param>
        /// <param name="theHit">Current hit data</param>
        /// <param name="theSession">Current session data</param>
        public override void Process(LogFileEntry logEntry, StatsEntryInfo statsEntry, Hit theHit, SessionItemRecord theSession, SiteSettings details)
        {
            // Hours and days come from the site's stat time, not the raw log time; the day becomes
            // a zero-based index into the month arrays.
            DateTime statDate = details.StatTime(logEntry.LogTime);
            int iDay = statDate.Day - 1;
            int iHour = statDate.Hour;
            // Hits, page views, sessions and bandwidth count only non-error responses, while raw
            // bandwidth below counts every entry.
            if (theHit.ProtocolStatus < 400) // Only log bandwidth for files not in error
            {
                if (theHit.ProtocolStatus != 206) // 206 == partial transfer, so don't count the hit
                {
                    record.HourlyHits[iDay, iHour] += 1;
                    if (statsEntry.IsPageView)
                        record.HourlyPageViews[iDay, iHour] += 1;
                }
                if (statsEntry.IsNewSession)
                    record.HourlySessions[iDay, iHour] += 1;
                record.HourlyBandwidth[iDay, iHour] += logEntry.BytesSent + logEntry.BytesReceived;
            }
            // Raw bandwidth includes error responses, so it is always at least the regular
            // bandwidth for the same hour.
            record.HourlyRawBandwidth[iDay, iHour] += logEntry.BytesSent + logEntry.BytesReceived;
        }

        /// <summary>
        /// Saves all the data to disk
        /// </summary>
        public override void Save(DateTime Day, bool AutoCommit)
        {
            string filename = string.Empty;
            BinaryWriter writer = null;
            ZipOutputStream memStream = null;
            try
            {
                // Don't want to write during a ~read in LogProcessor
                lock (ActivityStatsLocker)
                {
                    filename = FileHelper.GetSaveFileByMonth("activity", details.FullSmarterLogPath, Day, true);
                    // The file is opened with Create, so each save fully replaces the month's
                    // file.
                    memStream = new ZipOutputStream(FileHelper.SafeOpenFile(filename, FileMode.Create, FileAccess.Write));
                    memStream.SetLevel(ServerSettings.Settings.CompressionLevel);
                    memStream.PutNextEntry(new ZipEntry("Activity"));
                    writer = new BinaryWriter(memStream, Encoding.ASCII);

                    // The header date range is reset to the month containing Day before being
                    // written.
                    StatsItemQuery.GetMonthlyHeaderDates(ref header.DateStart, ref header.DateEnd, Day);
                    header.Write(writer);
                    record.Save(writer);
                    memStream.CloseEntry();
                    memStream.Finish(); // Done with writing
                    memStream.Close();
                }
            }
            finally
            {
                if (null != writer)
                {
                    writer.Close();
                    writer = null;
                }
            }
        }

        /// <summary>
        /// Loads all the data for the item from disk
        /// </summary>
        public override void Load(DateTime Day)
        {
            string filename = string.Empty;

            BinaryReader reader = null;
            Stream memStream = null;
            ZipFile zip = null;

            // A month already in memory is not reloaded from disk, so a repeated Load keeps the
            // current counters.
            if (CurrentlyLoaded.Year == Day.Year && CurrentlyLoaded.Month == Day.Month)
                return;

            // Clearing before loading means a missing file leaves the month empty rather than
            // holding the previous month's data.
            Clear();
            // The month is marked loaded before reading; if reading throws, the data and the
            // loaded month are cleared again so a later call reads from disk.
            CurrentlyLoaded = Day;
            try
            {
                filename = FileHelper.GetSaveFileByMonth("activity", details.FullSmarterLogPath, Day, true);

                if (File.Exists(filename))
                {
                    // Don't let ~save mess up the file when doing ~read
                    lock (ActivityStatsLocker)
                    {
                        zip = new ZipFile(FileHelper.SafeOpenFile(filename, FileMode.Open, FileAccess.Read));
                        ZipEntry entry = zip.GetEntry("Activity");
                        memStream = zip.GetInputStream(entry);
                        reader = new BinaryReader(memStream, Encoding.ASCII);

                        header.Read(reader);

                        // Bytes between the header and its data offset are skipped so newer
                        // headers with extra fields still load.
                        if (header.DataOffset - header.Length > 0)
                            reader.ReadBytes(header.DataOffset - header.Length); // Pad offset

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
                if (memStream != null)
                    memStream.Close();

                if (null != reader)
                {
                    reader.Close();
                    reader = null;
                }

                if (zip != null)
                    zip.Close();
            }
        }

        /// <summary>
        /// Clears all stored data
        /// </summary>
        public override void Clear()
        {
            header.Clear();
            record.Clear();
            // Resetting the loaded month forces the next Load to read from disk.
            CurrentlyLoaded = DateTime.MinValue;
        }
    }

    #endregion
}
