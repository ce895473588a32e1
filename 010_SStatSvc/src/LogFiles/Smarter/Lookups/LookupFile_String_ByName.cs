/*
 * Keeps a string-to-integer ID table for one day or one month of a site's data and stores it as a
 * single-entry zip file under the site's log path. GetIndex hands out IDs, adding unseen strings
 * and marking the table changed, while GetIndexNoAdd only reads. Load clears the table and refills
 * it from the file, accepting header versions 100 and 101. Save writes version 101 through a
 * temporary file, and only when something changed. The base class supplies the header, day, file
 * name part, ID counter and the lock shared by these steps.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.IO;
using ICSharpCode.SharpZipLib.Zip;
using SStatSvc.Utility;

namespace SStatSvc.LogFiles.Smarter.Lookups
{
    /// <summary>
    /// Lookup file class for storing string values and integer IDs.
    /// </summary>
    public class LookupFile_String_ByName : LookupFile_Base
    {
        /// <summary>
        /// Maps each stored string to its ID; when the site ignores case, "Home" and "home" share
        /// one ID.
        /// </summary>
        protected Dictionary<string, int> LookupTable;
        /// <summary>
        /// Set when GetIndex adds an entry and cleared by Clear or a completed Save; Save does
        /// nothing while it is false.
        /// </summary>
        protected bool HasChanged;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="storeModeIn">Storage mode, such as daily or monthly.</param>
        /// <param name="detailsIn">Site settings.</param>
        /// <param name="HeaderTextIn">Lookup file header text.</param>
        /// <param name="FileNameIDIn">File name, without date information.</param>
        public LookupFile_String_ByName(LookupFileStoreMethod storeModeIn, Config.SiteSettings detailsIn, string HeaderTextIn, string FileNameIDIn)
            : base(storeModeIn, LookupFileAccessMethod.Write, detailsIn)
        {
            Header.FileType = HeaderTextIn;
            FileNameId = FileNameIDIn;

            // The comparer is fixed here, so a change to the site's IgnoreCase setting only
            // affects instances created afterwards.
            if (details.IgnoreCase)
                LookupTable = new Dictionary<string,int>(1000, StringComparer.InvariantCultureIgnoreCase);
            else
                LookupTable = new Dictionary<string,int>(1000);
        }

        #region Virtual methods

        /// <summary>
        /// Get a lookup table id by text.  If the value does not exist, it will be stored and assigned
        /// an id.
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        public virtual int GetIndex(string text)
        {
            int id;

            // Empty text is never stored and maps to -1; a null string throws.
            if (text.Length == 0)
                return -1;

            if (!LookupTable.TryGetValue(text, out id))
            {
                // New IDs come from the base class's NextId, and the flag makes the next Save
                // write the new entry.
                id = NextId;
                LookupTable[text] = id;
                HasChanged = true;
            }
            return id;
        }

        /// <summary>
        /// Get a lookup table id by text.  If the value does not exist, -1 will be returned
        /// instead of adding the value to the table.
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        public virtual int GetIndexNoAdd(string text)
        {
            int id;

            // Unlike GetIndex, this never changes the table or the changed flag.
            if (text.Length == 0)
                return -1;

            if (!LookupTable.TryGetValue(text, out id))
            {
                id = -1;
            }
            return id;
        }
        #endregion // Virtual methods

        #region Methods

        /// <summary>
        /// Save the data in the file.
        /// </summary>
        protected override void Save()
        {
            string fileName;
            BinaryWriter writer = null;
            int ctr = 0;
            ZipOutputStream stream = null;

            // An unchanged table is not rewritten, so a Save with no additions leaves any existing
            // file as it is.
            if (HasChanged)
            {
                if (storeMode == LookupFileStoreMethod.Daily)
                    fileName = FileHelper.GetSaveFileByDay(FileNameId, details.FullSmarterLogPath, Day, false);
                else
                    fileName = FileHelper.GetSaveFileByMonth(FileNameId, details.FullSmarterLogPath, Day, false);

                try
                {
                    lock(LookupLocker)
                    {
                        // An empty table removes the stored file rather than writing one that
                        // holds only a header.
                        if (LookupTable.Count == 0)
                        {
                            if (File.Exists(fileName))
                                File.Delete(fileName);
                        }
                        else
                        {
                            // Writing goes to a temporary file and reaches the real file name only
                            // after the zip is finished, so an exception midway leaves the
                            // previous file in place.
                            string safeFile = details.GetTempFile();

                            stream = new ZipOutputStream(FileHelper.SafeOpenFile(safeFile, System.IO.FileMode.Create, System.IO.FileAccess.Write));
                            stream.SetLevel(SStatSvc.Config.ServerSettings.Settings.CompressionLevel);
                            stream.PutNextEntry(new ZipEntry("LookupFile"));

                            writer = new BinaryWriter(stream, System.Text.Encoding.ASCII);
                            // Header dates are recomputed from Day for the day or month this file
                            // covers, and version 101 tells Load to expect an ID before each
                            // string.
                            if (storeMode == LookupFileStoreMethod.Daily)
                                Stats.StatsItemQuery.GetDailyHeaderDates(ref Header.DateStart, ref Header.DateEnd, Day);
                            else
                                Stats.StatsItemQuery.GetMonthlyHeaderDates(ref Header.DateStart, ref Header.DateEnd, Day);
                            Header.Version = 101;
                            Header.Write(writer);
                            
                            // Dictionary order is not fixed, which is why each record carries its
                            // own ID: an Int32 followed by the string with BinaryWriter's length
                            // prefix in ASCII.
                            foreach (KeyValuePair<string, int> pair in LookupTable)
                            {
                                ctr++;
                                // Sleeps for QuerySleepTime after every QueryRecordsBeforeSleep
                                // records, e.g. after records 1000, 2000 and so on with a setting
                                // of 1000.
                                if (ctr % Config.ServerSettings.Settings.QueryRecordsBeforeSleep == 0)
                                    System.Threading.Thread.Sleep(Config.ServerSettings.Settings.QuerySleepTime);

                                writer.Write(pair.Value);
                                writer.Write(pair.Key);
                            }

                            stream.CloseEntry();
                            stream.Finish();
                            stream.Close();

                            // The finished temporary file is handed to CopyFileWithBackup with zip
                            // validation requested.
                            FileHelper.CopyFileWithBackup(safeFile, fileName, FileHelper.CopyFileValidation.Zip, false);
                        }

                        // Reset only after the write or delete completes; after an exception it
                        // stays true, so a later Save tries again.
                        HasChanged = false;
                    }
                }
                catch (Exception ex)
                {
                    Utility.Log.Trace(ex);
                }
                finally
                {
                    if (writer != null)
                        writer.Close();
                }
            }
        }

        /// <summary>
        /// loads items into a lookup table
        /// </summary>
        protected override void Load()
        {
            BinaryReader reader = null;
            string fileName;
            Stream stream = null;
            ZipFile zipFile = null;

            // Cleared first, so a missing, unreadable or unknown-version file leaves an empty
            // table with lastId 0.
            Clear();

            try
            {
                if (storeMode == LookupFileStoreMethod.Daily)
                    fileName = FileHelper.GetSaveFileByDay(FileNameId, details.FullSmarterLogPath, Day, false);
                else
                    fileName = FileHelper.GetSaveFileByMonth(FileNameId, details.FullSmarterLogPath, Day, false);

                if (File.Exists(fileName))
                {
                    lock(LookupLocker)
                    {
                        // The lock is held for the whole read, so a Save on the same lock cannot
                        // run while the table is being refilled.
                        zipFile = new ZipFile(FileHelper.SafeOpenFile(fileName, System.IO.FileMode.Open, System.IO.FileAccess.Read));
                        ZipEntry entry = zipFile.GetEntry("LookupFile");
                        stream = zipFile.GetInputStream(entry);
                        reader = new BinaryReader(stream, System.Text.Encoding.ASCII);
                        Header.Read(reader);

                        // determine how to read from reader (different if header version is 101)
                        switch (Header.Version)
                        {
                            // Any version other than 100 or 101 loads no items, leaving the table
                            // empty.
                            case 100:
                                LoadItemsVersion100(reader);
                                break;
                            case 101:
                                LoadItemsVersion101(reader);
                                break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Utility.Log.Trace(ex);
            }
            finally
            {
                if (stream != null)
                    stream.Close();
                if (reader != null)
                    reader.Close();
                if (zipFile != null)
                    zipFile.Close();
            }
        }

        /// <summary>
        /// Load the lookup file using 100-version of the header.
        /// </summary>
        /// <param name="reader">File stream reader.</param>
        private void LoadItemsVersion100(BinaryReader reader)
        {
            int id = 0;
            int ctr = 0;

            try
            {
                // Bytes between the end of the header and DataOffset are skipped so reading starts
                // at the first record.
                if (Header.DataOffset - Header.Length > 0)
                    reader.ReadBytes(Header.DataOffset - Header.Length);

                // Reads until the stream runs out; the end-of-stream exception is the normal way
                // out of this loop.
                while (true)
                {
                    string text = reader.ReadString();

                    // Version 100 stores no IDs, so each string's ID is its position: "a", "b",
                    // "c" become 0, 1, 2 and lastId ends at 2; a repeated key, including one
                    // differing only in case when case is ignored, keeps the later ID.
                    LookupTable[text] = id;
                    lastId = id;
                    id++;

                    ctr++;
                    if (ctr % Config.ServerSettings.Settings.QueryRecordsBeforeSleep == 0)
                        System.Threading.Thread.Sleep(Config.ServerSettings.Settings.QuerySleepTime);
                }
            }
            catch (EndOfStreamException)
            {
                // done, end of file
            }
            catch (ObjectDisposedException)
            {
                // done, end of file
            }
        }

        private void LoadItemsVersion101(BinaryReader reader)
        {
            int id;
            int ctr = 0;

            try
            {
                lastId = 0;

                if (Header.DataOffset - Header.Length > 0)
                    reader.ReadBytes(Header.DataOffset - Header.Length);

                while (true)
                {
                    // Version 101 stores the ID before each string, and lastId becomes the largest
                    // ID read: records (7, "x") then (3, "y") leave lastId at 7.
                    id = reader.ReadInt32();
                    string text = reader.ReadString();

                    LookupTable[text] = id;
                    if (lastId < id)
                        lastId = id;

                    ctr++;
                    if (ctr % Config.ServerSettings.Settings.QueryRecordsBeforeSleep == 0)
                        System.Threading.Thread.Sleep(Config.ServerSettings.Settings.QuerySleepTime);
                }
            }
            catch (EndOfStreamException)
            {
                // done, end of file
            }
            catch (ObjectDisposedException)
            {
                // done, end of file
            }
        }

        /// <summary>
        /// Clear the values in the file.
        /// </summary>
        protected override void Clear()
        {
            // Resets the ID counter and changed flag along with the entries, so Save writes
            // nothing until GetIndex adds again.
            lastId = 0;
            LookupTable.Clear();
            HasChanged = false;
        }

        #endregion  // Methods
    }
}
