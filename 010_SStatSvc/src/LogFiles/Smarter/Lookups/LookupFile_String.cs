/*
 * Keeps a two-way map between strings and integer ids, loads it from and saves it to a zipped
 * lookup file for one day or one month, and groups query items. GetIndex gives out new ids and
 * marks the table as changed, and Save writes only changed tables. Save writes a version 101 file,
 * with an explicit id before each string, to a temp file and then copies it over the target. Load
 * reads either the older version 100 layout, where ids follow file order, or version 101; each
 * read loop ends on the end-of-stream exception.
 */
namespace SStatSvc.LogFiles.Smarter.Lookups
{
	using System;
	using System.IO;
	using System.Collections;
	using System.Collections.Generic;
	using System.Text;
	using System.Threading;

	using SStatSvc.Config;
	using SStatSvc.Utility;

    using ICSharpCode.SharpZipLib.Zip;

	public class LookupFile_String : LookupFile_Base
	{
		#region Variable Declarations

		/// <summary>
		/// The lookup table dictionary
		/// </summary>
		protected Dictionary<string, int> LookupTable;
		
		/// <summary>
		/// The lookup table dictionary with indexes and strings
		/// </summary>
		protected Dictionary<int, string> LookupTableIndexed;
		
		/// <summary>
		/// Boolean of whether the lookup table has changed since creation
		/// </summary>
		protected bool HasChanged;

		#endregion

		#region Constructor
		
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="storeModeIn">How to store the data</param>
		/// <param name="detailsIn">Site Settings</param>
		/// <param name="HeaderTextIn">The header string</param>
		/// <param name="FileNameIDIn">The filename ID</param>
		public LookupFile_String(LookupFileStoreMethod storeModeIn, SiteSettings detailsIn, string HeaderTextIn, string FileNameIDIn) : base(storeModeIn, LookupFileAccessMethod.Write, detailsIn)
		{
			this.Header.FileType = HeaderTextIn;
			this.FileNameId = FileNameIDIn;

			// Only text-to-id lookups ignore case; LookupTableIndexed stays keyed by id.
			if(details.IgnoreCase)
			{
				LookupTable = new Dictionary<string, int>(StringComparer.InvariantCultureIgnoreCase);
			}
			else
			{
				LookupTable = new Dictionary<string, int>();
			}
			LookupTableIndexed = new Dictionary<int, string>();	
		}

		#endregion

		/// <summary>
		/// The larger of the two counts is used because they can differ. For example, when case is
		/// ignored, loading "A"=1 and "a"=2 leaves one text key but two ids.
		/// </summary>
		public int ItemCount
		{
			get
			{
				if(LookupTable != null)
				{
					if(LookupTableIndexed != null)
					{
						return Math.Max(LookupTable.Count, LookupTableIndexed.Count);
					}
					else
					{
						return LookupTable.Count;
					}	
				}
				else
				{
					if(LookupTableIndexed != null)
					{
						return LookupTableIndexed.Count;
					}
					else
					{
						return 0;
					}	
				}
			}
		}

		/// <summary>
		/// Unknown text gets the next id from NextId and is added to both maps. Empty text gives -1
		/// and is never stored, and null text throws on its Length.
		/// </summary>
		public virtual int GetIndex(string text)
		{
			if(text.Length == 0)
			{
				return -1;
			}
			int val;
			if(!LookupTable.TryGetValue(text, out val))
			{
				val = this.NextId;
				LookupTable[text] = val;
				LookupTableIndexed[val] = text;
				HasChanged = true;
			}
			return val;
		}

		/// <summary>
		/// Gives -1 both for empty text and for text not yet in the table, and never changes the
		/// table.
		/// </summary>
		public virtual int GetIndexNoAdd(string text)
		{
			if (text.Length == 0)
			{
				return -1;
			}
			int val;
			if (!LookupTable.TryGetValue(text, out val))
			{
				return -1;
			}
			return val;
		}
		/// <summary>
		/// Still does nothing unless HasChanged is set, because Save checks it.
		/// </summary>
		public void ForceSave()
		{
			Save();
		}

