/*
 * Two record types that copy their fields to and from a DataRow with fixed column names, one for
 * processed site log files and one for files seen on an FTP server. Both sort by file name,
 * because CompareTo compares the ToString of each side and ToString returns FileName.
 */
using System;
using System.Data;

namespace SStatSvc.Config
{
	public class SiteHistoryEntry : System.IComparable 
	{
		public string FileName="";
		public int LinesProcessed=0;
		public DateTime	LastTimeStamp=DateTime.MinValue;
		/// <summary>
		/// -1 marks that no file position has been recorded yet.
		/// </summary>
		public long		LastFilePosition=-1;
		public string LastFieldDefinition="";
		public bool Archived=false;
		public int LinesParsed;
		public int LinesSkipped;

		//=========================

		public SiteHistoryEntry() : base()
		{
		}

		//=========================

		public void FillFromDSRow(DataRow row)
		{
			// The direct casts throw InvalidCastException when a column holds DBNull or another
			// type; only the counters go through SafeInt, which falls back to 0.
			FileName = (string)row["FileName"];
			LinesProcessed = RalveLia.Config.DataHelper.SafeInt(row["RecordsProcessed"],0);
			Archived = (bool)row["Archived"];
			LastTimeStamp = (DateTime)row["LastTimeStamp"];
			LastFilePosition = (long)row["LastFilePosition"];
			LastFieldDefinition = (string)row["LastFieldDefinition"];
			LinesParsed = RalveLia.Config.DataHelper.SafeInt(row["LinesParsed"], 0);
			LinesSkipped = RalveLia.Config.DataHelper.SafeInt(row["LinesSkipped"], 0);
		}

		//=========================

		public void FillToDSRow(DataRow row)
		{
			row["FileName"]=FileName;
			// LinesProcessed lives in the RecordsProcessed column and is written as text, which
			// SafeInt turns back into an int on load.
			row["RecordsProcessed"]=LinesProcessed.ToString();
			row["Archived"]=Archived;
			row["LastTimeStamp"]=LastTimeStamp;
			row["LastFilePosition"]=LastFilePosition;
			row["LastFieldDefinition"]=LastFieldDefinition;
			row["LinesParsed"] = LinesParsed;
			row["LinesSkipped"] = LinesSkipped;
		}

		public override string ToString()
		{
			return FileName;
		}
		public int CompareTo(object obj)
		{
			// Uses obj.ToString(), so an entry compares against any object by its string form,
			// with culture-sensitive string ordering.
			return ToString().CompareTo(obj.ToString());
		}
	}
	//=================================================================
	public class FtpHistoryEntry : System.IComparable
	{
		public string FileName = "";
		public DateTime LastDateTime = DateTime.MinValue;
		public int LastSize = 0;

		//=========================

		public FtpHistoryEntry()
			: base()
		{ }

		//=========================

		public void FillFromDSRow(DataRow row)
		{
			FileName = (string)row["FileName"];
			LastDateTime = (DateTime)row["LastDateTime"];
			LastSize = (int)row["LastSize"];
		}

		//=========================

		public void FillToDSRow(DataRow row)
		{
			row["FileName"] = FileName;
			row["LastDateTime"] = LastDateTime;
			row["LastSize"] = LastSize;
		}

		public override string ToString()
		{
			return FileName;
		}
		public int CompareTo(object obj)
		{
			return ToString().CompareTo(obj.ToString());
		}
	}

}
