/*
 * Holds one site's configuration, exchanged as a single comma-separated record: ParseExt reads 47
 * positional fields and ToString writes them back in the same order, with EnPipe and DePipe
 * escaping commas, pipes and line breaks inside values. Several property setters turn delimited
 * text into arrays as soon as it is assigned: the directory, file and host-header lists split into
 * exclude items and ">>...<<" include items, the IP list into numeric single-address and range
 * tables, and the extension pages into a pipe-joined lookup string. ExcludeFile, ExcludeHostHeader
 * and ExcludeIP then test log values against those arrays. Path helpers build the per-site
 * WebLogs, WebLogs_FTP and Temp locations under SmarterLogPath.
 */
using System;
using System.Collections;
using System.Net;
using System.Web;
using System.Globalization;
using System.IO;
using System.Text;
using EvbeDex.Common.Utilities.TimeZone;

namespace SStatSvc.Config
{
	public class SiteSettings
	{
        public SStatSvc.Utility.ReleaseCPU cpuRelease = new SStatSvc.Utility.ReleaseCPU();

		public int SiteID;
		public int ServerID;
		private String _LogFilePath = "";				//LogFilePath
		private String _SmarterLogPath = "";			//SmarterPath
		public int SmarterLogMaxMegs;					//SmarterLogMaxMegs
		public int SmarterLogMaxMonths;					//SmarterLogMaxMonths
		private int _LogMaxDays = -1;					//days to stats
		public String LogFileFormat = "";				//LogFileFormat
		public String DomainName = "";					//Domain
		public String LogFileExportPath = "";			//LogFileExportPath
		public String LogFileExportPathURL = "";		//LogFileExportPathURL
		public String LogFileWildcard = "";				//LogFilePathWildcard
		public bool Deleted;							//Deleted
		public String CurrentAction = "";				//CurrentAction
		public String MoveDestIP = "";					//MoveDestIP
		public String MoveStatus = "";					//MoveStatus
		public int MoveServerID;						//MoveServerID
		public String MoveSmarterLogPath = "";			//MoveSmarterLogPath
		public String MoveLogFilePath = "";				//MoveLogFilePath
		public int AccuracyThreshold = 7;				//AccuracyThreshold
		public bool IgnoreCase = true;					//IgnoreCase
		public String ExtensionPagesString = "";		//ExtensionPages
		public int TimezoneIndex = RalveLia.Config.TimeZoneList.GetDefaultID(); //TimezoneIndex
		/// <summary>
		/// Assigned by ParseExt from TimezoneIndex; StatTime dereferences it, so it must be set
		/// first.
		/// </summary>
		public EvbeDex.Common.Utilities.TimeZone.TimeZoneInfo tz;	// Timezone object
		public bool StripAfterSemicolon;                // StripAfterSemicolon

		//FTP Settings
		public RalveLia.Config.FtpSettingsClass FtpSettings = new RalveLia.Config.FtpSettingsClass();

		//Filters
		public String RandomQuerystrings = "";

		/// <summary>
		/// Used as-is until DefaultDocument is assigned; the setter then replaces the array with
		/// trimmed, lowercase names.
		/// </summary>
		string[] _DefaultDocument = { "index.htm", "index.html", "default.asp", "default.aspx" };	//default documents
		public String[] DirectoryExcludeItems = new String[0];
		public String[] DirectoryIncludeItems = new String[0];
		/// <summary>
		/// Holds the text exactly as assigned; the setter splits it on commas into
		/// DirectoryExcludeItems and DirectoryIncludeItems.
		/// </summary>
		private string _DirectoryExcludeList = "";	//semicolon delimited list
		public String[] FileExcludeItems = new String[0];
		public String[] FileIncludeItems = new String[0];
		private string _FileExcludeList = "";
		public String[] HostHeaderExcludeItems = new String[0];
		public String[] HostHeaderIncludeItems = new String[0];
		private string _HostHeaderExcludeList = "";
		private string _IPExcludeList = "";

