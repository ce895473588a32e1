using System;
using System.Collections;
using System.IO;
using ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib.Zip.Compression;
using ICSharpCode.SharpZipLib.Zip.Compression.Streams;
using SStatSvc.Config;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.Utility;

namespace SStatSvc.Stats
{
	/// <summary>
	/// This is the base for any stats item that keeps total counts for 
	/// each day.
	/// </summary>
	public class DailyTotalStatsBase: StatsItemBase
	{

        /// <summary>
        /// Names of files held by any instance in this process, compared case-insensitively so that
        /// two spellings of the same path share one lock. The stored value is never read; only the
        /// presence of the key matters.
        /// </summary>
        private static Hashtable LockedFiles = System.Collections.Specialized.CollectionsUtil.CreateCaseInsensitiveHashtable();
        /// <summary>
        /// Waits until no other caller holds the name, polling every millisecond, then claims it.
        /// The hashtable lock is released before sleeping so that UnlockFile can get in. It is not
        /// reentrant: if the same thread locks a name twice without unlocking, it waits forever.
        /// </summary>
        private static void LockFile(string filename)
        {
            bool found = false;
            while (!found)
            {
                lock (LockedFiles.SyncRoot)
                {
                    if (!LockedFiles.ContainsKey(filename))
                    {
                        LockedFiles[filename] = 1;
                        break;
                    }
                }
                System.Threading.Thread.Sleep(1);
            }
        }
        /// <summary>
        /// Removing a name that is not held does nothing, so calling this twice or without a
        /// matching LockFile does no harm.
        /// </summary>
        private static void UnlockFile(string filename)
        {
            lock(LockedFiles.SyncRoot)
            {
                if (LockedFiles.ContainsKey(filename))
                    LockedFiles.Remove(filename);
            }
        }

        /// <summary>
        /// This is a locker used to keep stats processing synchronous.
        /// </summary>
        public static object StatsLocker = "StatsLocker";
        
        private string StatsDir;
        private StandardHeader header;
        private string FilenameID;

        /// <summary>
        /// Hashtable used to keep track of temporary fields between the
        /// processing of log items.
        /// </summary>
        public Hashtable WrapperLookup = new Hashtable();

        /// <summary>
        /// Whether or not the content has changed.
        /// </summary>
        protected bool HasChanged = false;

        private SiteSettings details;

        /// <summary>
        /// Holds the day that data is currently being processed for.  The day is
        /// set when Load is called.
        /// </summary>
        public DateTime _CurrentDay = DateTime.MinValue;

        /// <summary>
        /// Used to count the number of cpu rotations (for SleepRecords and
        /// SleepTime).
        /// </summary>
        private int CPUCounter = 0;

        /// <summary>
        /// Creates the DailyTotalStatsBase.
        /// </summary>
        /// <param name="detailsIn">The site details this stats item data should be collected for.</param>
        /// <param name="FilenameIn">The base filename to save the stats data as.</param>
        public DailyTotalStatsBase(SiteSettings detailsIn, string FilenameIn)
        {
            details = detailsIn;
            FilenameID = FilenameIn;
            header = new StandardHeader("RalveLia.Data", 101);
			if (details != null)
                StatsDir = details.FullSmarterLogPath;
            else
                StatsDir = "";
            // It starts with no table names. Subclasses that query tables fill these in
            // themselves.
            TableNames = new string[0];
        }


        /// <summary>
        /// Utility function to get a hashtable entry by the referrer site.
        /// </summary>
        /// <param name="val">The key to look up.</param>
        /// <returns>The value to corresponding with the given key.</returns>
        protected TextStatsItemRecord GetOrAddTextItem(string val)
        {
			TextStatsItemRecord wrapper;

			// A single lookup holds both string and int keys. Keys of different types never
			// collide, but the cast in the else branch assumes that each subclass uses only one
			// record type.
			object o = WrapperLookup[val];
			if(o == null)
			{
				wrapper = new TextStatsItemRecord();
				wrapper.Value = val;
				WrapperLookup[val] = wrapper;
			}
			else
				wrapper = (TextStatsItemRecord)o;
			return wrapper;
        }


