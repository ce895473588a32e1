/*
 * Keeps a per-site, case-insensitive table that maps query-string items to numeric IDs and
 * persists it as a text file with one item per line. GetIndex returns an item's ID, adds a new
 * item with NextId, and returns -1 for an item that is listed in the form "!item!". Save writes
 * the items in ID order to a temp file and copies it over the target, and Load rebuilds the table
 * so that each item's ID is its line number.
 */
using System;
using System.Text;
using System.Collections;
using System.Collections.Specialized;
using System.IO;
using System.Globalization;

using SStatSvc.Config;
using SStatSvc.Utility;

namespace SStatSvc.LogFiles.Smarter.Lookups
{
	public class LookupFile_RandomQueryStrings : LookupFile_Base
	{
		protected Hashtable LookupTable;
		protected bool HasChanged;
		//=======================

		//=======================
		public LookupFile_RandomQueryStrings(SiteSettings detailsIn)
			:base(LookupFileStoreMethod.Monthly,LookupFileAccessMethod.Write,detailsIn)
		{
			Header.FileType="RalveLia.Lookup.RandomQueryStrings";
			FileNameId="ExcludedQueryItems";
			LookupTable=CollectionsUtil.CreateCaseInsensitiveHashtable(20);
		}
		//=======================
		public virtual int GetIndex(string text)
		{
			object added=LookupTable[text];
			if (added==null)
			{
				// An entry stored as "!foo!" marks "foo" as excluded: GetIndex("foo") then returns
				// -1 and adds nothing.
				added=LookupTable["!"+text+"!"];
				if (added==null)
				{
					added = NextId;
					LookupTable[text]=(int)added;
					HasChanged=true;
				}
				else
					added=-1;
			}
			return (int)added;
		}
		//=======================
		public virtual int GetIndexNoAdd(string text)
		{
			object found = LookupTable[text];
			if (found==null)
				found=-1;
			return (int)found;
		}
		//=======================
		protected override bool InSameFile(DateTime dt1, DateTime dt2)
		{
			// Compares calendar dates only, ignoring the time of day.
			return (dt1.Date==dt2.Date);
		}
		//=======================
		public void ForceSave()
		{
			Save();
		}
		//=======================
		public string GetFilename()
		{
			return( Path.Combine(details.FullSmarterLogPath, FileNameId + ".txt"));
		}
		//=======================
		protected override void Save()
		{			
			// Writes only when something was added since the last Load or Save; an exception
			// leaves HasChanged true, so the next Save tries again.
			if (HasChanged)
			{
				lock (LookupLocker)
				{
					string fileName = Path.Combine(details.FullSmarterLogPath, FileNameId + ".txt");
					FileHelper.SafeCreateDirectory(Path.GetDirectoryName(fileName));
					StreamWriter writer = null;
					try
					{
						// An empty table deletes the file instead of writing an empty one.
						if (LookupTable.Count == 0)
						{
							//no strings so delete exclusions file
							if (File.Exists(fileName))
								File.Delete(fileName);
						}
						else
						{
							string tempFileName = details.GetTempFile();
							writer = new StreamWriter(tempFileName, false, System.Text.Encoding.UTF8);
							string[] keys = new string[LookupTable.Count];
							int[] ids = new int[LookupTable.Count];
							LookupTable.Keys.CopyTo(keys, 0);
							LookupTable.Values.CopyTo(ids, 0);
							// Sorts the keys by their IDs so that Load, which numbers lines from
							// 1, gives each key back its rank in ID order.
							Array.Sort(ids, keys);
							foreach (string str in keys)
							{
								writer.WriteLine(str);
							}
							writer.Close();
							FileHelper.CopyFileWithBackup(tempFileName, fileName, FileHelper.CopyFileValidation.None, false);
						}
						HasChanged = false;
					}
					catch (Exception ex)
					{
						Log.Trace(ex);
					}
					finally
					{
						if (writer != null)
							writer.Close();
					}
				}
			}
		}
		//=======================
		protected override void Load()
		{
			StreamReader reader=null;
			Clear();
			try
			{
				string fileName = Path.Combine(details.FullSmarterLogPath, FileNameId + ".txt");
				if (File.Exists(fileName))
				{
					lock (LookupLocker)
					{
						reader = new StreamReader(fileName);
						string line = null;
						int LineIndex = 1;
						do
						{
							//this presumes lines are in the proper order
							line = reader.ReadLine();
							if (line != null)
								LookupTable[line] = LineIndex++;
						} while (line != null);
						// lastId becomes the number of lines read, which is 0 for an empty file.
						lastId = LineIndex - 1;
					}
				}
			}
			catch (Exception ex)
			{
				Log.Trace(ex);
			}
			finally
			{
				if (reader != null)
					reader.Close();
			}	
		}
		//=======================
		protected override void Clear()
		{
			lastId = 0;
			LookupTable.Clear();
			HasChanged = false;
		}
		//=======================
	}
}