		/// <summary>
		/// Single addresses kept exactly as IPToLong returns them, not byte-reversed; ExcludeIP
		/// compares the incoming value against them unchanged.
		/// </summary>
		public long[] longIPExcludeList = new long[0];
		/// <summary>
		/// Flat low/high pairs of byte-reversed addresses: element 2k is a range's low end and
		/// element 2k+1 its high end, both inclusive.
		/// </summary>
		public long[] longIPRangeExcludeList = new long[0];
		private String[] _ExtensionPages = new String[0];
		public String[] ExtensionDownloads = new String[0];
		public String[] ExtensionDynamicDownloads = new String[0];
		public String[] ExtensionDocuments = new String[0];
		public String[] ExtensionHackAttempt = new String[0];
		public String[] ExtensionImages = new String[0];

        /// <summary>
        /// Set by ParseExt from CurrentAction; any text other than the listed action names maps to
        /// InQueue.
        /// </summary>
        public StatusType Status;

		public SiteSettings()
		{
		}

		public String LogFilePath
		{
			get 
			{
				// With FTP enabled the configured path is hidden and the download directory from
				// GetFtpDirectory is returned instead.
				if (FtpSettings.Enabled)
					return GetFtpDirectory();
				else
					return _LogFilePath;
			}
			set 
			{ 
				// Drops one trailing slash or backslash, so "D:\logs\" becomes "D:\logs"; only a
				// single character is removed, and a null value throws.
				if (value.EndsWith("\\") || value.EndsWith("/"))
					_LogFilePath = value.Substring(0, value.Length - 1);
				else
					_LogFilePath = value;
			}
		}

		public String SmarterLogPath
		{
			get 
			{ 
				return _SmarterLogPath; 
			}
			set 
			{ 
				// Same one-character trim as LogFilePath, applied before the path is combined in
				// FullSmarterLogPath and GetFtpDirectory.
				if (value.EndsWith("\\") || value.EndsWith("/"))
					_SmarterLogPath = value.Substring(0, value.Length - 1);
				else
					_SmarterLogPath = value; 
			}
		}

		public String FullSmarterLogPath
		{
			get
			{
				// For SmarterLogPath "D:\data" and SiteID 5 this yields "D:\data\WebLogs\5"; the
				// lookup files and the Temp folder live beneath it.
				return System.IO.Path.Combine(_SmarterLogPath, "WebLogs", SiteID.ToString());
			}
		}

		public int LogMaxDays
		{
			get
			{
				// FTP sites report a fixed 3 days whatever the stored value is; -1 is the stored
				// default when nothing was set.
				if (FtpSettings.Enabled)
					return 3;
				return _LogMaxDays;
			}
			set
			{ _LogMaxDays = value; }
		}

		public String DefaultDocument
		{
			get
			{
				// Joins the current names with ';', for example "index.htm;default.aspx", in a
				// form the setter can read back.
				System.Text.StringBuilder sb = new System.Text.StringBuilder();

				foreach (string s in _DefaultDocument)
				{
					if (sb.Length > 0) sb.Append(";");
					sb.Append(s);
				}
				return sb.ToString();
			}
			set
			{
				ArrayList arr = new ArrayList();
				// Accepts both separators: "Index.htm, ,Default.ASPX" becomes ["index.htm",
				// "default.aspx"], with blank entries dropped.
				foreach (string s in value.Split(';', ','))
				{
					string ns = s.Trim().ToLower(CultureInfo.InvariantCulture);
					if (ns.Length > 0)
						arr.Add(ns);
				}
				_DefaultDocument = (string[])arr.ToArray(typeof(string));
			}
		}

		/// <summary>
		/// Returns the internal array itself rather than a copy; Hit.TrimDefaultDocuments iterates
		/// it.
		/// </summary>
		public String[] DefaultDocumentArray
		{
			get { return _DefaultDocument; }
		}