		/// <summary>
		/// Utility function to get a hashtable entry by the referrer site.
		/// </summary>
		/// <param name="val">The key to look up.</param>
		/// <param name="spiderId">The spider id to record for the given value.</param>
		/// <returns>The value to corresponding with the given key.</returns>
		protected TextStatsItemRecord_Spider GetOrAddTextItem_Spider(string val, int spiderId)
		{
			TextStatsItemRecord_Spider wrapper;

			object o = WrapperLookup[val];
			if(o == null)
			{
				wrapper = new TextStatsItemRecord_Spider();
				wrapper.Value = val;
				// The spider id is only recorded when the record is first created. Later calls
				// with a different id leave it unchanged.
				wrapper.SpiderID = spiderId;
				WrapperLookup[val] = wrapper;
			}
			else
				wrapper = (TextStatsItemRecord_Spider)o;
			return wrapper;
		}
  

		/// <summary>
		/// Utility function to get a hashtable entry by the referrer site.
		/// </summary>
		/// <param name="val">The key to look up.</param>
		/// <returns>The value to corresponding with the given key.</returns>
        protected IntStatsItemRecord GetOrAddIntItem(int val)
		{
			IntStatsItemRecord wrapper;

			object o = WrapperLookup[val];
			if(o == null)
			{
				wrapper = new IntStatsItemRecord();
				wrapper.Value = val;
				WrapperLookup[val] = wrapper;
			}
			else
				wrapper = (IntStatsItemRecord)o;
			return wrapper;
        }


		/// <summary>
		/// Utility function to get a hashtable entry by the referrer site.
		/// </summary>
		/// <param name="val">The key to look up.</param>
		/// <param name="spiderId">The spider id to record for the key.</param>
		/// <returns>The value to corresponding with the given key.</returns>
		protected IntStatsItemRecord_Spider GetOrAddIntItem_Spider(int val, int spiderId)
		{
			IntStatsItemRecord_Spider wrapper;

			object o = WrapperLookup[val];
			if(o == null)
			{
				wrapper = new IntStatsItemRecord_Spider();
                wrapper.SpiderID = spiderId;
				wrapper.Value = val;
				WrapperLookup[val] = wrapper;
			}
			else
				wrapper = (IntStatsItemRecord_Spider)o;
			return wrapper;
		}


        /// <summary>
        /// Clears the collected information, closes any open reader and
        /// resets the changed flag.
        /// </summary>
        public override void Clear()
        {
            WrapperLookup.Clear();
            CloseForReading();
            HasChanged = false;
        }

        /// <summary>
        /// Used to see if two datetimes are crossing day boundaries.
        /// </summary>
        /// <param name="dt1">First DateTime</param>
        /// <param name="dt2">Second DateTime</param>
        /// <returns>true if the two dates are in the same file.</returns>
		private bool InSameFile(DateTime dt1, DateTime dt2)
		{
            // Only the calendar date is compared; the time of day is ignored.
            return dt2.Date == dt1.Date;
		}

        /// <summary>
        /// Releases CPU during the operation.  Will put the process to sleep
        /// for the SleepTime (if set).
        /// </summary>
        protected void ReleaseCPU()
        {
            CPUCounter++;
            // The modulus comes from settings, so a value of zero would throw
            // DivideByZeroException here.
            if ((CPUCounter % ServerSettings.Settings.QueryRecordsBeforeSleep) == 0)
            {
                System.Threading.Thread.Sleep(ServerSettings.Settings.QuerySleepTime);
            }
        }


        /// <summary>
        /// Releases CPU during the operation.  Will put the process to sleep
        /// for the SleepTime (if set).
        /// </summary>
        protected void ReleaseCopyCPU()
        {
            CPUCounter++;
            if ((CPUCounter % 50) == 0)
            {
                System.Threading.Thread.Sleep(ServerSettings.Settings.QuerySleepTime);
            }
        }


        /// <summary>
        /// Saves the current item to the writer.
        /// </summary>
        /// <param name="writer">The writer to write the item to.</param>
        /// <param name="item">The DailyTotalStatsItem to write to the writer.</param>
        public virtual void SaveItem(BinaryWriter writer, DailyTotalStatsRecordBase item)
        {
            item.Save(writer);
        }

