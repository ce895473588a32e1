using System;
using System.Collections;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.Threading;
using ICSharpCode.SharpZipLib.Zip;
using SStatSvc.Config;
using SStatSvc.Utility;

namespace SStatSvc.LogFiles.Smarter.Lookups
{
	/// <summary>
	/// Lookup table for host names, as we do the lookup ourselves.
	/// </summary>
	public class LookupFile_Host : LookupFile_Base
	{


        #region Member Variables
        /// <summary>
        /// The Lookup Table
        /// </summary>
        protected Hashtable LookupTable;
        /// <summary>
        /// The lookup table (indexed by value)
        /// </summary>
        protected Hashtable LookupTableIndexed;
        /// <summary>
        /// Has the lookup table changed
        /// </summary>
        protected bool HasChanged;
        #endregion


        #region Constructors
        /// <summary>
        /// Create the lookup file
		/// </summary>
		/// <param name="detailsIn">The site settings (passed by reference)</param>
		public LookupFile_Host(SiteSettings detailsIn) : base(LookupFileStoreMethod.Monthly, LookupFileAccessMethod.Write, detailsIn)
		{
            // Files of this type are stored as "<FullSmarterLogPath>\hosts.sitedat", built from
            // FileNameId in Save and Load.
            this.Header.FileType = "RalveLia.Lookup.Hosts";
            this.FileNameId = "hosts";
			// Lookups by name ignore case, so "Example.com" and "example.com" share one id. The
			// reverse table is keyed by int, so it needs no case folding.
			this.LookupTable = CollectionsUtil.CreateCaseInsensitiveHashtable(20);
			this.LookupTableIndexed = new Hashtable(20);
		}
		#endregion
		
		
		#region Functions
        /// <summary>
        /// Given a text item, get the index for it.
        /// </summary>
        /// <param name="text">The text item to lookup</param>
        /// <returns>The index value</returns>
        public virtual int GetIndex(string text)
        {
            int id;
            object temp;
			//If this was already looked up...
            temp = this.LookupTable[text];
			// A null result means the name is new. Stored ids are boxed ints and are never null.
			if ( temp == null )
			{
                //Create the index value and set the text by index and the index by text
                id = this.NextId;
				// Both tables are updated together so GetValue can turn the id back into this
				// name.
				this.LookupTable[text] = id;
                this.LookupTableIndexed[id] = text;
				// Marks the table dirty. Save writes nothing unless this is set.
				this.HasChanged = true;
			}
			else
			{
				//Otherwise return the last known value
				id = (int)temp;
			}
			return id;
        }

        /// <summary>
        /// Gets the index for a text item if it exists.
        /// If it doesn't exist it will return -1 and not add it to the lookup table
        /// </summary>
        /// <param name="text">The text item to lookup</param>
        /// <returns>The index value</returns>
        public virtual int GetIndexNoAdd(string text)
        {
            int index;
            object temp;
            temp = this.LookupTable[text];
            // Unknown names give -1 and leave both tables and HasChanged untouched.
            if (temp == null)
                index = -1;
            else
                index = (int)temp;
            return index;
        }