		public string DirectoryExcludeList
		{
			get { return _DirectoryExcludeList; }
			set
			{
				ArrayList arr = new ArrayList();
				ArrayList arrInclude = new ArrayList();
				_DirectoryExcludeList = value;
				foreach (string s in value.Split(','))
				{
					if (s.Trim().Length > 0)
					{
						// An entry counts as an include only when the untrimmed text starts with
						// ">>", ends with "<<" and is longer than 4 characters: ">>/blog/<<"
						// becomes the include "/blog/", while " >>/blog/<<" with a leading space
						// becomes the exclude ">>/blog/<<".
						if (s.Length > 4 && s.StartsWith(">>") && s.EndsWith("<<"))
							arrInclude.Add(s.Substring(2, s.Length - 4).Trim().ToLower());
						else
							arr.Add(s.Trim().ToLower());
					}
				}
				// Both arrays are replaced whole, so entries from an earlier assignment do not
				// survive a new one.
				DirectoryExcludeItems = (string[])arr.ToArray(typeof(string));
				DirectoryIncludeItems = (string[])arrInclude.ToArray(typeof(string));
			}
		}

		public string FileExcludeList
		{
			get { return _FileExcludeList; }
			set
			{
				ArrayList arr = new ArrayList();
				ArrayList arrInclude = new ArrayList();
				_FileExcludeList = value;
				foreach (string s in value.Split(','))
				{
					if (s.Trim().Length > 0)
					{
						// Same include/exclude split as DirectoryExcludeList; ExcludeFile tests
						// these exclude items by exact equality with the lowercased name.
						if (s.Length > 4 && s.StartsWith(">>") && s.EndsWith("<<"))
							arrInclude.Add(s.Substring(2, s.Length - 4).Trim().ToLower());
						else
							arr.Add(s.Trim().ToLower());
					}
				}
				FileExcludeItems = (string[])arr.ToArray(typeof(string));
				FileIncludeItems = (string[])arrInclude.ToArray(typeof(string));
			}
		}

        public string HostHeaderExcludeList
		{
			get { return _HostHeaderExcludeList; }
			set
			{
				ArrayList arr = new ArrayList();
				ArrayList arrInclude = new ArrayList();
				_HostHeaderExcludeList = value;
				foreach (string s in value.Split(','))
				{
					if (s.Trim().Length > 0)
					{
                        if (s.Length > 4 && s.StartsWith(">>") && s.EndsWith("<<"))
                            arrInclude.Add(s.Substring(2, s.Length - 4).Trim().ToLower());
                        else
                            arr.Add(s.Trim().ToLower());
					}
				}
                HostHeaderExcludeItems = (string[])arr.ToArray(typeof(string));
                HostHeaderIncludeItems = (string[])arrInclude.ToArray(typeof(string));
			}
		}

