/*
 * Holds one day's records in WrapperLookup and keeps them in a zip file per month, with each day
 * as an entry named by its day number that holds a header followed by the records. Load reads a
 * whole day through OpenForReading, ReadOne and CloseForReading; queries call the same three
 * methods to stream a day without loading it. Save does nothing unless HasChanged is set.
 * Otherwise it writes the month to a temp file, copying the other days' entries and writing the
 * current day, and Commit then copies the temp file over the month file. File opening, the rewrite
 * and the copy run under DailyTotalStatsBase.StatsLocker.
 */
using System;
using System.Collections;
using System.IO;
using ICSharpCode.SharpZipLib.Zip;
using SStatSvc.Config;
using SStatSvc.Utility;

namespace SStatSvc.Stats
{
	/// <summary>
	/// Like DailyTotalStatsBase, for records that keep bandwidth in and out apart: one zip file
	/// per month, one entry per day named by the day number, holding a header and the day's
	/// records.
	/// </summary>
	public class DailyTotalStatsBandwidthSplitBase : StatsItemBase
	{
		private string StatsDir;
		private StandardHeader header;
		private string FilenameID;
		private SiteSettings details;
		/// <summary>
		/// Save sets filename and tempname and Commit uses them; a null tempname means no save is
		/// waiting to be committed.
		/// </summary>
		private string filename;
		private string tempname;

		/// <summary>
		/// The day's records by their key.
		/// </summary>
		public Hashtable WrapperLookup = new Hashtable();
		protected bool HasChanged = false;
		/// <summary>
		/// Load sets _CurrentDay, and Save uses it rather than its DayIn argument to choose the
		/// month file and the day entry, so Load must run before Save.
		/// </summary>
		public DateTime _CurrentDay = DateTime.MinValue;

		public DailyTotalStatsBandwidthSplitBase(SiteSettings detailsIn, string FilenameIn)
		{
			details = detailsIn;
			FilenameID = FilenameIn;
			header = new StandardHeader("RalveLia.Data", 101);
			StatsDir = (details != null) ? details.FullSmarterLogPath : "";
			TableNames = new string[0];
		}

		/// <summary>
		/// Records are keyed by uri alone, and in the spider version spiderId is stored only when
		/// the record is first made.
		/// </summary>
		protected UriOptimizationStatsItemRecord GetOrAddUriOptimizationItem(string uri)
		{
			UriOptimizationStatsItemRecord wrapper = (UriOptimizationStatsItemRecord)WrapperLookup[uri];
			if (wrapper == null)
			{
				wrapper = new UriOptimizationStatsItemRecord();
				wrapper.uri = uri;
				WrapperLookup[uri] = wrapper;
			}
			return wrapper;
		}

		protected UriOptimizationStatsItemRecord_Spider GetOrAddUriOptimizationItem_Spider(string uri, int spiderId)
		{
			UriOptimizationStatsItemRecord_Spider wrapper = (UriOptimizationStatsItemRecord_Spider)WrapperLookup[uri];
			if (wrapper == null)
			{
				wrapper = new UriOptimizationStatsItemRecord_Spider();
				wrapper.uri = uri;
				wrapper.spiderID = spiderId;
				WrapperLookup[uri] = wrapper;
			}
			return wrapper;
		}

		/// <summary>
		/// Subclasses override this to read their own record type; the base version reads a plain
		/// bandwidth-split record.
		/// </summary>
		public virtual DailyTotalStatsBandwidthSplitRecordBase LoadItem(BinaryReader reader)
		{
			DailyTotalStatsBandwidthSplitRecordBase item = new DailyTotalStatsBandwidthSplitRecordBase();
			item.Load(reader);
			return item;
		}

		public override void Clear()
		{
			WrapperLookup.Clear();
			HasChanged = false;
		}

		public override void Load(DateTime DayIn)
		{
			_CurrentDay = DayIn;
			// Clear also resets HasChanged, so a day that was only loaded is not written back by
			// Save.
			Clear();
			DailyTotalStatsBandwidthSplitRecordBase item;
			if (OpenForReading(DayIn))
			{
				try
				{
					while ((item = ReadOne()) != null)
						WrapperLookup[item.Key] = item;
				}
				finally
				{
					CloseForReading();
				}
			}
		}