		/// <summary>
		/// An empty table deletes any existing file instead of writing one. Otherwise the zip is
		/// written to a temp file first, so the target is replaced only after the archive is
		/// finished.
		/// </summary>
		protected override void Save()
		{
			string savefile;
			if (HasChanged)
			{
				lock (LookupLocker)
				{
					if (storeMode == LookupFileStoreMethod.Daily)
					{
						savefile = FileHelper.GetSaveFileByDay(FileNameId, details.FullSmarterLogPath, Day, false);
					}
					else
					{
						savefile = FileHelper.GetSaveFileByMonth(FileNameId, details.FullSmarterLogPath, Day, false);
					}
					BinaryWriter file = null;
					ZipOutputStream s = null;
					try
					{
						if (LookupTable.Count == 0)
						{
							if (File.Exists(savefile))
								File.Delete(savefile);
							HasChanged = false;
							return;
						}
						string tempFile = details.GetTempFile();
						s = new ZipOutputStream(FileHelper.SafeOpenFile(tempFile, FileMode.Create, FileAccess.Write));
						s.SetLevel(ServerSettings.Settings.CompressionLevel);
						s.PutNextEntry(new ZipEntry("LookupFile"));
						file = new BinaryWriter(s, Encoding.ASCII);
														 
						if (storeMode == LookupFileStoreMethod.Daily)
						{
							Stats.StatsItemQuery.GetDailyHeaderDates(ref Header.DateStart, ref Header.DateEnd, Day);
						}
						else
						{
							Stats.StatsItemQuery.GetMonthlyHeaderDates(ref Header.DateStart, ref Header.DateEnd, Day);
						}
						// Each record below is an Int32 id followed by the string, the layout
						// LoadItemsVersion101 reads.
						Header.Version = 101;
						Header.Write(file);
						foreach (KeyValuePair<string, int> String in LookupTable)
						{
							details.cpuRelease.Release(ServerSettings.Settings.QueryRecordsBeforeSleep, ServerSettings.Settings.QuerySleepTime);
							file.Write(String.Value);
							file.Write(String.Key);
						}
						s.CloseEntry();
						s.Finish();
						s.Close();
						FileHelper.CopyFileWithBackup(tempFile, savefile, FileHelper.CopyFileValidation.Zip, false);
					}
					finally
					{
						if (file != null)
						{
							file.Close();
						}
					}
				}
				HasChanged = false;
			}
		}