		public string IPExcludeList
		{
			get { return _IPExcludeList; }
			set 
			{
				// An identical assignment is skipped, so parsing unchanged settings again does not
				// rebuild the tables.
				if (value != _IPExcludeList)
				{
					String[] strExclude = value.Split(new char[] {','});
					ArrayList arr = new ArrayList(strExclude.Length);
					ArrayList rangeArr = new ArrayList(strExclude.Length);
					foreach (string s in strExclude)
					{
						// An entry that fails to parse throws into the catch and is skipped
						// without notice, so the rest of the list still loads.
						try
						{
							if (s.IndexOf("-") > 0)
							{
								// we have a range
								string[] ips = s.Split('-');
								// Text with more than one '-' splits into more than two parts and
								// is ignored.
								if (ips.Length == 2)
								{
									long lowIP = EvbeDex.Common.ConvertHelper.IPToLong(IPAddress.Parse(ips[0].Trim()));
									// This converts from the natural network-byte ordering to the normal ordering of 
									// the source IP
									lowIP = ((lowIP & 0xFF) << 24)|((lowIP & 0xFF00) << 8)|((lowIP & 0xFF0000) >> 8)|((lowIP & 0xFF000000) >> 24);
									long highIP = EvbeDex.Common.ConvertHelper.IPToLong(IPAddress.Parse(ips[1].Trim()));
									highIP = ((highIP & 0xFF) << 24)|((highIP & 0xFF00) << 8)|((highIP & 0xFF0000) >> 8)|((highIP & 0xFF000000) >> 24);
									if (lowIP > highIP)
									{
										// reverse the ips
										long tmp = highIP;
										highIP = lowIP;
										lowIP = tmp;
									}
									// add the low and high
									rangeArr.Add(lowIP);
									rangeArr.Add(highIP);
								}
							}
							else
							{
								IPAddress ipa = IPAddress.Parse(s.Trim());
								arr.Add(EvbeDex.Common.ConvertHelper.IPToLong(ipa));
							}
						}
						catch (Exception)
						{
							// ignore
						}
					}
					// The raw text is stored only after both tables are rebuilt, and ToString
					// writes that raw text back out.
					longIPExcludeList = (long[])arr.ToArray(typeof(long));
					longIPRangeExcludeList = (long[])rangeArr.ToArray(typeof(long));
					_IPExcludeList = value;
				}
			}
		}

		/// <summary>
		/// Takes an address in the form IPToLong produces. Ranges are checked against the
		/// byte-reversed value, the same transformation applied to the stored range ends, while
		/// single addresses are compared in the original form, matching how they were stored.
		/// </summary>
		public bool ExcludeIP(long ip) 
		{
            // Reverses the four low bytes: 0x04030201 becomes 0x01020304.
            long leIP = ((ip & 0xFF) << 24)|((ip & 0xFF00) << 8)|((ip & 0xFF0000) >> 8)|((ip & 0xFF000000) >> 24);
			if (longIPRangeExcludeList.Length > 0)
				for (int i=0; i < longIPRangeExcludeList.Length; i+= 2)
				{
					if (leIP >= longIPRangeExcludeList[i] && leIP <= longIPRangeExcludeList[i+1])
						return true;
				}
			return (Array.IndexOf(longIPExcludeList, ip) >= 0) ? true : false;
		}

		//low level exclusion
		public bool ExcludeFile(string filename)
		{
			// Applies three checks in order to the lowercased name. If include prefixes exist, a
			// name matching none of them is excluded; otherwise a name starting with any directory
			// exclude prefix is excluded; otherwise a name equal to a file exclude item is
			// excluded. With the include "/shop", "/blog/a.htm" is excluded at the first step,
			// while "/shopping/x" passes because matching is by prefix.
			bool ret = false;
			string file = filename.ToLower();
			
			// check to see if directory include list is set
			// if so this must explicitly allow it, anything else must result in ret=true
			if (DirectoryIncludeItems.Length > 0) 
			{
				ret = true; // exclude things by default
				foreach (string s in DirectoryIncludeItems) 
				{
					// Keeps looping after a match; any single match clears the default, so the
					// result is the same as breaking out.
					if (file.StartsWith(s)) 
					{
						ret = false; // clear the default exclusion, because it's in the include list
					}
				}
			}
			
			if (!ret) // if we have not already chosen to exclude, keep checkin'
			{
				foreach (string s in DirectoryExcludeItems) 
				{
					if (file.StartsWith(s)) 
					{
						ret = true;
						break;
					}
				}
			}

			if (!ret) //if we have not already chosen to exclude, keep checkin'
			{		
				foreach (string s in FileExcludeItems)
				{
					if (file == s) 
					{
						ret = true;
						break;
					}
				}
			}

			return ret;
		}

		public DateTime StatTime(DateTime timeIn)
		{
			// Treats the input as UTC and converts it with tz, which ParseExt assigns.
			return tz.ConvertFromUtc(timeIn);
		}