		/// <summary>
		/// Writes the month file again to a temporary file, with the day's entry replaced; Commit
		/// puts it in place.
		/// </summary>
		public override void Save(DateTime DayIn, bool AutoCommit)
		{
			if (!HasChanged)
				return;
			filename = FileHelper.GetSaveFileByMonth(FilenameID, StatsDir, _CurrentDay, true);
			tempname = details.GetTempFile();
			lock (DailyTotalStatsBase.StatsLocker)
			{
				ZipOutputStream zos = new ZipOutputStream(FileHelper.SafeOpenFile(tempname, FileMode.Create, FileAccess.Write));
				zos.SetLevel(ServerSettings.Settings.CompressionLevel);
				if (File.Exists(filename))
				{
					ZipInputStream zin = new ZipInputStream(FileHelper.SafeOpenFile(filename, FileMode.Open, FileAccess.Read));
					ZipEntry entry;
					byte[] buffer = new byte[64 * 1024];
					while ((entry = zin.GetNextEntry()) != null)
					{
						// The current day's old entry is skipped so the new one replaces it; when
						// WrapperLookup is empty, the day's entry is dropped from the month.
						if (entry.Name == _CurrentDay.Day.ToString())
							continue;
						zos.PutNextEntry(new ZipEntry(entry.Name));
						int size;
						while ((size = zin.Read(buffer, 0, buffer.Length)) > 0)
							zos.Write(buffer, 0, size);
						zos.CloseEntry();
					}
					zin.Close();
				}
				if (WrapperLookup.Count > 0)
				{
					zos.PutNextEntry(new ZipEntry(_CurrentDay.Day.ToString()));
					BinaryWriter bw = new BinaryWriter(zos, System.Text.Encoding.ASCII);
					// The header dates span the whole current day, from midnight up to one tick
					// before the next midnight.
					StatsItemQuery.GetDailyHeaderDates(ref header.DateStart, ref header.DateEnd, _CurrentDay.Date);
					header.Write(bw);
					foreach (DailyTotalStatsBandwidthSplitRecordBase item in WrapperLookup.Values)
						item.Save(bw);
					bw.Flush();
					zos.CloseEntry();
				}
				zos.Finish();
				zos.Close();
			}
			// HasChanged is cleared once the temp file is written; when AutoCommit is false,
			// Commit must be called later to put the file in place.
			HasChanged = false;
			if (AutoCommit)
				Commit();
		}

		public override void Commit()
		{
			if (tempname == null)
				return;
			lock (DailyTotalStatsBase.StatsLocker)
			{
				FileHelper.CopyFileWithBackup(tempname, filename, FileHelper.CopyFileValidation.Zip, false);
			}
			tempname = null;
		}

		private ZipFile zfile = null;
		private BinaryReader StatReader = null;

		/// <summary>
		/// Opens the day's entry for ReadOne; false when the day has none.
		/// </summary>
		public virtual bool OpenForReading(DateTime DayIn)
		{
			// Any day still open is closed first, so readers from an earlier call are released.
			CloseForReading();
			string name = FileHelper.GetSaveFileByMonth(FilenameID, StatsDir, DayIn, true);
			if (!File.Exists(name))
				return false;
			lock (DailyTotalStatsBase.StatsLocker)
			{
				zfile = new ZipFile(FileHelper.SafeOpenFile(name, FileMode.Open, FileAccess.Read));
			}
			ZipEntry e = zfile.GetEntry(DayIn.Day.ToString());
			if (e == null)
			{
				CloseForReading();
				return false;
			}
			StatReader = new BinaryReader(zfile.GetInputStream(e), System.Text.Encoding.ASCII);
			header.Read(StatReader);
			// Any bytes between the end of the header and the data offset are skipped so reading
			// starts at the first record.
			if (header.DataOffset - header.Length > 0)
				StatReader.ReadBytes(header.DataOffset - header.Length);
			return true;
		}

		/// <summary>
		/// The next record of the day opened, or null after the last.
		/// </summary>
		public virtual DailyTotalStatsBandwidthSplitRecordBase ReadOne()
		{
			// Running out of data raises EndOfStreamException, which ends the day with null; null
			// is also returned when no day is open.
			try
			{
				if (StatReader != null)
					return LoadItem(StatReader);
			}
			catch (EndOfStreamException)
			{
			}
			return null;
		}

		public virtual void CloseForReading()
		{
			if (StatReader != null)
			{
				StatReader.Close();
				StatReader = null;
			}
			if (zfile != null)
			{
				zfile.Close();
				zfile = null;
			}
		}
	}
}
