/*
 * Keeps a per-site history of downloaded FTP files and the time of the last download, stored as
 * FtpHistory.xml in the site directory. Load reads that file into a DataSet shaped by an embedded
 * XSD and refills Entries. Save writes Entries back through a temporary file. AssertLoaded reloads
 * the history when it was never loaded or when the file changed on disk. Load and Save run under
 * the same lock.
 */
using System;
using System.Data;
using System.Collections;
using System.Collections.Specialized;
using System.IO;
using SStatSvc.Resources;
using SStatSvc.Utility;

namespace SStatSvc.Config
{
	public class FtpHistory
	{
		public int SiteID;
		public string SiteDirectory;

		/// <summary>
		/// Keyed by the lower-cased file name, so two files whose names differ only in case make
		/// Add in Load throw.
		/// </summary>
		public SortedList Entries = CollectionsUtil.CreateCaseInsensitiveSortedList();
		public DateTime TimeLastFtpDownload = DateTime.MinValue;

		private object HistoryLocker = "FtpHistoryLocker";
		private bool IsLoaded = false;
		/// <summary>
		/// Write time of the file as seen at the end of Load; AssertLoaded compares the file's
		/// current write time against it.
		/// </summary>
		private DateTime LastFileChangeDate = DateTime.MinValue;

		public FtpHistory(int SiteIDIn, string SiteDirectoryIn)
		{
			SiteID = SiteIDIn;
			SiteDirectory = SiteDirectoryIn;
		}

		public string MainFileName
		{
			get { return Path.Combine(SiteDirectory, "FtpHistory.xml"); }
		}

		public void Load()
		{
			lock (HistoryLocker)
			{
				DataSet ds = new DataSet("FtpHistory");
				ds.ReadXmlSchema(ResourceTextFile.GetResourceStream("FtpHistory.xsd"));
				if (File.Exists(MainFileName))
				{
					// A file that fails to parse is only logged, and loading goes on with whatever
					// the DataSet holds.
					try
					{
						ds.ReadXml(MainFileName);
					}
					catch (Exception err)
					{
						Log.Trace(err);
					}
				}

				if (ds.Tables["Site"].Rows.Count > 0)
				{
					DataRow dr = ds.Tables["Site"].Rows[0];
					try
					{
                        // A missing or non-date value falls back to DateTime.MinValue.
                        TimeLastFtpDownload = (DateTime)dr["TimeLastFtpDownload"];
					}
					catch
					{
						TimeLastFtpDownload = DateTime.MinValue;
					}
				}

				Entries.Clear();
				FtpHistoryEntry item;
				foreach (DataRow dr in ds.Tables["FtpFile"].Rows)
				{
					item = new FtpHistoryEntry();
					item.FillFromDSRow(dr);
					Entries.Add(item.FileName.ToLower(), item);
				}
				
				ds.Dispose();
				IsLoaded = true;
				if (File.Exists(MainFileName))
					LastFileChangeDate = File.GetLastWriteTime(MainFileName);
				else
					LastFileChangeDate = DateTime.MinValue;
			}
		}

		public void Save()
		{
			// Saving before any Load would replace the stored file list with an empty one, so the
			// save is skipped.
			if (!IsLoaded)
				return;
			lock(HistoryLocker)
			{
				DataSet ds = new DataSet("FtpHistory");
				ds.ReadXmlSchema(ResourceTextFile.GetResourceStream("FtpHistory.xsd"));
				// The existing file is read first so that its content outside the Site value and
				// the FtpFile rows survives the rewrite.
				if (File.Exists(MainFileName))
				{
					ds.ReadXml(MainFileName);
				}

				DataRow dr;
				if (ds.Tables["Site"].Rows.Count > 0)
				{
                    dr = ds.Tables["Site"].Rows[0];
				}
				else
				{
					dr = ds.Tables["Site"].NewRow();
					ds.Tables["Site"].Rows.Add(dr);
				}

				dr["TimeLastFtpDownload"] = TimeLastFtpDownload;
			
				ds.Tables["FtpFile"].Rows.Clear();
				foreach (FtpHistoryEntry item in Entries.Values)
				{
					dr = ds.Tables["FtpFile"].NewRow();
					item.FillToDSRow(dr);
					ds.Tables["FtpFile"].Rows.Add(dr);
				}

				ds.AcceptChanges();
				Directory.CreateDirectory(Path.GetDirectoryName(MainFileName));
				// The data is written to a .tmp file first and then handed to FileHelper to copy
				// over the main file, with XML validation requested.
				string tempstr = MainFileName + ".tmp";
				ds.WriteXml(tempstr);
				ds.Dispose();
				
				try
				{
					FileHelper.CopyFileWithBackup(tempstr, MainFileName, FileHelper.CopyFileValidation.Xml, true);
				}
				catch (Exception err)
				{
					Log.Trace(err);
				}
			}
		}

		public void AssertLoaded()
		{
			if (!IsLoaded)
			{
				Load();
				return;
			}

			if (File.GetLastWriteTime(MainFileName) > LastFileChangeDate)
				Load();
		}

	}
}