		public bool ExcludeHostHeader(string hostname)
		{
			bool ret = false;
            string host = hostname.ToLower();

            // hostnames with a port appended on the end would otherwise not be filtered
            int i = host.LastIndexOf(':');
            if (i > 0)
                host = host.Substring(0, i);

            // check to see if it is in the 'include' list
            // if so this must explicitly allow it, anything else must result in ret=true
			if (HostHeaderIncludeItems.Length > 0) 
			{
				ret = true; // exclude things by default
				foreach (string s in HostHeaderIncludeItems) 
				{
                    if (host == s || (host == "www." + s && !s.StartsWith("www."))) 
					{
						ret = false; // clear the default exclusion, because it is in the include list
					}
				}
			}
			
			if (!ret)
			{
				foreach (string s in HostHeaderExcludeItems)
				{
                    if (host == s || (host == "www." + s && !s.StartsWith("www.")))
					{
						ret = true;
						break;
					}
				}
			}

			return ret;
		}

		public String[] ExtensionPages
		{
			set
			{
                // Rebuilds the pipe-terminated string from scratch: [".htm", ".aspx"] gives
                // ".htm|.aspx|", which Hit.IsPageView searches for an extension followed by '|'.
                ExtensionPagesString = "";
                foreach (string st in value)
				{
					ExtensionPagesString += st + "|";
				}
				_ExtensionPages = value;
			}
			get
			{ return _ExtensionPages; }
		}

        public String GetFtpDirectory() {
            // For SmarterLogPath "D:\data" and SiteID 5 this is "D:\data\WebLogs_FTP\5", a sibling
            // of WebLogs rather than a folder inside it.
            return Path.Combine(SmarterLogPath, "WebLogs_FTP", SiteID.ToString());
        }

        public String GetTempFile() {
            String tempDir = Path.Combine(FullSmarterLogPath, "Temp");
            // Creation failures are swallowed, so the returned path may point into a folder that
            // does not exist, and the caller's open then fails.
            try {
                Directory.CreateDirectory(tempDir);
            } catch (System.Exception) {
                // do nothing -- maybe the directory already exists
                // or the account doesn't have permissions
            }
            // The "N" format gives 32 hex digits with no dashes, so each call yields a distinct
            // name.
            return Path.Combine(tempDir, Guid.NewGuid().ToString("N") + ".tmp");
        }

        public void EraseTempFiles() {
            string tempDir = Path.Combine(FullSmarterLogPath, "Temp");
            if (Directory.Exists(tempDir)) {
                // delete all the .tmp files
                foreach (string filename in Directory.GetFiles(tempDir, "*.tmp")) {
                    // Each delete failure is ignored on its own, so one locked file does not stop
                    // the rest from being removed.
                    try {
                        File.Delete(filename);
                    } catch (System.Exception) {
                        // nothing to do -- it's just temp files, might be locked
                    }
                }
                // attempt to erase the directory, but only
                // if it is empty
                try {
                    // A non-recursive delete throws when anything remains, such as a locked file
                    // or a file that is not .tmp; that exception is ignored and the folder stays.
                    Directory.Delete(tempDir, false);
                } catch (System.Exception) {
                    // nothing to do
                }
            }
        }

        #region Functions for serialization
		public static String EnPipe(String val)
		{
			// Escapes the record's delimiters so that one value cannot split the comma list:
			// "a,b|c" becomes "a@@COMMA@@b@@PIPE@@c". DePipe reverses the same four tokens.
			return val.Replace(",","@@COMMA@@").Replace("|","@@PIPE@@").Replace("\r","@@CR@@").Replace("\n", "@@LF@@");
		}

		public static String DePipe(String val)
		{
            return val.Replace("@@COMMA@@", ",").Replace("@@PIPE@@", "|").Replace("@@CR@@", "\r").Replace("@@LF@@", "\n");
		}

