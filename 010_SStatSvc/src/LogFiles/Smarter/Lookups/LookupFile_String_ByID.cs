/*
 * Loads a zipped lookup file that maps integer IDs to strings into an in-memory dictionary, then
 * answers lookups from it. Load picks a daily or monthly file path from the store mode and opens
 * the "LookupFile" zip entry. It reads the header and hands the reader to one of two record
 * readers chosen by the header version. Clear empties the table and resets lastId before each
 * load, and GetValue serves reads afterwards.
 */
using System;
using System.Collections.Generic;
using System.Text;
using SStatSvc.Config;
using SStatSvc.Stats;
using System.Data.SqlClient;
using System.IO;

namespace SStatSvc.LogFiles.Smarter.Lookups
{
    public class LookupFile_String_ByID : LookupFile_Base
    {
        /// <summary>
        /// Maps record IDs to their strings; it is filled only by the version readers during Load
        /// and emptied by Clear.
        /// </summary>
        protected System.Collections.Generic.Dictionary<Int32, String> LookupTable;
        /// <summary>
        /// Always opens in Write access mode through the base constructor; the header type text and
        /// file-name ID given here decide which file Load later looks for.
        /// </summary>
        public LookupFile_String_ByID(LookupFileStoreMethod storeModeIn, SiteSettings detailsIn, String HeaderTextIn, String FileNameIDIn)
            : base(storeModeIn, LookupFileAccessMethod.Write, detailsIn)
        {
            Header.FileType = HeaderTextIn;
            FileNameId = FileNameIDIn;

            LookupTable = new Dictionary<Int32, String>(1000);
            lastId = 0;
        }

        protected override void Save()
        {
        }

        protected override void Load()
        {
            BinaryReader reader = null;
            String filename;
            Stream entryStream = null;
            ICSharpCode.SharpZipLib.Zip.ZipFile bufferFile = null;

            // Clearing first means a missing file, an unreadable archive or an unhandled version
            // leaves an empty table with lastId 0, not entries from an earlier load.
            Clear();
            try
            {
                // Daily mode resolves one file per day and any other mode one file per month, both
                // from Day and the site's log path.
                if (storeMode == LookupFileStoreMethod.Daily)
                {
                    filename = Utility.FileHelper.GetSaveFileByDay(FileNameId, details.FullSmarterLogPath, Day, false);
                }
                else
                {
                    filename = Utility.FileHelper.GetSaveFileByMonth(FileNameId, details.FullSmarterLogPath, Day, false);
                }

                if (File.Exists(filename))
                {
                    lock (LookupLocker)
                    {
                        bufferFile = new ICSharpCode.SharpZipLib.Zip.ZipFile(Utility.FileHelper.SafeOpenFile(filename, FileMode.Open, FileAccess.Read));
                        ICSharpCode.SharpZipLib.Zip.ZipEntry entry = bufferFile.GetEntry("LookupFile");

                        entryStream = bufferFile.GetInputStream(entry);
                        // Strings are read through BinaryReader with ASCII encoding, so each value
                        // is the length-prefixed form that BinaryReader.ReadString expects.
                        reader = new BinaryReader(entryStream, Encoding.ASCII);

                        Header.Read(reader);

                        // Only versions 100 and 101 load records; any other version reads the
                        // header and leaves the table empty.
                        switch (Header.Version)
                        {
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
                // Any failure, such as a corrupt archive or a missing entry, is traced and
                // swallowed; records read before it stay in the table.
                SStatSvc.Utility.Log.Trace(ex);
            }
            finally
            {
                // Cleanup runs on success and failure alike, and each object is closed only if it
                // was created before the failure.
                if (entryStream != null)
                    entryStream.Close();

                if (reader != null)
                    reader.Close();

                if (bufferFile != null)
                    bufferFile.Close();
            }
        }

        /// <summary>
        /// Version 100 stores bare strings whose IDs are their positions: three strings load as IDs
        /// 0, 1 and 2 and leave lastId at 2.
        /// </summary>
        private void LoadItemsVersion100(BinaryReader reader)
        {
            Int32 uriId = 0;
            Int32 loadCount = 0;
            try
            {
                // Skips any bytes between the end of the header and the start of the data, so the
                // first read lands on a record.
                if (Header.DataOffset - Header.Length > 0)
                {
                    byte[] readAheadBuffer = reader.ReadBytes(Header.DataOffset - Header.Length);
                }

                // The loop has no exit test; it ends when ReadString hits the end of the stream
                // and throws EndOfStreamException, which is caught below as the normal finish.
                while (true)
                {
                    //have to use string because of URI bases
                    String uriText = reader.ReadString();
                    LookupTable[uriId] = uriText;

                    lastId = uriId;
                    uriId++;

                    loadCount = loadCount + 1;
                    // Throttles loading: with a setting of 500, the thread sleeps after the 500th
                    // record, the 1000th, and so on.
                    if (loadCount % ServerSettings.Settings.QueryRecordsBeforeSleep == 0)
                        System.Threading.Thread.Sleep(ServerSettings.Settings.QuerySleepTime);
                }
            }
            catch (System.IO.EndOfStreamException ex) { }
            catch (System.ObjectDisposedException ex) { }
        }

        /// <summary>
        /// Version 101 stores an explicit Int32 ID before each string, so IDs may be sparse or out
        /// of order, and a repeated ID keeps the later string.
        /// </summary>
        private void LoadItemsVersion101(BinaryReader reader)
        {
            Int32 newId;
            Int32 loadCount = 0;
            try
            {
                lastId = 0;
                if (Header.DataOffset - Header.Length > 0)
                {
                    byte[] readAheadBuffer = reader.ReadBytes(Header.DataOffset - Header.Length);
                }

                while (true)
                {
                    newId = reader.ReadInt32();

                    //have to use string because of URI bases
                    String uriText = null;
                    uriText = reader.ReadString();
                    LookupTable[newId] = uriText;

                    // lastId tracks the largest ID seen, not the last one read: IDs 5, 2, 9 leave
                    // lastId at 9.
                    if (lastId < newId)
                        lastId = newId;

                    loadCount = loadCount + 1;
                    if (loadCount % ServerSettings.Settings.QueryRecordsBeforeSleep == 0)
                        System.Threading.Thread.Sleep(ServerSettings.Settings.QuerySleepTime);
                }
            }
            catch (System.IO.EndOfStreamException ex) { }
            catch (System.ObjectDisposedException ex) { }
        }

        protected override void Clear()
        {
            lastId = 0;
            LookupTable.Clear();
        }

        /// <summary>
        /// Returns an empty string both for an ID not in the table and for one stored with a null
        /// value, so callers never get null.
        /// </summary>
        public virtual String GetValue(Int32 index)
        {
            String returnText;
            if (!LookupTable.TryGetValue(index, out returnText))
            {
                return String.Empty;
            }
            return (returnText ?? String.Empty);
        }
    }
}