        /// <summary>
        /// Loads the item from the reader.
        /// </summary>
        /// <param name="reader">Reader to read the item from.</param>
        /// <returns>A DailyTotalStatsItem loaded from the reader.</returns>
        public virtual DailyTotalStatsRecordBase LoadItem(BinaryReader reader)
        {
            DailyTotalStatsRecordBase item = new DailyTotalStatsRecordBase();
            item.Load(reader);
            return item;
        }

        /// <summary>
        /// Saves the DailyTotalStatsBase to the module stats path.
        /// </summary>
        public override void Save(DateTime DayIn, bool AutoCommit)
        {
		    Save();
		    if (AutoCommit)
				Commit();
        }


		/// <summary>
		/// Loads all information for a particular day.
		/// </summary>
		/// <param name="DayIn">Day to process.</param>
		public override void Load(DateTime DayIn)
		{
			_CurrentDay = DayIn;
			Load();
		}


        /// <summary>
        /// Moves the temporary file to it's final location.
        /// </summary>
		public override void Commit()
		{
			if (HasChanged)
				return;
			FileHelper.CopyFileWithBackup(tempname, filename, FileHelper.CopyFileValidation.Zip, false);
		}

		string filename;
		string tempname;

        /// <summary>
        /// Saves the DailyTotalStatsBase to the module stats path.
        /// </summary>
        public void Save()
        {
            BinaryWriter bw = null;
			ZipOutputStream zos = null;
			byte[] buffer = null;
			ZipInputStream zin = null;
			ZipEntry entry = null;
			// We only have to save if the content has changed
			if(!HasChanged)
				return;
            try
            {
                // The archive holds one month, with one zip entry per day named by the day number,
                // for example "7" for the 7th. The lock has to be taken before the existing
                // archive is read so that no reader or other writer touches it while it is
                // rebuilt.
                filename = FileHelper.GetSaveFileByMonth(FilenameID, StatsDir, _CurrentDay, true);
                LockFile(filename);
				// The new archive is built in a temporary file. The real file is only replaced by
				// Commit, so a failed save leaves the existing archive as it was.
				tempname = details.GetTempFile();
				zos = new ZipOutputStream(FileHelper.SafeOpenFile(tempname, FileMode.Create, FileAccess.Write));
				zos.SetLevel(ServerSettings.Settings.CompressionLevel);
				if(File.Exists(filename))
				{
					zin = new ZipInputStream(FileHelper.SafeOpenFile(filename, FileMode.Open, FileAccess.Read));
					while ((entry = zin.GetNextEntry()) != null)
					{
						int size;
						// Every other day's entry is copied across unchanged. The current day's
						// old entry is dropped and written again further down from WrapperLookup.
						if(entry.Name != _CurrentDay.Day.ToString())
						{
							zos.PutNextEntry(new ZipEntry(entry.Name));
							if(buffer == null)
								buffer = new byte[64*1024];
							do 
							{
								size = zin.Read(buffer, 0, 64*1024);
								if (size > 0)
									zos.Write(buffer, 0, size);
                                // Copy throttling counts 64 KB blocks and sleeps every 50 blocks,
                                // whatever the record-based setting is.
                                ReleaseCopyCPU();
							} while (size > 0);
							zos.CloseEntry();
						}
					}
					zin.Close();
				}
                // When the day has no records, it ends up with no entry at all, so any earlier
                // data for that day is removed from the archive.
                if (WrapperLookup.Count > 0)
                {
					zos.PutNextEntry(new ZipEntry(_CurrentDay.Day.ToString()));
                    bw = new BinaryWriter(zos,System.Text.Encoding.ASCII);

					// The header dates are worked out from the calendar date only, with the time
					// of day dropped.
					StatsItemQuery.GetDailyHeaderDates(ref header.DateStart, ref header.DateEnd, new DateTime(_CurrentDay.Year, _CurrentDay.Month, _CurrentDay.Day));
					header.Write(bw);

                    foreach (DailyTotalStatsRecordBase item in WrapperLookup.Values)
                    {
                        SaveItem(bw, item);
                        ReleaseCPU();
                    }
                    bw.Flush();
					zos.CloseEntry();
                }
				//if there is no data, then just leave the stats file empty, which it
				//already is unless the file already existed and has data in it.
				zos.Finish();
				zos.Close();
                // Cleared only once the save succeeded, so the same data is not saved again
                // unless something new marks it changed.
                HasChanged = false;
            }
            catch (Exception ex)
            {
                // Failures leave HasChanged set, so the data is saved again later and Commit
                // skips the incomplete temporary file.
                string a = ex.Message;
            }
            finally
            {
				UnlockFile(filename);
                if (bw != null)
                {
                    bw.Close();
                    bw = null;
                }
            }
        }