		public override String ToString()
		{
			System.Text.StringBuilder msg = new System.Text.StringBuilder();
			// Field order here must match the vals indexes in ParseExt, because inserting or
			// removing a field shifts every later one. Numeric fields are written unescaped.
			msg.AppendFormat("{0},", ServerID);
			msg.AppendFormat("{0},", SiteID);
			msg.AppendFormat("{0},", SmarterLogMaxMegs);
			msg.AppendFormat("{0},", SmarterLogMaxMonths);
			msg.AppendFormat("{0},", LogFileFormat);
			msg.AppendFormat("{0},", "");			//this is the LogFilePathOriginal 
			msg.AppendFormat("{0},", EnPipe(DomainName));
			msg.AppendFormat("{0},", EnPipe(SmarterLogPath));
			// Writes the stored path, so the configured path survives while FTP is enabled.
			msg.AppendFormat("{0},", EnPipe(_LogFilePath));
			msg.AppendFormat("{0},", EnPipe(LogFileWildcard));
			msg.AppendFormat("{0},", EnPipe(LogFileExportPath));
			msg.AppendFormat("{0},", EnPipe(LogFileExportPathURL));
			msg.AppendFormat("{0},", EnPipe(CurrentAction));
			msg.AppendFormat("{0},", EnPipe(MoveStatus));
			msg.AppendFormat("{0},", MoveServerID);
			msg.AppendFormat("{0},", EnPipe(MoveSmarterLogPath));
			msg.AppendFormat("{0},", EnPipe(MoveLogFilePath));
			msg.AppendFormat("{0},", EnPipe(MoveDestIP));
			msg.AppendFormat("{0},", AccuracyThreshold);
			// Writes the stored value, so an FTP site keeps its configured days.
			msg.AppendFormat("{0},", _LogMaxDays);
			// The "T" prefix tells ParseExt that this is a time-zone ID; a bare number is read as
			// an old offset and converted.
			msg.AppendFormat("T{0},", TimezoneIndex);
			msg.AppendFormat("{0},", EnPipe(IPExcludeList));

			System.Text.StringBuilder sb = new System.Text.StringBuilder();
			// Each extension list is joined with ';' and then escaped; ParseExt splits the
			// unescaped text on both ',' and ';'.
			foreach(string s in ExtensionPages) 
			{
				if (sb.Length > 0) sb.Append(";");
				sb.Append(s);
			}
			msg.AppendFormat("{0},", EnPipe(sb.ToString()));

			sb = new System.Text.StringBuilder();
			foreach(string s in ExtensionDownloads) 
			{
				if (sb.Length > 0) sb.Append(";");
				sb.Append(s);
			}
			msg.AppendFormat("{0},", EnPipe(sb.ToString()));

			sb = new System.Text.StringBuilder();
			foreach(string s in ExtensionDynamicDownloads) 
			{
				if (sb.Length > 0) sb.Append(";");
				sb.Append(s);
			}
			msg.AppendFormat("{0},", EnPipe(sb.ToString()));

			sb = new System.Text.StringBuilder();
			foreach(string s in ExtensionDocuments) 
			{
				if (sb.Length > 0) sb.Append(";");
				sb.Append(s);
			}
			msg.AppendFormat("{0},", EnPipe(sb.ToString()));

			sb = new System.Text.StringBuilder();
			foreach(string s in ExtensionHackAttempt) 
			{
				if (sb.Length > 0) sb.Append(";");
				sb.Append(s);
			}
			msg.AppendFormat("{0},", EnPipe(sb.ToString()));

			sb = new System.Text.StringBuilder();
			foreach(string s in ExtensionImages) 
			{
				if (sb.Length > 0) sb.Append(";");
				sb.Append(s);
			}            
			msg.AppendFormat("{0},", EnPipe(sb.ToString()));

			msg.AppendFormat("{0},", FtpSettings.Enabled);
			msg.AppendFormat("{0},", FtpSettings.Interval);
			msg.AppendFormat("{0},", EnPipe(FtpSettings.Server));
			msg.AppendFormat("{0},", FtpSettings.Port);
			msg.AppendFormat("{0},", EnPipe(FtpSettings.Directory));
			msg.AppendFormat("{0},", EnPipe(FtpSettings.Username));
			msg.AppendFormat("{0},", EnPipe(FtpSettings.Password));
			msg.AppendFormat("{0},", FtpSettings.ProxyType);
			msg.AppendFormat("{0},", EnPipe(FtpSettings.ProxyAddress));
			msg.AppendFormat("{0},", FtpSettings.ProxyPort);
			msg.AppendFormat("{0},", EnPipe(FtpSettings.ProxyUsername));
			msg.AppendFormat("{0},", EnPipe(FtpSettings.ProxyPassword));
			msg.AppendFormat("{0},",EnPipe(DirectoryExcludeList));
			msg.AppendFormat("{0},", EnPipe(RandomQuerystrings));
			msg.AppendFormat("{0},", EnPipe(StripAfterSemicolon.ToString()));
			msg.AppendFormat("{0},", EnPipe(DefaultDocument));
			msg.AppendFormat("{0},", EnPipe(HostHeaderExcludeList));
			msg.AppendFormat("{0},", FtpSettings.SupportsResume);
			// The last field has no trailing comma, which gives ParseExt exactly 47 fields.
			msg.AppendFormat("{0}", EnPipe(FileExcludeList));

			return msg.ToString();
		}