		/// <summary>
		/// The table is cleared first, so a missing file, an unknown version or a read error leaves
		/// it empty or partly loaded, with the error only logged.
		/// </summary>
		protected override void Load()
		{
			BinaryReader reader = null;
			string filepath = "";
			Stream s = null;
			ZipFile file = null;
			ZipEntry entry = null;
			this.Clear();
			try
			{
				if (storeMode == LookupFileStoreMethod.Daily)
				{
					filepath = FileHelper.GetSaveFileByDay(FileNameId, details.FullSmarterLogPath, Day, false);
				}
				else
				{
					filepath = FileHelper.GetSaveFileByMonth(FileNameId, details.FullSmarterLogPath, Day, false);
				}
				if (File.Exists(filepath))
				{
					lock (LookupLocker)
					{
						file = new ZipFile(FileHelper.SafeOpenFile(filepath, FileMode.Open, FileAccess.Read));
						entry = file.GetEntry("LookupFile");
						s = file.GetInputStream(entry);
						reader = new BinaryReader(s, Encoding.ASCII);
						this.Header.Read(reader);
						switch (this.Header.Version)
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
				Log.Trace(ex);
			}
			finally
			{
				if (s != null)
				{
					s.Close();
				}
				if (reader != null)
				{
					reader.Close();
				}
				if (file != null)
				{
					file.Close();
				}
			}
		}

		/// <summary>
		/// Version 100 stores only strings, so the ids are their 0-based positions in the file; the
		/// loop runs until ReadString reaches the end of the stream.
		/// </summary>
		private void LoadItemsVersion100(BinaryReader reader)
		{
			int i = 0;
			int countHit = 0;
			try
			{
				if (Header.DataOffset - Header.Length > 0)
				{
					reader.ReadBytes(Header.DataOffset - Header.Length);
				}
				while (true)
				{
					string line = reader.ReadString();
					LookupTable[line] = i;
					LookupTableIndexed[i] = line;
					lastId = i;
					i++;							

					countHit += 1;
					if (countHit % ServerSettings.Settings.QueryRecordsBeforeSleep == 0)
					{
						Thread.Sleep(ServerSettings.Settings.QuerySleepTime);
					}
				}
			}
			catch (System.IO.EndOfStreamException e)
			{
				string msg = e.Message;
			}
			catch (System.ObjectDisposedException e)
			{
				string msg = e.Message;
			}
		}

		private void LoadItemsVersion101(BinaryReader reader)
		{
			int i;
			int countHit = 0;
			try
			{
				lastId = 0;
				if (Header.DataOffset - Header.Length > 0)
				{
					reader.ReadBytes(Header.DataOffset - Header.Length);
				}
				while (true)
				{
					i = reader.ReadInt32();
					string line = reader.ReadString();
					LookupTable[line] = i;
					LookupTableIndexed[i] = line;
					// lastId ends as the highest id read, not the last one, because ids in version
					// 101 need not be in order.
					if (lastId < i)
						lastId = i;

					countHit += 1;
					if (countHit % ServerSettings.Settings.QueryRecordsBeforeSleep == 0)
					{
						Thread.Sleep(ServerSettings.Settings.QuerySleepTime);
					}
				}
			}
			catch (System.IO.EndOfStreamException e)
			{
				string msg = e.Message;
			}
			catch (System.ObjectDisposedException e)
			{
				string msg = e.Message;
			}
		}

		protected override void Clear()
		{
			lastId = 0;
			LookupTable.Clear();
			LookupTableIndexed.Clear();
			HasChanged = false;
		}

		/// <summary>
		/// A missing index, or a stored null, gives an empty string.
		/// </summary>
		public virtual string GetValue(int index)
		{
			string retVal;
			if(!LookupTableIndexed.TryGetValue(index, out retVal))
			{
				return string.Empty;
			}
			return retVal??string.Empty;
		}
    }

	public class LookupFile_QueryItem : LookupFile_String
	{
		#region Variable Declarations

        public int LastItemCount = 0;

		public const int DefaultRandomElementThreshold = 25000;

		#endregion

		public LookupFile_QueryItem(LookupFileStoreMethod storeModeIn, SiteSettings detailsIn, string headerTextIn, string fileNameIdIn) : base(storeModeIn, detailsIn, headerTextIn, fileNameIdIn)
		{
		}

		/// <summary>
		/// Counts the keys by the text before their first '=' and returns the names whose count
		/// reaches triggerCount. Names differing only in case are counted together; a non-positive
		/// trigger returns an empty array.
		/// </summary>
		public string[] IdentifyRandomQueryItems(int triggerCount)
		{
			ArrayList list = new ArrayList();
			Hashtable table = new Hashtable(new CaseInsensitiveHashCodeProvider(System.Globalization.CultureInfo.InvariantCulture), new CaseInsensitiveComparer(System.Globalization.CultureInfo.InvariantCulture));
            if (LookupTable == null)
                return new string[0];

			if(triggerCount <= 0)
			{
				return new string[0];
			}

			foreach(string str in LookupTable.Keys)
			{
				if (str != null) {
					// Splitting at most twice keeps any later '=' in the value part, so only the
					// first one marks the name.
					string[] parts = str.Split(new char[] { '=' }, 2);
					if (parts != null) {
						object val = table[parts[0]];
						if (val == null) {
							val = 1L;
						}
						table[parts[0]] = (long)val + 1L;
					}
				}
			}

			foreach(string name in table.Keys)
			{
				if((long)table[name] >= triggerCount)
				{
					list.Add(name);
				}
			}

			return (string[])list.ToArray(typeof(string));
		}
	}
}