        /// <summary>
        /// Loads the DailyTotalStatsBase from the module stats path for the current day.
        /// </summary>
        public void Load()
        {
            DailyTotalStatsRecordBase item = null;
            try
			{
                // Clear also closes any reader left open, which releases that reader's file lock
                // before OpenForReading locks the file again.
                Clear();
				if(OpenForReading(_CurrentDay))
				{
					while ((item = ReadOne()) != null)
					{
						// Records are keyed by their own Key, so GetOrAdd calls later in the day
						// find and update loaded records rather than adding duplicates.
						WrapperLookup[item.Key] = item;
						ReleaseCPU();
					}
				}
			}
			finally
			{
				CloseForReading();
			}
        }

        private string StatReaderFilename = "";
        private BinaryReader StatReader = null;
		private ZipFile zfile = null;
		private Stream StatZipStream = null;

		/// <summary>
		/// Opens the RalveLia file collection for reading.
		/// </summary>
		/// <param name="DayIn">Day to open files for.</param>
		/// <returns>Whether or not anything is open for reading.</returns>
		public virtual bool OpenForReading(DateTime DayIn)
		{
			StatReaderFilename = FileHelper.GetSaveFileByMonth(FilenameID, StatsDir, DayIn, true);
			try
			{
				StatReader = null;
				StatZipStream = null;
				if (File.Exists(StatReaderFilename))
				{
	                // The lock is held from here until CloseForReading, including when the day's
	                // entry is not found and false is returned.
	                LockFile(StatReaderFilename);
					zfile = new ZipFile(FileHelper.SafeOpenFile(StatReaderFilename, FileMode.Open, FileAccess.Read));
					foreach(ZipEntry e in zfile)
					{
						if (e.Name == DayIn.Day.ToString())
						{
							StatZipStream = zfile.GetInputStream(e);
							StatReader = new BinaryReader(StatZipStream, System.Text.Encoding.ASCII);
							header.Read(StatReader);
							// Skips any header bytes beyond what this header version reads, so
							// that newer files with larger headers still line up on the first
							// record.
							if (header.DataOffset - header.Length > 0)
								StatReader.ReadBytes(header.DataOffset - header.Length);
							HasChanged = false;
							return true;
						}
					}
				}
			}
			catch (EndOfStreamException)
			{
			}
			catch (ObjectDisposedException)
			{
			}
			catch
			{
			}
			finally
			{
				// When a stream was opened but the reader could not be built, the stream is closed
				// here, because CloseForReading only sees the fields.
				if (StatReader == null && StatZipStream != null)
				{
					StatZipStream.Close();
					StatZipStream = null;
				}
			}
			return false;
		}

        
        /// <summary>
        /// Reads one item from the storage file.
        /// </summary>
        /// <returns>
        /// The item that is read. Returns null when nothing left in file.
        /// </returns>
		public virtual DailyTotalStatsRecordBase ReadOne()
		{
			try
			{
                if (StatReader != null)
                    return LoadItem(StatReader);
			}
			catch (ObjectDisposedException objex)
			{
				string a = objex.Message;
			}
			catch (EndOfStreamException eosex)
			{
				string a = eosex.Message;
			}
			catch (Exception ex)
			{
				string a = ex.Message;
			}
			return null;
		}

		/// <summary>
		/// Closes the RalveLia file, resetting file pointers for reading.
		/// </summary>
		public virtual void CloseForReading()
		{
			// The name is kept after unlocking, so a later call unlocks it again. This does no
			// harm because UnlockFile ignores names that are not held.
			if (StatReaderFilename.Length > 0)
				UnlockFile(StatReaderFilename);
			if (StatZipStream != null)
			{
				StatZipStream.Close();
				StatZipStream = null;
			}
			if (StatReader != null)
			{
				StatReader.Close();
				StatReader = null;
			}
			if (zfile != null)
			{
				zfile.Close();
			}
		}


    }
}