        /// <summary>
        /// Check to see if two dates are in the same file (daily files)
        /// </summary>
        /// <param name="dt1">Date 1</param>
        /// <param name="dt2">Date 2</param>
        /// <returns>True if in the same file (daily)</returns>
        protected override bool InSameFile(DateTime dt1, DateTime dt2)
        {
            //Always daily lookup files
            return (dt1.Date == dt2.Date);
        }
        /// <summary>
        /// Save still writes only when HasChanged is set.
        /// </summary>
        public void ForceSave()
        {
            Save();
        }
        #endregion
        
        
        #region Save and Load
        /// <summary>
		/// Save the lookup table
		/// </summary>
		protected override void Save()
		{
			string path;
            BinaryWriter writer = null;
            int count = 0;
            ZipOutputStream zipOutputStream = null;

            //If changes were made...
            if (this.HasChanged)
            {
                //Create the file path
                lock (LookupLocker)
                {
                    // For example, a log path of "D:\Logs\Site1" gives
                    // "D:\Logs\Site1\hosts.sitedat".
                    path = Path.Combine(this.details.FullSmarterLogPath, FileNameId + ".sitedat");
                    FileHelper.SafeCreateDirectory(Path.GetDirectoryName(path));

                    //Save the file
                    string tempFile;
                    // HasChanged is cleared only if no exception is thrown, so a failed save is
                    // retried on the next call.
                    try
                    {
                        // An empty table removes the file instead of writing one that holds only a
                        // header.
                        if (this.LookupTable.Count == 0)
                        {
                            if (File.Exists(path))
                                File.Delete(path);
                        }
                        else
                        {
                            // The data goes to a temp file first, and path is replaced only after
                            // it is complete, so a failure partway through leaves the previous
                            // file in place.
                            tempFile = this.details.GetTempFile();
                            zipOutputStream = new ZipOutputStream(FileHelper.SafeOpenFile(tempFile, FileMode.Create, FileAccess.Write));
                            zipOutputStream.SetLevel(ServerSettings.Settings.CompressionLevel);
                            zipOutputStream.PutNextEntry(new ZipEntry("LookupFile"));
                            writer = new BinaryWriter(zipOutputStream);
                            //Set the header date time values
                            if (this.storeMode == LookupFileStoreMethod.Daily)
                            {
                                //Header is based in the day section
                                Stats.StatsItemQuery.GetDailyHeaderDates(ref this.Header.DateStart, ref this.Header.DateEnd, this.Day);
                            }
                            else
                            {
                                //Header is based in the month section
                                Stats.StatsItemQuery.GetMonthlyHeaderDates(ref this.Header.DateStart, ref this.Header.DateEnd, this.Day);
                            }

                            //Write the header info to the file
                            this.Header.Version = 101;
                            // Version 101 stores an explicit int id before each string, and Load
                            // dispatches on this number. Records follow the Keys enumeration
                            // order, not id order.
                            this.Header.Write(writer);

                            foreach (String item in this.LookupTable.Keys)
                            {
                                count++;
                                // Yields the CPU every QueryRecordsBeforeSleep records. With 1000,
                                // it sleeps after records 1000, 2000 and so on.
                                if ((count % ServerSettings.Settings.QueryRecordsBeforeSleep) == 0) Thread.Sleep(ServerSettings.Settings.QuerySleepTime);

                                writer.Write((int)this.LookupTable[item]);
                                writer.Write(item);
                            }

                            //Close out the writer and finish the file
                            zipOutputStream.CloseEntry();
                            zipOutputStream.Close();

                            //Copy our newly created file over the old, if any
                            FileHelper.CopyFileWithBackup(tempFile, path, FileHelper.CopyFileValidation.Zip, false);
                        }

                        //Reset the change flag
                        this.HasChanged = false;
                    }
                    catch (Exception e) { Log.Trace(e); }
                    finally
                    {
                        //Close the file
                        if (writer != null)
                            writer.Close();
                    }
                }
            }
		}

		/// <summary>
		/// Load the lookup table
		/// </summary>
		protected override void Load()
		{
            BinaryReader reader = null;         //Defaults to UTF8...bad..
            string path = "";
            Stream stream = null;
            ZipFile zipFile = null;
            ZipEntry zipEntry = null;

            // Cleared first, so a missing or unreadable file leaves an empty table with lastId 0.
            this.Clear();

            try
            {
                //Load the file containing the hostname definitions.
                path = Path.Combine(this.details.FullSmarterLogPath, FileNameId + ".sitedat");

                //If a file exists to load...
                if (File.Exists(path))
                {
                    lock (LookupLocker)
                    {
                        //Open the file
                        zipFile = new ZipFile(FileHelper.SafeOpenFile(path, FileMode.Open, FileAccess.Read));
                        zipEntry = zipFile.GetEntry("LookupFile");
                        stream = zipFile.GetInputStream(zipEntry);
                        reader = new BinaryReader(stream);

                        //Read the header
                        this.Header.Read(reader);

                        // A header with any other version loads no items.
                        switch (this.Header.Version)
                        {
                            case 100:
                                this.LoadItemsVersion100(reader);
                                break;
                            case 101:
                                this.LoadItemsVersion101(reader);
                                break;
                        }
                    }
                }
            }
            catch (Exception e) { Log.Trace(e); }
            finally
            {
                //Close the reader
                if (stream != null)
                    stream.Close();
                if (reader != null)
                    reader.Close();
                if( zipFile != null)
                    zipFile.Close();
            }
		}