		//parse from an incoming string
		public void ParseExt(String val)
		{
			// Pads to 47 empty strings so that a shorter record still parses, with missing fields
			// taking the defaults below; any fields beyond 47 are ignored.
			String[] vals = new String[47]; 
			for (int i=0; i < 47; i++)
			{ vals[i] = "";}

			String[] valsIn  = val.Split(',');
			System.Array.Copy(valsIn, vals, Math.Min(47, valsIn.Length));
			// Fields 0 to 3 have no fallback: an empty or non-numeric value throws FormatException
			// before anything else is assigned.
			ServerID = int.Parse(vals[0]);
			SiteID = int.Parse(vals[1]);
			SmarterLogMaxMegs = int.Parse(vals[2]);
			SmarterLogMaxMonths = int.Parse(vals[3]);
			LogFileFormat = vals[4];
			// Field 5 is the placeholder that ToString writes as empty, so it is skipped.
			DomainName = DePipe(vals[6]);
			SmarterLogPath = DePipe(vals[7]);
			// Goes through the setter, which trims one trailing separator; FtpSettings is parsed
			// later, but the setter only writes the stored path, so the order does not matter.
			LogFilePath = DePipe(vals[8]);
			LogFileWildcard = DePipe(vals[9]);
			LogFileExportPath = DePipe(vals[10]);
			LogFileExportPathURL = DePipe(vals[11]);
			CurrentAction = DePipe(vals[12]);
			MoveStatus = DePipe(vals[13]);
			//Have to check so MoveServer ID doesn't fail;
			if (vals[14].Length > 0)
				MoveServerID = int.Parse(vals[14]);
			else
				MoveServerID = 0;
			MoveSmarterLogPath = DePipe(vals[15]);
			MoveLogFilePath = DePipe(vals[16]);
			MoveDestIP = DePipe(vals[17]);
			if (vals[18].Length > 0)
				AccuracyThreshold = int.Parse(vals[18]);
			else
				AccuracyThreshold = 7;
			if (vals[19].Length > 0)
				LogMaxDays = int.Parse(vals[19]);
			else
				LogMaxDays = -1;
			if (vals[20].Length > 0)
			{
				// "T35" gives ID 35, "-300" is treated as an old offset and converted, and an
				// empty field gives the default ID; "T" alone goes to int.Parse and throws.
				if ((vals[20].StartsWith("T")) && (vals[20].Length > 1))
					TimezoneIndex = int.Parse(vals[20].Substring(1)); // Just the ID
				else
					TimezoneIndex = RalveLia.Config.TimeZoneList.ConvertTimeZoneOffsetToNewID(int.Parse(vals[20])); // must be the old offset (at one point it was an int offset)
			}
			else
				TimezoneIndex = RalveLia.Config.TimeZoneList.GetDefaultID();
			// Must follow the TimezoneIndex assignment; StatTime converts with this object.
			tz = TimeZoneImporter.GetValidTimeZone(TimezoneIndex, true);

			if (vals[21].Length > 0)
				IPExcludeList = DePipe(vals[21]);
			else
				IPExcludeList = "";
			//Have to check for older ones that might not have gotten in there
			ExtensionPages = DePipe(vals[22]).Split(',', ';');
			ExtensionDownloads = DePipe(vals[23]).Split(',', ';');
			ExtensionDynamicDownloads = DePipe(vals[24]).Split(',', ';');
			ExtensionDocuments = DePipe(vals[25]).Split(',', ';');
			ExtensionHackAttempt = DePipe(vals[26]).Split(',', ';');
			ExtensionImages = DePipe(vals[27]).Split(',', ';');
            // Status is taken from the CurrentAction text, ignoring case and surrounding spaces;
            // empty or unrecognised text gives InQueue.
            switch (CurrentAction.Trim().ToLower()) {
                case "moving":
                    Status = StatusType.Moving;
                    break;
                case "reimporting":
                    Status = StatusType.ReImporting;
                    break;
                case "reprocessing":
                    Status = StatusType.ReProcessing;
                    break;
				case "reprocessing2":
					Status = StatusType.ReProcessingStep2;
					break;
                case "paused":
                    Status = StatusType.Paused;
                    break;
                case "disabled":
                    Status = StatusType.Disabled;
                    break;
                default:
                    Status = StatusType.InQueue;
                    break;
            }

			// Empty FTP fields get defaults before parsing: disabled, an interval of 24, port 21
			// and proxy port 0; a non-empty value that is not a valid boolean or number throws.
			if (vals[28].Length == 0)
				vals[28] = "false";
			FtpSettings.Enabled = bool.Parse(DePipe(vals[28]));
			if (vals[29].Length == 0)
				vals[29] = "24";
			FtpSettings.Interval = int.Parse(DePipe(vals[29]));
			FtpSettings.Server = DePipe(vals[30]);
			if (vals[31].Length == 0)
				vals[31] = "21";
			FtpSettings.Port = int.Parse(DePipe(vals[31]));
			FtpSettings.Directory = DePipe(vals[32]);
			FtpSettings.Username = DePipe(vals[33]);
			FtpSettings.Password = DePipe(vals[34]);
			FtpSettings.ProxyType = DePipe(vals[35]);
			FtpSettings.ProxyAddress = DePipe(vals[36]);
			if (vals[37].Length == 0)
				vals[37] = "0"; //Default for port
			FtpSettings.ProxyPort = int.Parse(DePipe(vals[37]));
			FtpSettings.ProxyUsername = DePipe(vals[38]);
			FtpSettings.ProxyPassword = DePipe(vals[39]);
			DirectoryExcludeList = DePipe(vals[40]);
			RandomQuerystrings = DePipe(vals[41]);
			// Fields 42 to 46 are assigned only when present, so a shorter record leaves these
			// settings at their current values instead of resetting them.
			if (vals[42].Length > 0)
				StripAfterSemicolon = bool.Parse(vals[42]);
			if (vals[43].Length > 0)
				DefaultDocument = DePipe(vals[43]).ToLower(CultureInfo.InvariantCulture);
			if (vals[44].Length > 0) 
				HostHeaderExcludeList = DePipe(vals[44]);
			if (vals[45].Length > 0)
				FtpSettings.SupportsResume = bool.Parse(DePipe(vals[45]));
            if (vals[46].Length > 0)
                FileExcludeList = DePipe(vals[46]);
		}

		#endregion
	}
}