		/// <summary>
		/// Load items from the file, legacy file version 100 format
		/// </summary>
        /// <param name="reader">The stream reader</param>
        private void LoadItemsVersion100(BinaryReader reader)
        {
            int index = 0;
            int count = 0;
            try
            {
                //If something bad had happened and the data offset is not consistent with the length of the header, then read
                //the difference so we can get to the actual data
                if (this.Header.DataOffset - this.Header.Length > 0)
                    reader.ReadBytes(this.Header.DataOffset - this.Header.Length);

                //Keep looping forever until EOF is reached
                while (true)
                {
                    // The loop ends only when ReadString hits the end of the stream and throws
                    // EndOfStreamException, which is the normal exit.
                    string item = reader.ReadString();
                    // Version 100 has no stored ids, so the n-th string gets id n-1, starting at
                    // 0.
                    this.LookupTable[item] = index;
                    this.LookupTableIndexed[index] = item;
                    this.lastId = index;
                    index++;
                    count++;
                    if ((count % ServerSettings.Settings.QueryRecordsBeforeSleep) == 0) Thread.Sleep(ServerSettings.Settings.QuerySleepTime);
                }
            }
            catch (EndOfStreamException) { }
            catch (ObjectDisposedException) { }
        }

        /// <summary>
        /// Load version 101 of the file
        /// </summary>
        /// <param name="reader">The reader</param>
        private void LoadItemsVersion101(BinaryReader reader)
        {
            int id;
            int count = 0;

            try
            {
                // Records arrive in hashtable order, not id order, so lastId must be the largest
                // id seen rather than the last one read.
                this.lastId = 0;

                //If something bad had happened and the data offset is not consistent with the length of the header, then read
                //the difference so we can get to the actual data
                if (this.Header.DataOffset - this.Header.Length > 0)
                    reader.ReadBytes(this.Header.DataOffset - this.Header.Length);

                //Keep looping forever until EOF is reached
                while ( true )
                {
                    id = reader.ReadInt32();
                    string item = reader.ReadString();
                    this.LookupTable[item] = id;
                    this.LookupTableIndexed[id] = item;
                    if (this.lastId < id)
                        this.lastId = id;
                    count++;
                    if ((count % ServerSettings.Settings.QueryRecordsBeforeSleep) == 0) Thread.Sleep(ServerSettings.Settings.QuerySleepTime);
                }
            }
            catch (EndOfStreamException) { }
            catch (ObjectDisposedException) { }
            catch (Exception e) { Log.Trace(e); }
        }

		/// <summary>
		/// Clear the lookup table
		/// </summary>
		protected override void Clear()
		{
			this.lastId = 0;
			this.LookupTable.Clear();
			this.LookupTableIndexed.Clear();
			// Clearing does not mark the table dirty, so a Save right after Clear writes or
			// deletes nothing.
			this.HasChanged = false;
		}
		#endregion
		
		
		#region Accessor Methods
		/// <summary>
		/// Get the item based on an index
		/// </summary>
		/// <param name="index">The index to get the item for</param>
		/// <returns>The item based on the index</returns>
		public virtual string GetValue(int index)
        {
            //Get the index value from index value hashtable
            string s = (string)this.LookupTableIndexed[index];
            // Unknown ids return an empty string, never null.
            if (s == null)
                return "";
            else
                return s;
        }
        #endregion
    }
}
