/*
 * Holds the service-wide settings in one static instance, stores them in an XML file beside the
 * assembly, and answers the remote queries routed to this table handler. HandlesTable accepts a
 * query by the first word of its table name; the update, delete and select overrides then branch
 * on that name, and select dispatches to one Select_ method per pseudo-table, each building a
 * small result DataTable. Site scans lock ServiceWorker.AllSiteSettingsLocker, and work on a
 * site's data folder also takes that folder's lock. Load must run before Save; the constructor
 * calls it.
 */
using System;
using System.Collections;
using System.ServiceProcess;
using System.Diagnostics;
using System.Reflection;
using System.IO;
using System.Data;
using System.Globalization;
using System.Text;
using SStatSvc.Utility;
using ICSharpCode.SharpZipLib.Zip;
using EvbeDex.Common;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using SStatSvc.Communication;
using System.Threading;
using RalveLia.Config;

using SStatSvc;
using SStatSvc.SQL;
using SStatSvc.LogFiles;
using SStatSvc.Control;
using SStatSvc.Resources;

namespace SStatSvc.Config
{
	/// <summary>
	/// One instance per process is exposed through the static Settings field; its public fields are
	/// read by other parts of the service, and its query overrides let a remote client read and
	/// change them.
	/// </summary>
	public class ServerSettings : QueryTable
	{
		/// <summary>
		/// Fallback used both as the field initializer and as the Load default when the file has no
		/// DefaultSessionTimeout value.
		/// </summary>
		const int DEFAULT_SESSION_TIMEOUT		= 15;

        /// <summary>
        /// Backing value for Priority; starts at Normal so the first assignment of Normal through
        /// the setter does not touch the process.
        /// </summary>
        private System.Diagnostics.ProcessPriorityClass _Priority = System.Diagnostics.ProcessPriorityClass.Normal;
        /// <summary>
        /// Setting this changes the priority class of the running process, not just the stored
        /// value, and Save writes it to the file by name.
        /// </summary>
        public System.Diagnostics.ProcessPriorityClass Priority
        {
            get { return _Priority; }
            set {
                // AboveNormal, High and RealTime are lowered to Normal, so only Idle, BelowNormal
                // and Normal can be applied; an update asking for High is stored and reported as
                // Normal.
                ProcessPriorityClass ppc = value;
                if (ppc == ProcessPriorityClass.AboveNormal ||
                    ppc == ProcessPriorityClass.High ||
                    ppc == ProcessPriorityClass.RealTime)
                {
                    ppc = ProcessPriorityClass.Normal;                    
                }

                // The process is only touched when the clamped value differs from the current one,
                // so repeated loads with the same value make no system call.
                if (_Priority != ppc) {
                    _Priority = ppc;
                    System.Diagnostics.Process currentProcess = System.Diagnostics.Process.GetCurrentProcess();
                    currentProcess.PriorityClass = _Priority;
                }
            }
        }
        
		/// <summary>
		/// Field initializers apply until Load finds a Server row; Load then uses its own defaults
		/// for missing columns, which for some fields differ from these (for example 1000 sessions
		/// and a time slice of 5 instead of 100000 and 15).
		/// </summary>
		public int DefaultSessionTimeout = DEFAULT_SESSION_TIMEOUT;
		public int DefaultMaxSessionsTrackedPerSite = 100000;
		public int LogReaderTimeSlice = 15;
		public int LogReaderThreads = 1;
		public int WorkerRowsBeforeSleep = 100;
		public int WorkerSleepTime = 1;
		/// <summary>
		/// Copied into Log.DebugLevelToLogToFile by the constructor after the first successful
		/// Load; later changes through an update query are only stored here and in the file.
		/// </summary>
		public int DebugLevel = 10;

		public int QuerySleepTime;
		public int QueryRecordsBeforeSleep = 100;
		/// <summary>
		/// Compared case-insensitively with the key sent by clients of the directory, IIS and
		/// memory queries; an empty key waives the check in most of them, but not in add_directory.
		/// </summary>
		public string ServiceKey = "";
		public ThreadPriority WorkerThreadPriority = ThreadPriority.BelowNormal;

		public string ErrorEmail = "";
		public string ErrorSMTP = "";
		/// <summary>
		/// Stored as an integer; server_memory_usage reports gathering as paused only when this
		/// equals -1.
		/// </summary>
		public int GatherPaused = 0;
		public int CompressionLevel = 5;
		public int SleepMinutesBetweenImportLoops = 15;
		/// <summary>
		/// Only the time of day matters: Load rebuilds both bounds on a fixed reference day, and
		/// InProcessingTimeFrame compares TimeOfDay values.
		/// </summary>
		public DateTime ProcessingTimeMin = new DateTime(2000, 1, 1, 0, 0, 0, 0);
		public DateTime ProcessingTimeMax = new DateTime(2000, 1, 1, 23, 59, 59, 999);


		/// <summary>
		/// Guards Load and Save so the file is never read and rewritten by two threads at once.
		/// </summary>
		private object Locker = "ServerSettingsLocker";
		/// <summary>
		/// Set by Load; Save throws until it is true, so settings are never written before the file
		/// was read at least once.
		/// </summary>
		private bool IsLoaded;
		/// <summary>
		/// Last-write time of the settings file as of the last Load; Load skips rereading while the
		/// file still carries this time.
		/// </summary>
		private DateTime LastFileChangeDate = DateTime.MinValue;
		/// <summary>
		/// Unique keys of error emails already sent, guarded by its SyncRoot; ClearErrorsSent
		/// empties it so those errors can be mailed again.
		/// </summary>
		private ArrayList MailsSent = new ArrayList();

		public ServerSettings()
		{
			try
			{
				// Any failure while reading the file is logged and the instance keeps whatever
				// values were set before the failure, including the field initializers.
				Load();
				Log.DebugLevelToLogToFile = DebugLevel;
			}
			catch(Exception e)
			{
				Log.Trace(e);
			}
		}
   
        

        /// <summary>
		/// Determines if a time is within the valid processing time
		/// </summary>
		/// <param name="dt">DateTime to compare</param>
		/// <returns></returns>
        public bool InProcessingTimeFrame(DateTime dt)
        {
            // When Min is earlier than Max the window is the span between them; otherwise it wraps
            // past midnight. With Min 22:00 and Max 06:00, 23:30 and 05:00 are inside and 12:00 is
            // outside. Equal bounds take the wrapping branch and accept every time of day.
            if (ProcessingTimeMin.TimeOfDay < ProcessingTimeMax.TimeOfDay)
                return (dt.TimeOfDay >= ProcessingTimeMin.TimeOfDay && dt.TimeOfDay <= ProcessingTimeMax.TimeOfDay);
            else
                return (dt.TimeOfDay >= ProcessingTimeMin.TimeOfDay || dt.TimeOfDay <= ProcessingTimeMax.TimeOfDay);
        }
        
        
		/// <summary>
		/// Gets the full path to the main settings file.
		/// </summary>
		public static string MainFileName {
			get {
				// Constants.AssemblyDirectory is the folder of the running assembly, so the file
				// moves with the installation.
				return Path.Combine(Constants.AssemblyDirectory, "ServerSettings.xml");
			}
		}

		/// <summary>
		/// This is a static method that is used by RalveLia to ensure that the server settings are loaded
		/// </summary>
		/// <remarks>Server settings are stored in a static variable.  File access to read these settings should only happen once.</remarks>
		public static void AssertLoaded()
		{
			// Acts on the static Settings instance, not necessarily on this object; Load returns
			// at once unless the file's last-write time has changed, so calling this before each
			// read is cheap.
			Settings.Load();
		}

		/// <summary>
		/// Checks for the trial file
		/// </summary>
		/// <returns></returns>
		private static bool TrialFileExists() { return  (File.Exists(Path.Combine( Environment.GetFolderPath( Environment.SpecialFolder.System ), "ss.ini" )));  }

		/// <summary>
		/// Creates the trial file in the system folder
		/// </summary>
		/// <param name="TrialKey"></param>
		private static void CreateTrialFile(string TrialKey) 
		{ 
			// The second constructor argument false overwrites any earlier file, so only the
			// latest key is kept.
			System.IO.StreamWriter s = new System.IO.StreamWriter(Path.Combine( Environment.GetFolderPath( Environment.SpecialFolder.System ), "ss.ini" ), false);
			s.WriteLine(TrialKey);
			s.Close();
			// Both the creation and last-write times are set to a fixed past timestamp after
			// writing, so the file's times do not show when the key was stored.
			System.IO.File.SetCreationTime(Path.Combine( Environment.GetFolderPath( Environment.SpecialFolder.System ), "ss.ini" ), new DateTime(2001, 8, 18, 5, 0, 0));
			System.IO.File.SetLastWriteTime(Path.Combine( Environment.GetFolderPath( Environment.SpecialFolder.System ), "ss.ini" ), new DateTime(2001, 8, 18, 5, 0, 0));
		}

		/// <summary>
		/// This is a map from tables to xml table names that are handled by this class
		/// </summary>
        private static Hashtable TableMap;

        /// <summary>
        /// Populates the map
        /// </summary>
		protected static void LoadMap()
		{
			// Only the keys are used: HandlesTable tests membership and XmlTableName returns the
			// empty value. Every name listed here must also have a case in the matching query
			// override, or the query is accepted but yields no rows.
			TableMap = new Hashtable();

			TableMap.Add("remote_log", "");
			TableMap.Add("config_server", "");
			TableMap.Add("config_sites", "");
			TableMap.Add("config_sites_no_delete", "");
			TableMap.Add("export_log", "");
			TableMap.Add("export_log_check", "");
			TableMap.Add("export_log_abort", "");
			TableMap.Add("export_log_delete", "");
			TableMap.Add("valid_dates", "");
			TableMap.Add("restart_server", "");
			TableMap.Add("move_source_check", "");
			TableMap.Add("move_destination_check", "");
			TableMap.Add("move_begin_moving", "");
			TableMap.Add("server_memory_usage", "");
			TableMap.Add("version_info", "");
			TableMap.Add("version_update", "");
			TableMap.Add("trial_check", "");
			TableMap.Add("trial_set", "");
			TableMap.Add("verify_path", "");
			TableMap.Add("auto_detect", "");
			TableMap.Add("auto_detect_ftp", "");
			TableMap.Add("site_current_action", "");
			TableMap.Add("sitecurrentstatus", "");
			TableMap.Add("errorlist", "");
			TableMap.Add("recalculate_site_history", "");
			TableMap.Add("recalculate_site_history_all", "");
			TableMap.Add("check_site_history_all", "");
			TableMap.Add("check_zip_files_all", "");
			TableMap.Add("check_site_history_one", "");
			TableMap.Add("check_zip_files_one", "");
			TableMap.Add("get_directory_list", "");
			TableMap.Add("get_directory_list_with_files", "");
			TableMap.Add("add_directory", "");
			TableMap.Add("lastlogdate", "");
			TableMap.Add("ep_threads", "");
			TableMap.Add("get_iis_site_info", "");
		}

		/// <summary>
		/// Determines if this class handles a certain table
		/// </summary>
		/// <param name="tableName">Name of the table</param>
		/// <returns>True if the table is handled by this class, otherwise false</returns>
		public static bool HandlesTable(string tableName)
		{
			// The map is built lazily on first use without a lock.
			if (TableMap == null)
				LoadMap();
            
            // Only the first space-separated word counts, so a name such as "config_sites WHERE
            // ..." matches config_sites; the comparison is case-sensitive.
            return TableMap.ContainsKey(tableName.Split(' ')[0]);
        }

		/// <summary>
		/// Gets the name of the xml table that the relation table uses
		/// </summary>
		/// <param name="tableName">Name of the relation table</param>
		/// <returns>Assocated XML table name</returns>
        public static string XmlTableName(string tableName)
        {
            if (TableMap == null)
                LoadMap();
			// Hashtable returns null for an unknown key, so unmapped names give null, while every
			// mapped name gives the empty string.
			return (string)TableMap[tableName];
		}

		/// <summary>
		/// Overriden method for update queries
		/// </summary>
		/// <param name="qi">Query info</param>
		/// <returns>The result of the query</returns>
		protected override QueryDataReturn InternalExecuteUpdateQuery(SQLUpdateQuery qi)
		{
			QueryDataReturn result = new QueryDataReturn();

			Log.Trace("Table name: " + qi.ToString());

			// Only config_server is updatable; any other table returns a QueryDataReturn with no
			// table data.
			if (qi.TableName.ToLower().Equals("config_server"))
			{
				//update config
				foreach(string clause in qi.setStatements)
				{
					// Each clause is split at the first '=' only, so "ProcessingTimeMin=22:00"
					// keeps the colon in the value; clauses without '=' are skipped.
					string[] s = clause.Split(new char[]{'='}, 2);
					if (s.Length == 2)
					{
						// A bad value is logged and the loop continues with the next clause, so
						// one failed conversion does not undo or block the others. Unknown setting
						// names fall through the switch unchanged.
						try
						{
							switch(s[0].ToLower())
							{
								case "defaultsessiontimeout":
									DefaultSessionTimeout = Convert.ToInt32(s[1]);
									break;
								case "defaultmaxsessionstrackedpersite":
									DefaultMaxSessionsTrackedPerSite = Convert.ToInt32(s[1]);
									break;
								case "logreadertimeslice":
									LogReaderTimeSlice = Convert.ToInt32(s[1]);
									break;
								case "logreaderthreads":
									LogReaderThreads = Convert.ToInt32(s[1]);
									break;
								case "workerthreadpriority":
									WorkerThreadPriority = (ThreadPriority)System.Enum.Parse(typeof(ThreadPriority), s[1], true);
									break;
								case "priority":
                                    // Goes through the Priority setter, so this both clamps the
                                    // value and changes the running process's priority class.
                                    Priority = (ProcessPriorityClass)System.Enum.Parse(typeof(ProcessPriorityClass), s[1], true);
									break;
								case "workerrowsbeforesleep":
									WorkerRowsBeforeSleep = Convert.ToInt32(s[1]);
									break;
								case "workersleeptime":
									WorkerSleepTime = Convert.ToInt32(s[1]);
									break;
								case "debuglevel":
									DebugLevel = Convert.ToInt32(s[1]);
									break;
								case "compressionlevel":
									CompressionLevel = Convert.ToInt32(s[1]);
									break;
								case "sleepminutesbetweenimportloops":
									SleepMinutesBetweenImportLoops = Convert.ToInt32(s[1]);
									break;
								case "processingtimemin":
									// Unlike Load, this keeps the parsed date part; only TimeOfDay
									// is used later, and Save writes the short "t" form (HH:mm),
									// dropping seconds, so 23:59:59 reloads as 23:59.
									ProcessingTimeMin = DateTime.Parse(s[1], CultureInfo.InvariantCulture);
									break;
								case "processingtimemax":
									ProcessingTimeMax = DateTime.Parse(s[1], CultureInfo.InvariantCulture);
									break;
							}
						}
						catch(Exception e)
						{
							Log.Trace(e);
						}
					}
				}
				// Saved even when no clause matched or every conversion failed, and the reply
				// below is always the same OK status.
				Save();
				//create result
                DataTable dt = new DataTable("results");
				dt.Columns.Add("Status", typeof(string));
				DataRow r = dt.NewRow();
				r["Status"] = "OK: Values changed";
				dt.Rows.Add(r);
				result.TableData = dt;
			}

			return result;
		}
		
		/// <summary>
		/// Overriden method for delete queries
		/// </summary>
		/// <param name="qi">Query info</param>
		/// <returns>The result of the query</returns>
		protected override QueryDataReturn InternalExecuteDeleteQuery(SQLDeleteQuery qi)
		{
			QueryDataReturn result = new QueryDataReturn();

			//delete site
			if (qi.fromClause.ToLower().Equals("config_sites"))
			{
				// Both delete branches share this logic; config_sites passes true to
				// ServiceWorker.DeleteSite and config_sites_no_delete passes false.
				DataTable dt = null;
				string msg = "ERROR: Error deleting site";
				// A throwaway table of the loaded sites lets the client's WHERE clause be
				// evaluated with DataTable.Select; both columns are strings, so comparisons in
				// that clause are string comparisons.
				DataTable dtAll = new DataTable("Site");
				dtAll.Columns.Add("SiteID", typeof(string));
				dtAll.Columns.Add("SmarterLogDir", typeof(string));
				// The site list stays locked from building the snapshot through the DeleteSite
				// call, so the list cannot change between matching and deleting.
				lock(ServiceWorker.AllSiteSettingsLocker)
				{
					foreach(SiteSettings ss in ServiceWorker.AllSiteSettings)
					{
						DataRow dr = dtAll.NewRow();
						dr["SiteID"] = ss.SiteID;
						dr["SmarterLogDir"] = ss.FullSmarterLogPath;
						dtAll.Rows.Add(dr);
					}
				
					// When several sites match, only the first row's site is deleted; with no
					// match the reply keeps the error status.
					DataRow[] rows = dtAll.Select(qi.whereClause);
					if (rows.Length > 0)
					{
                        ServiceWorker.DeleteSite(Convert.ToInt32(rows[0]["SiteID"]), true);
						msg = "OK: Site deleted";
					}
                }

				dt = new DataTable("results");
				dt.Columns.Add("Status", typeof(string));
				DataRow r = dt.NewRow();
				r["Status"] = msg;
				dt.Rows.Add(r);
				result.TableData = dt;
			}
			
			if (qi.fromClause.ToLower().Equals("config_sites_no_delete"))
			{
				DataTable dt = null;
				string msg = "ERROR: Error deleting site";
				DataTable dtAll = new DataTable("Site");
				dtAll.Columns.Add("SiteID", typeof(string));
				dtAll.Columns.Add("SmarterLogDir", typeof(string));
				lock(ServiceWorker.AllSiteSettingsLocker)
				{
					foreach(SiteSettings ss in ServiceWorker.AllSiteSettings)
					{
						DataRow dr = dtAll.NewRow();
						dr["SiteID"] = ss.SiteID;
						dr["SmarterLogDir"] = ss.FullSmarterLogPath;
						dtAll.Rows.Add(dr);
					}
				
					DataRow[] rows = dtAll.Select(qi.whereClause);
					if (rows.Length > 0)
					{
                        ServiceWorker.DeleteSite(Convert.ToInt32(rows[0]["SiteID"]), false);
						msg = "OK: Site deleted";
					}
				}

				dt = new DataTable("results");
				dt.Columns.Add("Status", typeof(string));
				DataRow r = dt.NewRow();
				r["Status"] = msg;
				dt.Rows.Add(r);
				result.TableData = dt;
			}
			return result;
		}
 
		/// <summary>
		/// Overriden method for select queries
		/// </summary>
		/// <param name="qi">Query info</param>
		/// <param name="task"></param>
		/// <returns>The result of the query</returns>
		protected override QueryDataReturn InternalExecuteSelectQuery(SQLSelectQuery qi, QueryTask task)
		{			
			DataTable dt = null;
			
			// The table name is lowered before matching, so the cases are all lower case; a name
			// with no case leaves dt null.
			switch(qi.fromClause.ToLower())
			{
				case "valid_dates":
					dt = Select_valid_dates(qi);
					break;
				case "config_server":
					dt = Select_config_server(qi);
					break;
				case "remote_log":
					dt = Select_remote_log(qi);
					break;
				case "export_log":
					dt = Select_export_log(qi);
					break;
				case "export_log_check":
					dt = Select_export_log_check(qi);
					break;
				case "export_log_abort":
					dt = Select_export_log_abort(qi);
					break;
				case "export_log_delete":
					dt = Select_export_log_delete(qi);
					break;
				case "restart_server":
					dt = Select_restart_server(qi);
					break;
				case "move_source_check":
					dt = Select_move_source_check(qi);
					break;
				case "move_destination_check":
					dt = Select_move_destination_check(qi);
					break;
				case "move_begin_moving":
					dt = Select_move_begin_moving(qi);
					break;
				case "server_memory_usage":
					dt = Select_server_memory_usage(qi);
					break;
				case "version_info":
					dt = Select_version_info(qi);
					break;
				case "version_update":
					dt = Select_version_update(qi);
					break;
				case "trial_check":
					dt = Select_trial_check(qi);
					break;
				case "trial_set":
					dt = Select_trial_set(qi);
					break;
				case "verify_path":
					dt = Select_verify_path(qi);
					break;
				case "auto_detect":
					dt = Select_auto_detect(qi);
					break;
				case "auto_detect_ftp":
					dt = Select_auto_detect_ftp(qi);
					break;
				case "site_current_action":
					dt = Select_site_current_action(qi);
					break;
				case "sitecurrentstatus":
					dt = Select_SiteCurrentStatus(qi);
					break;
				case "errorlist":
					dt = Select_errorlist(qi);
					break;
				case "recalculate_site_history":
					dt = Select_recalculate_site_history(qi);
					break;
				case "recalculate_site_history_all":
					dt = Select_recalculate_site_history_all(qi);
					break;
				case "check_site_history_all":
					dt = Select_check_site_history_all(qi);
					break;
				case "check_zip_files_all":
					dt = Select_check_zip_files_all(qi);
					break;
				case "check_site_history_one":
					dt = Select_check_site_history_one(qi);
					break;
				case "check_zip_files_one":
					dt = Select_check_zip_files_one(qi);
					break;
				case "get_directory_list":
					dt = Select_get_directory_list(qi);
					break;
                case "get_directory_list_with_files":
                    dt = Select_get_directory_list_with_files(qi);
                    break;
                case "add_directory":
					dt = Select_add_directory(qi);
					break;
				case "lastlogdate":
					dt = Select_lastLogDate(qi);
					break;
				case "ep_threads":
					dt = Select_ep_threads(qi);
					break;
					
                case "get_iis_site_info":
                    dt = Select_get_iis_site_info(qi);
                    break;
			}
			
			// Every select result also passes through the query's WHERE and ORDER BY clauses
			// before it is returned.
			return FilterResults(dt, qi.whereClause, qi.orderByClause);
		}

		/// <summary>
		/// Returns the column layout with no rows.
		/// </summary>
		private DataTable Select_ep_threads(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("ThreadName", typeof(string));
			dt.Columns.Add("LastActivity", typeof(string));
			dt.Columns.Add("Text", typeof(string));
			
			return dt;
		}

		private DataTable Select_lastLogDate(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("DateLastEntry", typeof(long));
			dt.Columns.Add("StringLastEntry", typeof(string));
			DataRow dr = dt.NewRow();
			// MinValue becomes 0 and MaxValue becomes long.MaxValue because ToFileTimeUtc cannot
			// represent either; any other time is sent as a UTC file time. Select_valid_dates uses
			// the same encoding.
			dr["DateLastEntry"] = (Log.DateLastEntry == DateTime.MinValue ? 0 : (Log.DateLastEntry == DateTime.MaxValue ? long.MaxValue : Log.DateLastEntry.ToFileTimeUtc()));
			dr["StringLastEntry"] = Log.StringLastEntry;
			dt.Rows.Add(dr);
						
			return dt;
		}

		private DataTable Select_errorlist(SQLSelectQuery qi)
		{
			// A site ID of 0 asks for every site that has errors; any other value returns one row
			// for that site.
			int siteID = Convert.ToInt32(qi.paramValues[0]);
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("siteID", typeof(int));
			dt.Columns.Add("errors", typeof(string));

			if (siteID == 0)
			{
				SortedList ht = LastErrorLog.GetErrors();
				foreach(DictionaryEntry de in ht)
				{
					DataRow dr = dt.NewRow();
					// Keys of the sorted error list are turned back into integers for the siteID
					// column.
					dr["siteID"] = int.Parse(de.Key.ToString());
					dr["errors"] = DataHelper.SafeString(de.Value.ToString());
					dt.Rows.Add(dr);
				}
			}
			else
			{
				DataRow dr = dt.NewRow();
				dr["siteID"] = siteID;
				dr["errors"] = LastErrorLog.GetErrors(siteID);
				dt.Rows.Add(dr);
			}
						
			return dt;
		}

		private DataTable Select_recalculate_site_history(SQLSelectQuery qi)
		{
			bool locked = false;
			// Rebuilds a site's history file from the log files on disk; the reply stays OK when
			// the rebuild runs and changes only when the site is not found.
			int siteID = Convert.ToInt32(qi.paramValues[0]);

			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("siteID", typeof(int));
			dt.Columns.Add("status", typeof(string));
			DataRow dr = dt.NewRow();
			dr["siteID"] = siteID;
			dr["status"] = "OK";
			dt.Rows.Add(dr);
			
			SiteSettings ss = null;
			
			try
			{
				lock(ServiceWorker.AllSiteSettingsLocker)
				{
					// No break: if several loaded sites shared this ID, the last one would be
					// used.
					foreach(SiteSettings ass in ServiceWorker.AllSiteSettings)
					{
						if (ass.SiteID == siteID)
							ss = ass;
					}
				}
				
				if (ss != null)
				{
					// Waits up to 4,500,000 ms (75 minutes) for the site's directory lock; on
					// timeout it returns without touching the history.
					if (!Monitor.TryEnter(ServiceWorker.GetDirectoryLocker(ss.FullSmarterLogPath), 4500000))
						return dt;
					locked = true;

					// Deleting SiteConfig.xml first means the SiteHistory loaded next starts with
					// no entries, so each log file below is added exactly once.
					File.Delete(Path.Combine(ss.FullSmarterLogPath, "SiteConfig.xml"));

					SiteHistory sh = new SiteHistory(siteID, ss.FullSmarterLogPath, false);
					sh.Load();
					
					DirectoryInfo di = new DirectoryInfo(ss.LogFilePath);
					foreach(FileInfo fi in di.GetFiles(ss.LogFileWildcard))
					{
						SiteHistoryEntry she = new SiteHistoryEntry();
						she.FileName = fi.Name;
						she.Archived = false;
						she.LastFieldDefinition = "";
						// Characters 2-7 of a log file name are read as YYMMDD: a name whose
						// characters are YY=23, MM=04, DD=09 maps to folder 2023-04 and
						// requests-09.dat under the site's data path. Names shorter than eight
						// characters throw here.
						if (File.Exists(Path.Combine(ss.FullSmarterLogPath, "20" + fi.Name.Substring(2, 2) + "-" + fi.Name.Substring(4, 2), "requests-" + fi.Name.Substring(6, 2) + ".dat")))
						{
							// A log whose day file exists is marked as fully read up to its
							// current length and write time, so it is not reimported; otherwise it
							// restarts from position 0.
							she.LastFilePosition = fi.Length;
							she.LastTimeStamp = fi.LastWriteTime;
						}
						else
						{
							she.LastFilePosition = 0;
							she.LastTimeStamp = DateTime.MinValue;
						}
						she.LinesProcessed = 0;

						sh.Entries.Add(she.FileName, she);
					}

					sh.Save();
				}
				else
				{
					dr["status"] = "ERROR: Site not found on server";
				}
			}
			finally
			{
				// The directory lock is released only if it was taken, even when the rebuild
				// throws.
				if (locked && ss != null)
					Monitor.Exit(ServiceWorker.GetDirectoryLocker(ss.FullSmarterLogPath));
			}

			return dt;
		}

		/// <summary>
		/// Checks every site and rebuilds only those whose SiteConfig.xml exists but cannot be read
		/// against the embedded schema, marking them FIXED; missing files are left alone and
		/// reported OK.
		/// </summary>
		private DataTable Select_recalculate_site_history_all(SQLSelectQuery qi)
		{
			bool locked = false;
	
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("siteID", typeof(int));
			dt.Columns.Add("status", typeof(string));
			
			// The site list stays locked for the whole pass, including each wait of up to 75
			// minutes for a directory lock; a timeout returns the rows gathered so far.
			lock(ServiceWorker.AllSiteSettingsLocker)
			{
				foreach(SiteSettings ass in ServiceWorker.AllSiteSettings)
				{
					DataRow dr = dt.NewRow();
					dr["siteID"] = ass.SiteID;
					dr["status"] = "OK";
					dt.Rows.Add(dr);
					
					try
					{
                        if (!Monitor.TryEnter(ServiceWorker.GetDirectoryLocker(ass.FullSmarterLogPath), 4500000))
							return dt;
						locked = true;
						
						DataSet ds = new DataSet("SiteHistory");
						// Reading the schema first makes ReadXml fail on a file that does not fit
						// it, which is what sends a site into the rebuild branch below.
						ds.ReadXmlSchema(ResourceTextFile.GetResourceStream("SiteConfig.xsd"));
					
						if (File.Exists(Path.Combine(ass.FullSmarterLogPath, "SiteConfig.xml")))
						{
							try
							{
								ds.ReadXml(Path.Combine(ass.FullSmarterLogPath, "SiteConfig.xml"));
								dr["status"] = "OK";
							}
							catch
							{
								File.Delete(Path.Combine(ass.FullSmarterLogPath, "SiteConfig.xml"));

								// Same rebuild as Select_recalculate_site_history: the broken file
								// is deleted and one history entry is written for each log file.
								SiteHistory sh = new SiteHistory(ass.SiteID, ass.FullSmarterLogPath, false);
								sh.Load();
					
								DirectoryInfo di = new DirectoryInfo(ass.LogFilePath);
								foreach(FileInfo fi in di.GetFiles(ass.LogFileWildcard))
								{
									SiteHistoryEntry she = new SiteHistoryEntry();
									she.FileName = fi.Name;
									she.Archived = false;
									she.LastFieldDefinition = "";
									if (File.Exists(Path.Combine(ass.FullSmarterLogPath, "20" + fi.Name.Substring(2, 2) + "-" + fi.Name.Substring(4, 2), "requests-" + fi.Name.Substring(6, 2) + ".dat")))
									{
										she.LastFilePosition = fi.Length;
										she.LastTimeStamp = fi.LastWriteTime;
									}
									else
									{
										she.LastFilePosition = 0;
										she.LastTimeStamp = DateTime.MinValue;
									}
									she.LinesProcessed = 0;

									sh.Entries.Add(she.FileName, she);
								}

								sh.Save();
								dr["status"] = "FIXED";
							}
						}
					}
					finally
					{
						if (locked && ass != null)
							Monitor.Exit(ServiceWorker.GetDirectoryLocker(ass.FullSmarterLogPath));
					}
				}
			}
			return dt;
		}
		/// <summary>
		/// Lists the web sites defined in the local IIS metabase through System.DirectoryServices,
		/// one row per site.
		/// </summary>
		private DataTable Select_get_iis_site_info(SQLSelectQuery qi)
		{
			DataTable dt = new DataTable("results");
			dt.Columns.Add("SiteID");
			dt.Columns.Add("SiteName");
			dt.Columns.Add("DefaultDocs");
			dt.Columns.Add("LogPath");
			dt.Columns.Add("HostHeaders");

			try
			{
				// The first parameter must match ServiceKey case-insensitively unless ServiceKey
				// is empty.
				string recKey = qi.paramValues[0].ToString();
				if (string.Compare(recKey, Settings.ServiceKey, true) != 0 && Settings.ServiceKey.Length > 0)
					throw new Exception("MRS Not Authorized");

				System.DirectoryServices.DirectoryEntry client = new System.DirectoryServices.DirectoryEntry("IIS://localhost/W3SVC");
				System.Collections.IEnumerator en = client.Children.GetEnumerator(); 
				try
				{
				
					while (en.MoveNext())
					{	
						System.DirectoryServices.DirectoryEntry entry = (System.DirectoryServices.DirectoryEntry)en.Current;
						// Only children whose schema class is IIsWebServer are sites; other W3SVC
						// children are skipped.
						if (entry.SchemaClassName == "IIsWebServer")
						{
							string doc = "";
							if (entry.Properties["DefaultDoc"] != null && entry.Properties["DefaultDoc"].Value != null)
								doc = entry.Properties["DefaultDoc"].Value.ToString();

							DataRow dr = dt.NewRow();
							dr["SiteID"] = entry.Name;
							dr["SiteName"] = entry.Properties["ServerComment"].Value;
							// The log path is the site's log directory plus "W3SVC" and the site's
							// number, so site 3 logs under <LogFileDirectory>\W3SVC3.
							dr["LogPath"] = Path.Combine(entry.Properties["LogFileDirectory"].Value.ToString(), "W3SVC" + entry.Name);
							foreach(System.DirectoryServices.DirectoryEntry child in entry.Children)
							{
								// A non-empty default document on the site's ROOT virtual
								// directory overrides the one set on the site itself.
								if (child.Name == "ROOT" && child.SchemaClassName == "IIsWebVirtualDir")
								{
									if (child.Properties["DefaultDoc"] != null && child.Properties["DefaultDoc"].Value != null)
									{
										string s = child.Properties["DefaultDoc"].Value.ToString();
										if (s != null && s.Length > 0)
											doc = s;
									}
								}
							}
							dr["DefaultDocs"] = doc;

							string hostHeaders = "";
							foreach(object o in entry.Properties["ServerBindings"])
							{
								// Bindings have the form ip:port:host; only three-part bindings
								// add their host part, joined with ';', so two bindings with hosts
								// a and b give "a;b". A binding with an empty host part adds an
								// empty entry.
								string[] args = o.ToString().Split(':');
								if (args.Length == 3)
								{
									if (hostHeaders.Length > 0)
										hostHeaders += ";";
									hostHeaders += args[2];
								}
							}
							dr["HostHeaders"] = hostHeaders;
							dt.Rows.Add(dr);
						}
					}
				}
				finally
				{
					// The enumerator is disposed only when it implements IDisposable.
					System.IDisposable disposable = en as System.IDisposable;
					if(disposable != null) 
					{
						disposable.Dispose();
					}
				}
			}
			catch(Exception e)
			{
				// Every failure, including the key check above, is rethrown as an
				// ArgumentException with parameter name CustomError and one of three fixed
				// messages chosen by text in the original message.
				if (e.Message.Contains("0x80005000"))
					throw new ArgumentException("NotIIS6Compatible", "CustomError");
				else if (e.Message.Contains("Access is denied"))
					throw new ArgumentException("Access is denied", "CustomError");
				else
					throw new ArgumentException("UnableToConnectRemoteServer", "CustomError");
			}

			return dt;
		}
		/// <summary>
		/// Lists the subfolders and files of one folder for a remote browser; the first row is
		/// always a ".." entry.
		/// </summary>
		private DataTable Select_get_directory_list_with_files(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("folder", typeof(string));
			dt.Columns.Add("path", typeof(string));
			dt.Columns.Add("isFolder", typeof(bool));

			DataRow dr;


			try
			{
				string recKey = qi.paramValues[0].ToString();
				if (string.Compare(recKey, Settings.ServiceKey, true) != 0 && Settings.ServiceKey.Length > 0)
					throw new Exception("MRS Not Authorized");
                
				// The path comes from the raw parameters and every '?' is turned back into a
				// space, so a path sent as "C:\My?Logs" is read as "C:\My Logs".
				string path = qi.paramValuesRaw[1].ToString();
				path = path.Replace("?", " ");
				DirectoryInfo di = new DirectoryInfo(path);
				
				// At a drive root Parent is null, so the ".." row gets an empty path, which the
				// catch below turns into the drive list on the next request.
				if (di.Parent != null)
				{
					dr = dt.NewRow();
					dt.Rows.Add(dr);
					dr["folder"] = "..";
					dr["path"] = di.Parent.FullName;
					dr["isFolder"] = true;
				}
				else
				{
					dr = dt.NewRow();
					dt.Rows.Add(dr);
					dr["folder"] = "..";
					dr["path"] = "";
					dr["isFolder"] = true;
				}

				foreach(DirectoryInfo dri in di.GetDirectories())
				{
					// A bitwise AND of zero means the flag is not set, so system and hidden
					// folders are left out; files are filtered the same way below.
					if (((int)dri.Attributes & (int)FileAttributes.System) <= 0 && ((int)dri.Attributes & (int)FileAttributes.Hidden) <= 0)
					{
						dr = dt.NewRow();
						dt.Rows.Add(dr);
						dr["folder"] = dri.Name;
						dr["path"] = dri.FullName;
						dr["isFolder"] = true;
					}
				}

				foreach (FileInfo f in di.GetFiles())
				{
					if (((int)f.Attributes & (int)FileAttributes.System) <= 0 && ((int)f.Attributes & (int)FileAttributes.Hidden) <= 0)
					{
						dr = dt.NewRow();
						dt.Rows.Add(dr);
						dr["folder"] = f.Name;
						// For files the path column holds the containing folder, not the file's
						// own path; the file name is in the folder column.
						dr["path"] = di.FullName;
						dr["isFolder"] = false;
					}
				}
			}
			catch(Exception)
			{
				// Only when the path parameter is empty are the rows replaced by the logical
				// drives; otherwise a failure returns whatever rows were added before it.
				if(qi.paramValues[1].ToString() == "")
				{
					dt.Rows.Clear();
					string[] logicalDrives = Directory.GetLogicalDrives();
					foreach(string drive in logicalDrives)
					{
						dr = dt.NewRow();
						dt.Rows.Add(dr);
						dr["folder"] = drive;
						dr["path"] = drive;
						dr["isFolder"] = true;
					}
				}
			}
			return dt;
		}
		/// <summary>
		/// Creates a subfolder under a given path and returns one row for it; any failure returns
		/// an empty table.
		/// </summary>
		private DataTable Select_add_directory(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("folder", typeof(string));
			dt.Columns.Add("path", typeof(string));


			try
			{
				string recKey = qi.paramValues[0].ToString();
				// Here the key must match even when ServiceKey is empty, since there is no Length
				// test.
				if (string.Compare(recKey, Settings.ServiceKey, true) != 0)
					throw new Exception("MRS Not Authorized");

				string path = qi.paramValuesRaw[1].ToString();
				path = path.Replace("?", " ");
				string newDir = qi.paramValuesRaw[2].ToString().Replace("?", " ");
                // CreateDirectory succeeds when the folder already exists, so repeating the
                // request still returns the row.
                System.IO.Directory.CreateDirectory(System.IO.Path.Combine(path, newDir));
                DataRow dr = dt.NewRow();
                dt.Rows.Add(dr);
                dr["folder"] = "[" + newDir + "]";
                dr["path"] = System.IO.Path.Combine(path, newDir);
			}
			catch(Exception)
			{
				dt.Rows.Clear();
			}
			return dt;
		}
		
		/// <summary>
		/// Folder-only variant of the directory browser, with names in square brackets.
		/// </summary>
		private DataTable Select_get_directory_list(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("folder", typeof(string));
			dt.Columns.Add("path", typeof(string));

			DataRow dr;


			try
			{
				string recKey = qi.paramValues[0].ToString();
				if (string.Compare(recKey, Settings.ServiceKey, true) != 0 && Settings.ServiceKey.Length > 0)
					throw new Exception("MRS Not Authorized");

				string path = qi.paramValuesRaw[1].ToString();
				path = path.Replace("?", " ");
				
				DirectoryInfo di = new DirectoryInfo(path);
				
				if (di.Parent != null)
				{
					dr = dt.NewRow();
					dt.Rows.Add(dr);
					dr["folder"] = "[..]";
					dr["path"] = di.Parent.FullName;
				}
				else
				{
					dr = dt.NewRow();
					dt.Rows.Add(dr);
					dr["folder"] = "[..]";
					dr["path"] = "";
				}

				foreach(DirectoryInfo d in di.GetDirectories())
				{
                    if ( ((int)d.Attributes & (int)FileAttributes.System) <= 0 && ((int)d.Attributes & (int)FileAttributes.Hidden) <= 0)
                    {
                            dr = dt.NewRow();
    						dt.Rows.Add(dr);
    						dr["folder"] = "[" + d.Name + "]";
    						dr["path"] = d.FullName;
                    }
				}
			}
			catch(Exception)
			{
				// Any exception replaces the rows with one per logical drive, which is also what
				// an empty path produces.
				dt.Rows.Clear();

				string[] logicalDrives = Directory.GetLogicalDrives();
				foreach(string drive in logicalDrives)
				{
					dr = dt.NewRow();
					dt.Rows.Add(dr);
					dr["folder"] = "[" + drive + "]";
					dr["path"] = drive;
				}
			}
			return dt;
		}

		/// <summary>
		/// Reports for every site whether its SiteConfig.xml reads against the embedded schema:
		/// ERROR if not, OK if it does or the file is missing. Nothing is repaired.
		/// </summary>
		private DataTable Select_check_site_history_all(SQLSelectQuery qi)
		{
			bool locked = false;
	
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("siteID", typeof(int));
			dt.Columns.Add("status", typeof(string));
			
			lock(ServiceWorker.AllSiteSettingsLocker)
			{
				foreach(SiteSettings ass in ServiceWorker.AllSiteSettings)
				{
					DataRow dr = dt.NewRow();
					dr["siteID"] = ass.SiteID;
					dr["status"] = "OK";
					dt.Rows.Add(dr);
					
					try
					{
                        if (!Monitor.TryEnter(ServiceWorker.GetDirectoryLocker(ass.FullSmarterLogPath), 4500000))
							return dt;
						locked = true;
						
						DataSet ds = new DataSet("SiteHistory");
						ds.ReadXmlSchema(ResourceTextFile.GetResourceStream("SiteConfig.xsd"));
					
						if (File.Exists(Path.Combine(ass.FullSmarterLogPath, "SiteConfig.xml")))
						{
							try
							{
								ds.ReadXml(Path.Combine(ass.FullSmarterLogPath, "SiteConfig.xml"));
								dr["status"] = "OK";
							}
							catch
							{
								dr["status"] = "ERROR";
							}
						}
					}
					finally
					{
						if (locked && ass != null)
							Monitor.Exit(ServiceWorker.GetDirectoryLocker(ass.FullSmarterLogPath));
					}
				}
			}
			return dt;
		}
		/// <summary>
		/// Single-site form of the history check; the site ID is taken from the fifth query
		/// parameter, index 4.
		/// </summary>
		private DataTable Select_check_site_history_one(SQLSelectQuery qi)
		{
			bool locked = false;
	
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("siteID", typeof(int));
			dt.Columns.Add("status", typeof(string));
			
			lock(ServiceWorker.AllSiteSettingsLocker)
			{
				foreach(SiteSettings ass in ServiceWorker.AllSiteSettings)
				{
					if (ass.SiteID == Convert.ToInt32(qi.paramValues[4]))
					{
						DataRow dr = dt.NewRow();
						dr["siteID"] = ass.SiteID;
						dr["status"] = "OK";
						dt.Rows.Add(dr);
					
						try
						{
							if (!Monitor.TryEnter(ServiceWorker.GetDirectoryLocker(ass.FullSmarterLogPath), 4500000))
								return dt;
							locked = true;
						
							DataSet ds = new DataSet("SiteHistory");
							ds.ReadXmlSchema(ResourceTextFile.GetResourceStream("SiteConfig.xsd"));
					
							if (File.Exists(Path.Combine(ass.FullSmarterLogPath, "SiteConfig.xml")))
							{
								try
								{
									ds.ReadXml(Path.Combine(ass.FullSmarterLogPath, "SiteConfig.xml"));
									dr["status"] = "OK";
								}
								catch
								{
									dr["status"] = "ERROR";
								}
							}
						}
						finally
						{
							if (locked && ass != null)
								Monitor.Exit(ServiceWorker.GetDirectoryLocker(ass.FullSmarterLogPath));
						}
					}
				}
			}
			return dt;
		}
		/// <summary>
		/// Tries to open every file ending in "dat" in one folder as a zip archive. Files that open
		/// produce no row; a ZipException adds a ZIPError row with the file path, and any other
		/// error adds an Exception row with its text.
		/// </summary>
		private void CheckDirectoryZips(DirectoryInfo di, DataTable dt, SiteSettings ss)
		{
			foreach(FileInfo fi in di.GetFiles("*dat"))
			{
				ZipFile fs = null;
				
				try
				{
					fs = new ZipFile(FileHelper.SafeOpenFile(fi.FullName, FileMode.Open, FileAccess.Read));
				}
				catch(Exception e)
				{
					if (e is ZipException)
					{
						DataRow dr = dt.NewRow();
						dr["siteID"] = ss.SiteID;
						dr["status"] = "ZIPError";
						dr["fullpath"] = fi.FullName;
						dr["text"] = "";
						dt.Rows.Add(dr);
					}
					else
					{
						DataRow dr = dt.NewRow();
						dr["siteID"] = ss.SiteID;
						dr["status"] = "Exception";
						dr["fullpath"] = "";
						dr["text"] = e.ToString();
						dt.Rows.Add(dr);
					}
				}
				finally
				{
					// Errors while closing are ignored so one bad archive does not stop the scan.
					try
					{
						if (fs != null)
							fs.Close();
					}
					catch{}
				}
			}
		}
		private DataTable Select_check_zip_files_all(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("siteID", typeof(int));
			dt.Columns.Add("status", typeof(string));
			dt.Columns.Add("fullpath", typeof(string));
			dt.Columns.Add("text", typeof(string));
			
			// Starts empty so the loop below has something to iterate if the clone is not taken.
			SiteSettings[] ass = new SiteSettings[0];
			
			lock(ServiceWorker.AllSiteSettingsLocker)
			{
				// The array is copied under the lock and scanned outside it, so slow disk work
				// does not block other users of the site list.
				ass = (SiteSettings[])ServiceWorker.AllSiteSettings.Clone();
			}

			foreach(SiteSettings ss in ass)
			{
				try
				{
					DirectoryInfo di = new DirectoryInfo(ss.FullSmarterLogPath);
					CheckDirectoryZips(di, dt, ss);
					// Besides the site's data folder itself, only subfolders named like the
					// YYYY-MM month folders are scanned.
					foreach(DirectoryInfo di2 in di.GetDirectories("????-??"))
					{
						CheckDirectoryZips(di2, dt, ss);
					}
				}
				catch(Exception e)
				{
					DataRow dr = dt.NewRow();
					dr["siteID"] = ss.SiteID;
					dr["status"] = "Exception";
					dr["fullpath"] = "";
					dr["text"] = e.ToString();
					dt.Rows.Add(dr);
				}
			}

			return dt;
		}
		/// <summary>
		/// Same zip scan as Select_check_zip_files_all, limited to the site whose ID is in the
		/// fifth query parameter.
		/// </summary>
		private DataTable Select_check_zip_files_one(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("siteID", typeof(int));
			dt.Columns.Add("status", typeof(string));
			dt.Columns.Add("fullpath", typeof(string));
			dt.Columns.Add("text", typeof(string));
			
			SiteSettings[] ass = new SiteSettings[0];
			
			lock(ServiceWorker.AllSiteSettingsLocker)
			{
				ass = (SiteSettings[])ServiceWorker.AllSiteSettings.Clone();
			}

			foreach(SiteSettings ss in ass)
			{
				if (ss.SiteID == Convert.ToInt32(qi.paramValues[4]))
				{
					try
					{
						DirectoryInfo di = new DirectoryInfo(ss.FullSmarterLogPath);
						CheckDirectoryZips(di, dt, ss);
						foreach(DirectoryInfo di2 in di.GetDirectories("????-??"))
						{
							CheckDirectoryZips(di2, dt, ss);
						}
					}
					catch(Exception e)
					{
						DataRow dr = dt.NewRow();
						dr["siteID"] = ss.SiteID;
						dr["status"] = "Exception";
						dr["fullpath"] = "";
						dr["text"] = e.ToString();
						dt.Rows.Add(dr);
					}
				}
			}
			return dt;
		}

		/// <summary>
		/// Returns at most one row; a site ID of 0 or a site with no entry in
		/// TaskManager.CurrentOperation gives an empty table instead of an error.
		/// </summary>
		DataTable Select_SiteCurrentStatus(SQLSelectQuery qi)
		{
			int siteID = Convert.ToInt32(qi.paramValues[0]);
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("siteID", typeof(int));
			dt.Columns.Add("currentAction", typeof(string));
			dt.Columns.Add("currentActionData", typeof(string));
			dt.Columns.Add("errors", typeof(string));

			if (siteID == 0)
			{
				return dt;
			}
						
			object o = TaskManager.CurrentOperation[siteID];
			if (o == null)
			{
				return dt;
			}
						
			DataRow dr = dt.NewRow();
			dr["siteID"] = siteID;
			dr["currentAction"] = DataHelper.SafeString(TaskManager.CurrentOperation[siteID].ToString());
			dr["currentActionData"] = DataHelper.SafeString(TaskManager.CurrentOperationData[siteID].ToString());
			dr["errors"] = LastErrorLog.GetErrors(siteID);
			dt.Rows.Add(dr);
			return dt;
		}
		private DataTable Select_site_current_action(SQLSelectQuery qi)
		{
			int siteID = Convert.ToInt32(qi.paramValues[0]);
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("siteID", typeof(int));
			dt.Columns.Add("currentAction", typeof(string));
			dt.Columns.Add("currentActionData", typeof(string));
			dt.Columns.Add("errors", typeof(string));

			// A site ID of 0 lists every site currently in TaskManager.CurrentOperation; other IDs
			// are read without a null check, unlike Select_SiteCurrentStatus.
			if (siteID == 0)
			{
				foreach(int key in TaskManager.CurrentOperation.Keys)
				{
					DataRow dr = dt.NewRow();
					dr["siteID"] = key;
					dr["currentAction"] = DataHelper.SafeString(TaskManager.CurrentOperation[key].ToString());
					dr["currentActionData"] = DataHelper.SafeString(TaskManager.CurrentOperationData[key].ToString());
					dr["errors"] = LastErrorLog.GetErrors(key);
					dt.Rows.Add(dr);
				}
			}
			else
			{
				DataRow dr = dt.NewRow();
				dr["siteID"] = siteID;
				dr["currentAction"] = DataHelper.SafeString(TaskManager.CurrentOperation[siteID].ToString());
				dr["currentActionData"] = DataHelper.SafeString(TaskManager.CurrentOperationData[siteID].ToString());
				dr["errors"] = LastErrorLog.GetErrors(siteID);
				dt.Rows.Add(dr);
			}
						
			return dt;
		}

		private DataTable Select_trial_check(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("Trial", typeof(bool));
			dt.Columns.Add("Val", typeof(string));
			DataRow dr = dt.NewRow();
			
			// Trial is true whenever the file exists; if reading it fails, Val stays null rather
			// than empty.
			if (TrialFileExists())
			{
				dr["Trial"] = true;
				try
				{
					StreamReader s = new StreamReader(Path.Combine( Environment.GetFolderPath( Environment.SpecialFolder.System ), "ss.ini" ));
					dr["Val"] = s.ReadLine();
					s.Close();
				}
				catch(Exception)
				{}
			}
			else
			{
				dr["Trial"] = false; 
				dr["Val"] = "";
			}

			dt.Rows.Add(dr);
						
			return dt;
		}

		private DataTable Select_trial_set(SQLSelectQuery qi)
		{			
			DataTable dt = null;
			
			try
			{
				// Failures while writing are ignored, so the reply always says Trial is true.
				CreateTrialFile(qi.paramValues[0].ToString());
			}
			catch{}
			
			dt = new DataTable("results");
			dt.Columns.Add("Trial", typeof(bool));
			DataRow dr = dt.NewRow();
			
			dr["Trial"] = true;

			dt.Rows.Add(dr);
						
			return dt;
		}

		private DataTable Select_verify_path(SQLSelectQuery qi)
		{
			DataTable dt = null;
			DataRow dr;
			
			string path = "";
			string fileType = "";
			try
			{
				// Missing parameters leave empty strings; Directory.Exists("") is false, so the
				// reply is DirExists false with 0 matches.
				path = qi.paramValuesRaw[0].ToString();
				fileType = qi.paramValuesRaw[1].ToString();
			}
			catch{}

			dt = new DataTable("results");
			dt.Columns.Add("DirExists", typeof(bool));
			dt.Columns.Add("FileMatches", typeof(int));
			dr = dt.NewRow();
			dt.Rows.Add(dr);
          	
			dr["DirExists"] = Directory.Exists(path);
			
			if (!Directory.Exists(path))
				dr["FileMatches"] = 0;
			else if (fileType.Length > 0)
				dr["FileMatches"] = Directory.GetFiles(path, fileType).Length;
            else
                dr["FileMatches"] = Directory.GetFiles(path, "*").Length;

			return dt;
		}
		
		/// <summary>
		/// Reads the files in a folder line by line and returns the first log type that
		/// LogFile.DetectType recognises.
		/// </summary>
		private DataTable Select_auto_detect(SQLSelectQuery qi)
		{
			DataTable dt = null;
			DataRow dr;
			
			string path = "";
			string fileType = "";
			try
			{
				path = qi.paramValuesRaw[0].ToString();
				fileType = qi.paramValuesRaw[1].ToString();
			}
			catch{}


			dt = new DataTable("results");
			dt.Columns.Add("CouldDetect", typeof(bool));
			dt.Columns.Add("LogType", typeof(string));
			dr = dt.NewRow();
			dt.Rows.Add(dr);

			// An empty file type means every file in the folder is tried.
			if (fileType.Length == 0)
				fileType = "*";

			FileInfo[] files = new DirectoryInfo(path).GetFiles(fileType);
			foreach(FileInfo f in files)
			{
				StreamReader s = new StreamReader(f.FullName);
				
				string line = null;
				do
				{
					line = s.ReadLine();
					if (line != null)
					{
						// Null characters are replaced with spaces before trimming, so lines from
						// files padded with zeros can still be recognised.
						line = line.Replace('\0', ' ').Trim();

						string type = LogFile.DetectType(line);
						if (type != "")
						{
							dr["CouldDetect"] = true;
							dr["LogType"] = type;
							// Returns on the first line that yields a type, leaving the remaining
							// files unread; if none match, CouldDetect is false.
							return dt;
						}
					}
				} while (line != null);
			}

			dr["CouldDetect"] = false;
			dr["LogType"] = "";

			return dt;
		}
		
		/// <summary>
		/// Same detection as Select_auto_detect, line for line.
		/// </summary>
		private DataTable Select_auto_detect_ftp(SQLSelectQuery qi)
		{
			DataTable dt = null;
			DataRow dr;
			
			string path = "";
			string fileType = "";
			try
			{
				path = qi.paramValuesRaw[0].ToString();
				fileType = qi.paramValuesRaw[1].ToString();
			}
			catch{}


			dt = new DataTable("results");
			dt.Columns.Add("CouldDetect", typeof(bool));
			dt.Columns.Add("LogType", typeof(string));
			dr = dt.NewRow();
			dt.Rows.Add(dr);

			if (fileType.Length == 0)
				fileType = "*";

			FileInfo[] files = new DirectoryInfo(path).GetFiles(fileType);
			foreach(FileInfo f in files)
			{
				StreamReader s = new StreamReader(f.FullName);
				
				string line = null;
				do
				{
					line = s.ReadLine();
					if (line != null)
					{
						line = line.Replace('\0', ' ').Trim();

						string type = LogFile.DetectType(line);
						if (type != "")
						{
							dr["CouldDetect"] = true;
							dr["LogType"] = type;
							return dt;
						}
					}
				} while (line != null);
			}

			dr["CouldDetect"] = false;
			dr["LogType"] = "";

			return dt;
		}

		private DataTable Select_version_info(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("Version", typeof(string));
			dt.Columns.Add("BuildDate", typeof(long));
			
			DataRow dr;
			
			DateTime buildTime = DateTime.MinValue;
			try
			{
				FileInfo fi = new FileInfo(Constants.AssemblyFile);
				buildTime = fi.LastWriteTime;
			}
			catch(Exception) {}

			dr = dt.NewRow();
			// ToString(3) gives major.minor.build, leaving out the revision that Save stores as
			// FileVersion.
			dr["Version"] = Assembly.GetExecutingAssembly().GetName(false).Version.ToString(3);
			// The build date is the assembly file's last-write time, sent as a UTC file time.
			dr["BuildDate"] = buildTime.ToFileTimeUtc();
			dt.Rows.Add(dr);
						

			return dt;
		}

		private DataTable Select_version_update(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("Status", typeof(string));
			
			DataRow dr = dt.NewRow();
			dt.Rows.Add(dr);
			dr["Status"] = "OK";

			// Quotes around the requested version are stripped before parsing; a malformed version
			// throws from the Version constructor.
			string ver = (string)qi.paramValues[0];
			
			if (ver.StartsWith("'") && ver.EndsWith("'"))
				ver = ver.Substring(1, ver.Length - 2);

			Version reqVer = new Version(ver);
			
			Version myVer = Assembly.GetExecutingAssembly().GetName(false).Version;

			// Equal versions do nothing; any other value, newer or older, starts an update.
			if (reqVer == myVer)
				return dt;

			// The query is kept in a field because the update thread's entry point takes no
			// arguments.
			qiVersionUpdate = qi;
			Thread t = new Thread(new ThreadStart(DoVersionUpdate));
			t.Name = "Version_Update_Thread";
			// A foreground thread keeps the process alive until the download finishes.
			t.IsBackground = false;
			t.Start();

			return dt;
		}
        
        /// <summary>
        /// Downloads a URL to a local path, replacing any existing file there.
        /// </summary>
        void DownloadFile(string source, string dest)
        {
            System.Net.WebClient client = new System.Net.WebClient();

            if (System.IO.File.Exists(dest))
            {
                System.IO.FileAttributes fa = System.IO.File.GetAttributes(dest);
                //if read-only, make it no longer read-only
                if ((fa & System.IO.FileAttributes.ReadOnly) == System.IO.FileAttributes.ReadOnly)
                {
                    // XOR with a flag already known to be set clears it, so a read-only target can
                    // be deleted.
                    fa ^= System.IO.FileAttributes.ReadOnly;
                    System.IO.File.SetAttributes(dest, fa);
                }
                //delete it
                System.IO.File.Delete(dest);
            }

            client.DownloadFile(source, dest);
        }
		
		void DoVersionUpdate()
		{			
			// The second parameter is the caller's web service URL; the update base is built by
			// replacing everything from "/services" on (matched case-insensitively) with
			// "/Updates/<version>/".
			string baseDir = qiVersionUpdate.paramValues.Count > 1 ? (string)qiVersionUpdate.paramValues[1] : "";

			int indx = baseDir.ToLower().IndexOf("/services");
			if (indx == -1)
			{
				Log.Trace("Cannot update!  Host web service URL does not contain /services", 99, "Error");
				return;
			}
			
			baseDir = baseDir.Substring(0, indx) + "/Updates/" + qiVersionUpdate.paramValues[0] + "/";
			
			try
			{
                // Updater.exe must download for the update to go on; its .pdb is optional and
                // failures fetching it are ignored.
                DownloadFile(baseDir + "Updater.exe", Path.Combine(Constants.AssemblyDirectory, "Updater.exe")); 
                try 
                {
                    DownloadFile(baseDir + "Updater.pdb", Path.Combine(Constants.AssemblyDirectory, "Updater.pdb")); 
                }
                catch(Exception) {}
				
				ArrayList al = new ArrayList();
				
				System.Net.WebClient wc = new System.Net.WebClient();
				// Manifest.txt lists one relative file name per line; each is downloaded into the
				// Temp folder.
				Stream dataStream = wc.OpenRead(baseDir + "Manifest.txt");
				StreamReader reader = new StreamReader(dataStream);
				string line;
				do 
				{
					line = reader.ReadLine();
					if (line != null)
					{
						al.Add(line);
					}
				} while (line != null);
				
				reader.Close();
				dataStream.Close();
				
				string baseDestPath = Path.Combine(Constants.AssemblyDirectory, "Temp") + Path.DirectorySeparatorChar;
				// The Temp folder is deleted and recreated so files from an earlier update do not
				// remain.
				if (Directory.Exists(baseDestPath))
					Directory.Delete(baseDestPath, true);
				Directory.CreateDirectory(baseDestPath);

				foreach(string downloadFile in al)
				{
					string destFile = Path.GetFullPath(Path.Combine(baseDestPath, downloadFile));
					// The resolved target must start with the Temp path including its trailing
					// separator; an entry like "..\x.dll" resolves outside it and aborts the whole
					// update before anything else is downloaded.
					if (!destFile.StartsWith(baseDestPath, StringComparison.Ordinal))
						throw new Exception("Manifest file " + downloadFile + " is outside " + baseDestPath);
					DownloadFile(baseDir + downloadFile, destFile);
				}
				
				ProcessStartInfo psi = new ProcessStartInfo();
				psi.CreateNoWindow = true;
				psi.UseShellExecute = false;
				psi.WorkingDirectory = Constants.AssemblyDirectory;
				// Updater.exe is started from the assembly folder with fixed arguments; no window
				// is created and the process is not waited for.
				psi.FileName = "Updater.exe";
				psi.Arguments = "/U /File SSSvc.exe /Service SSCollect";
		        
				Process p = new Process();
				p.StartInfo = psi;
				p.Start();
				
				Log.Trace("Starting Updater:", 99);
			}
			catch(Exception e)
			{
				Log.Trace(e);
			}
		}

		/// <summary>
		/// Reports the first and last day for which a site has request files, as file times using
		/// the 0 and long.MaxValue conventions.
		/// </summary>
		DataTable Select_valid_dates(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			DateTime valStart = DateTime.MinValue;
			DateTime valStop = DateTime.MaxValue;

			string siteID = (string)qi.paramValues[0];

			SiteSettings ss = null;
			lock(ServiceWorker.AllSiteSettingsLocker)
			{
				foreach(SiteSettings ss2 in ServiceWorker.AllSiteSettings)
				{
					if (ss2.SiteID.ToString() == siteID)
					{
						ss = ss2;
						break;
					}
				}
			}

			// While a site is reprocessing, moving or reimporting, the full range is returned
			// instead of scanning its folders.
			if (ss.CurrentAction == "reprocessing" || ss.CurrentAction == "reprocessing2" || ss.CurrentAction == "moving" || ss.CurrentAction == "reimporting")
			{
				valStart = DateTime.MinValue;
				valStop = DateTime.MaxValue;
			}
			else
			{
				try
				{
					string path = ss.FullSmarterLogPath;
					
					DirectoryInfo di1 = new DirectoryInfo(path);
					DirectoryInfo[] ymdirs = di1.GetDirectories("????-??");
					foreach (DirectoryInfo ymdi in ymdirs)
					{
						FileInfo[] fis = ymdi.GetFiles("requests-??.*");
						foreach(FileInfo fi in fis)
						{
							// The year and month come from the YYYY-MM folder name and the day
							// from characters 9-10 of a requests-DD file name, so requests-07.dat
							// in folder 2021-05 gives day 7 of that month.
							DateTime m = new DateTime(int.Parse(ymdi.Name.Substring(0, 4)), int.Parse(ymdi.Name.Substring(5, 2)), int.Parse(fi.Name.Substring(9, 2)));
							// MinValue and MaxValue double as "not set yet", so the first file
							// found sets both bounds.
							if  (m < valStart || valStart == DateTime.MinValue)
							{
								valStart = m;
							}
							// The stop bound is moved to the last millisecond of the day, so a
							// range whose latest file is requests-17 includes all of day 17.
							m = new DateTime(m.Year, m.Month, m.Day, 23, 59, 59, 999);
							if (m > valStop || valStop == DateTime.MaxValue)
							{
								valStop = m;
							}
						}
					}
				}
				catch (Exception ex)
				{
					// Any parse or disk error falls back to the full range rather than failing the
					// query.
					Log.Trace(ex);
					valStart = DateTime.MinValue;
					valStop = DateTime.MaxValue;
				}
			}

			dt = new DataTable("results");
			dt.Columns.Add("SiteID", typeof(int));
			dt.Columns.Add("DateStart", typeof(long));
			dt.Columns.Add("DateStop", typeof(long));
			
			DataRow dr = dt.NewRow();
			dr["SiteID"] = siteID;
			dr["DateStart"] = valStart == DateTime.MinValue ? 0 : (valStart == DateTime.MaxValue ? long.MaxValue : valStart.ToFileTimeUtc());
			dr["DateStop"] = valStop == DateTime.MinValue ? 0 : (valStop == DateTime.MaxValue ? long.MaxValue : valStop.ToFileTimeUtc());
			dt.Rows.Add(dr);

			return dt;
		}

		DataTable Select_remote_log(SQLSelectQuery qi)
		{
			DataTable dt = null;
			DataRow dr;
			string searchDate = (string)qi.paramValues[0];
            string searchString = (string)qi.paramValues[1];
            string searchType = (string)qi.paramValuesRaw[2];

			dt = new DataTable("results");
			dt.Columns.Add("data");
			dr = dt.NewRow();

            DateTime searchDateTime = DateTime.MinValue;
            // An unparseable date becomes MinValue, which SearchLog treats as no date filter.
            if (!DateTime.TryParse(searchDate, out searchDateTime))
                searchDateTime = DateTime.MinValue;
            
			dr["data"] = SearchLog(searchType, searchDateTime, searchString);
			dt.Rows.Add(dr);

			return dt;
		}

        /// <summary>
        /// Searches "&lt;type&gt;.log" in the assembly folder; the literal string "filenotfound" is
        /// returned when it does not exist.
        /// </summary>
        private string SearchLog(string type, DateTime searchDate, string searchString)
        {
            string directory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string fileName = string.Format("{0}.log", type);
            string logFileFullPath = Path.Combine(directory, fileName);
            StringBuilder sb = new StringBuilder();
            string SearchString = searchString.ToLowerInvariant();
            if (!File.Exists(logFileFullPath))
                return "filenotfound";
            // Without a date every line is returned and the search string is not applied; with
            // one, only matching lines from that date's block are kept.
            bool dateSpecified = searchDate != DateTime.MinValue;
            bool dateFound = false;
            using (StreamReader reader = new StreamReader(logFileFullPath))
            {
                string line = reader.ReadLine();
                while (line != null)
                {
                    bool containsLine = false;
                    if (dateSpecified)
                    {
                        DateTime lineDate = GetLogLineDate(line);
                        if (lineDate != DateTime.MinValue)  // new log line - we use the date in the log to determine if the log file has been modified
                        {
                            if (lineDate.Date == searchDate.Date) //found specified date
                                dateFound = true;
                            else if (dateFound) //if date was found and this date no longer matches, then date range is at end so exit
                                break;
                        }
                        // Lines that carry no date of their own follow the state of the last dated
                        // line, so continuation lines of a matching entry are still tested.
                        containsLine = dateFound;
                        if (containsLine)
                            containsLine = line.ToLowerInvariant().Contains(SearchString);
                    }
                    else
                        containsLine = true;
                    if (containsLine)
                        sb.AppendLine(line);
                    line = reader.ReadLine();
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Gets the date from a log line
        /// </summary>
        /// <param name="logLine">Log line to read date from</param>
        /// <returns>DateTime of the log line.  Will be DateTime.MinValue if the date cannot be determined</returns>
        private DateTime GetLogLineDate(string logLine)
        {
            // Parsing is best effort: any exception or unparsable text returns MinValue, which
            // SearchLog treats as a line without a date.
            DateTime date = DateTime.MinValue;
            try
            {
                //remove prefixed thread information
                string trimmedLine = logLine.Trim();
                // Only lines starting with ':' are read; the text is cut at the first ']'.
                if (trimmedLine.StartsWith(":"))
                {
                    int start = trimmedLine.IndexOf(']');
                    if (start > 0)
                        trimmedLine = trimmedLine.Substring(0, start);                    

                    string[] dateParts = trimmedLine.Split(' ');
                    int len = dateParts.Length;
                    if (len >= 4)
                    {
                        // The last three space-separated words before ']' form the date text, so
                        // ": a b c d] msg" gives "b c d"; fewer than four words means no date.
                        string strDate = string.Format("{0} {1} {2}", dateParts[len - 3], dateParts[len - 2], dateParts[len - 1]);
                        if (!DateTime.TryParse(strDate, out date))
                            date = DateTime.MinValue;
                    }
                }
            }
            catch { }
            return date;
        }

		DataTable Select_config_server(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("ServerID", typeof(string));
			dt.Columns.Add("DefaultSessionTimeout", typeof(string));
			dt.Columns.Add("DefaultMaxSessionsTrackedPerSite", typeof(string));
			dt.Columns.Add("LogReaderTimeSlice", typeof(string));
			dt.Columns.Add("LogReaderThreads", typeof(string));
			dt.Columns.Add("WorkerThreadPriority", typeof(string));
			dt.Columns.Add("Priority", typeof(string));
			dt.Columns.Add("WorkerRowsBeforeSleep", typeof(string));
			dt.Columns.Add("WorkerSleepTime", typeof(string));
			dt.Columns.Add("DebugLevel", typeof(string));
			dt.Columns.Add("CompressionLevel", typeof(string));
			dt.Columns.Add("SleepMinutesBetweenImportLoops", typeof(string));
			dt.Columns.Add("ProcessingTimeMin", typeof(string));
			dt.Columns.Add("ProcessingTimeMax", typeof(string));

			// Rereads the file into the static Settings first if it changed on disk; ServerID is
			// never filled.
			AssertLoaded();

			DataRow dr = dt.NewRow();
			dr["DefaultSessionTimeout"] = DefaultSessionTimeout;
			dr["DefaultMaxSessionsTrackedPerSite"] = DefaultMaxSessionsTrackedPerSite;
			dr["LogReaderTimeSlice"] = LogReaderTimeSlice;
			dr["LogReaderThreads"] = LogReaderThreads;
			dr["WorkerThreadPriority"] = WorkerThreadPriority;
			dr["Priority"] = Priority;
			dr["WorkerRowsBeforeSleep"] = WorkerRowsBeforeSleep;
			dr["WorkerSleepTime"] = WorkerSleepTime;
			dr["DebugLevel"] = DebugLevel;
			dr["CompressionLevel"] = CompressionLevel;
			dr["SleepMinutesBetweenImportLoops"] = SleepMinutesBetweenImportLoops;
			// Times go out in the invariant "t" form, HH:mm, the same form Save writes and update
			// queries can send back.
			dr["ProcessingTimeMin"] = ProcessingTimeMin.ToString("t", CultureInfo.InvariantCulture);
			dr["ProcessingTimeMax"] = ProcessingTimeMax.ToString("t", CultureInfo.InvariantCulture);
			
			dt.Rows.Add(dr);
						
			return dt;
		}

		/// <summary>
		/// Running exports keyed by GUID ticket; the check, abort and delete queries look them up
		/// by that ticket, and none of them removes an entry.
		/// </summary>
		public static Hashtable ExportsRunning = System.Collections.Hashtable.Synchronized(new Hashtable());

		/// <summary>
		/// Hands the version update query from Select_version_update to the update thread.
		/// </summary>
		SQLSelectQuery qiVersionUpdate;

		DataTable Select_export_log(SQLSelectQuery qi)
		{
			string siteID = (string)qi.paramValues[0];
			string startTime = (string)qi.paramValues[1];
			string endTime = (string)qi.paramValues[2];
			string appSpecificOption = "";
			if (qi.paramValues.Count >= 4)	
				appSpecificOption = (string)qi.paramValues[3];
			// A new GUID per export serves as the ticket the client uses in later check, abort and
			// delete queries.
			string key = Guid.NewGuid().ToString();

			LogExportThread let = new LogExportThread();
			// The export is started before the ticket is stored and returned; the fourth parameter
			// is optional and defaults to an empty string.
			let.BeginExport(int.Parse(siteID), DateTimeHelper.FromString(startTime), DateTimeHelper.FromString(endTime), appSpecificOption);
			ExportsRunning[key] = let;

			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("Ticket", typeof(string));

			DataRow dr = dt.NewRow();
			dr["Ticket"] = key;
			dt.Rows.Add(dr);
						
			return dt;
		}

		DataTable Select_export_log_check(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			string ticket = (string)qi.paramValues[0];
			
			// Tickets may arrive wrapped in single quotes, which are stripped before the lookup.
			if (ticket.StartsWith("'") && ticket.EndsWith("'"))
				ticket = ticket.Substring(1, ticket.Length - 2);

			dt = new DataTable("results");
			dt.Columns.Add("Done", typeof(bool));
			dt.Columns.Add("Status", typeof(string));
			dt.Columns.Add("Site", typeof(string));
			dt.Columns.Add("File", typeof(string));

			if (ExportsRunning.ContainsKey(ticket))
			{
				LogExportThread let = (LogExportThread)ExportsRunning[ticket];
				
				DataRow dr = dt.NewRow();
				dr["Done"] = let.IsDone();
				dr["Status"] = let.CheckStatus();
				dr["Site"] = "";
				dr["File"] = let.ZipFilename;
				dt.Rows.Add(dr);
			}
			else
			{
				// An unknown ticket reports Done so the client stops polling and shows the error.
				DataRow dr = dt.NewRow();
				dr["Done"] = true;
				dr["Status"] = "ERROR: Ticket not found.  Please try export again.";
				dr["Site"] = "";
				dr["File"] = "";
				dt.Rows.Add(dr);
			}

			return dt;
		}

		DataTable Select_export_log_abort(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			string ticket = (string)qi.paramValues[0];
			
			if (ticket.StartsWith("'") && ticket.EndsWith("'"))
				ticket = ticket.Substring(1, ticket.Length - 2);

			dt = new DataTable("results");
			dt.Columns.Add("Status", typeof(string));

			DataRow dr = dt.NewRow();
			dr["Status"] = "OK";
			dt.Rows.Add(dr);

			// The reply is OK whether or not the ticket exists.
			if (ExportsRunning.ContainsKey(ticket))
			{
				LogExportThread let = (LogExportThread)ExportsRunning[ticket];
				let.Abort();
			}

			return dt;
		}

		DataTable Select_export_log_delete(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			string ticket = (string)qi.paramValues[0];
			
			if (ticket.StartsWith("'") && ticket.EndsWith("'"))
				ticket = ticket.Substring(1, ticket.Length - 2);

			dt = new DataTable("results");
			dt.Columns.Add("Status", typeof(string));

			DataRow dr = dt.NewRow();
			dr["Status"] = "OK";
			dt.Rows.Add(dr);

			if (ExportsRunning.ContainsKey(ticket))
			{
				LogExportThread let = (LogExportThread)ExportsRunning[ticket];

				if (!let.IsDone())
					let.Abort();

				// The file is deleted only when the path ends in ".zip"; delete errors are ignored
				// and the reply stays OK.
				if (let.ZipPath.Length > 0 && let.ZipPath.ToLower().EndsWith(".zip"))
				{
					try
					{
						File.Delete(let.ZipPath);
					}
					catch{}
				}
			}

			return dt;
		}

		DataTable Select_restart_server(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			dt = new DataTable("results");
			dt.Columns.Add("Status", typeof(string));

			DataRow dr = dt.NewRow();
			dr["Status"] = "OK";
			dt.Rows.Add(dr);

			// The reply row is built before the restart is requested.
			ServiceWorker.BeginRestart();

			return dt;
		}

		DataTable Select_move_source_check(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			string siteID = (string)qi.paramValues[0];
			
			try
			{
				SiteSettings ssGood = null;
				lock(ServiceWorker.AllSiteSettingsLocker)
				{
					foreach(SiteSettings ss in ServiceWorker.AllSiteSettings)
					{
						if (ss.SiteID.ToString() == siteID)
						{
							ssGood = ss;
							break;
						}
					}
				}

				// The required size is the size of the site's whole data folder.
				if (ssGood != null)
				{
					string path = ssGood.FullSmarterLogPath;

					dt = new DataTable("results");
					dt.Columns.Add("Status", typeof(string));
					dt.Columns.Add("SizeRequired", typeof(long));

					DataRow dr = dt.NewRow();
					dr["Status"] = "OK";
					dr["SizeRequired"] = FileHelper.GetDirectorySize(path);
					dt.Rows.Add(dr);
				}
			}
			catch(Exception ex)
			{
				Log.Trace(ex);
			}

			// A missing site and any error during sizing both give the same error row with a size
			// of 0.
			if (dt == null)
			{
				dt = new DataTable("results");
				dt.Columns.Add("Status", typeof(string));
				dt.Columns.Add("SizeRequired", typeof(long));

				DataRow dr = dt.NewRow();
				dr["Status"] = "ERROR: Site not found on source server";
				dr["SizeRequired"] = 0;
				dt.Rows.Add(dr);
			}

			return dt;
		}

		DataTable Select_move_destination_check(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			string path = (string)qi.paramValuesRaw[0];
			ulong freeSpace = ulong.Parse((string)qi.paramValues[1]);
			ulong freeSpaceHere = 0;
			
			try
			{
				// The drive is taken from the first character of the path, so "D:\Stats" checks
				// drive D; a failure leaves 0, which skips the space test below.
				freeSpaceHere = FileHelper.GetDiskFreeSpace(path.Substring(0, 1));
			}
			catch(Exception ex)
			{
				Log.Trace(ex);
			}
			
			dt = new DataTable("results");
			dt.Columns.Add("Status", typeof(string));
			
			DataRow dr = dt.NewRow();
			// For example, 500 bytes needed with 400 free is an error; with 0 free reported the
			// space test is skipped.
			if (freeSpaceHere != 0 && freeSpaceHere < freeSpace)
			{
				dr["Status"] = "ERROR: Not enough free space on destination drive";
			}
			else
			{
				DirectoryInfo diHere = new DirectoryInfo(path);
				if (diHere.Exists)
				{
					// An existing destination is accepted only when it holds no files and no
					// folders.
					if ((diHere.GetFiles("*").Length > 0 || diHere.GetDirectories("*").Length > 0))
					{
						dr["Status"] = "ERROR: Destination path already exists and has files";
					}
					else
					{ 
						dr["Status"] = "OK";
					}
				}
				else
				{
					dr["Status"] = "OK";
				}
			}
			dt.Rows.Add(dr);

			return dt;
		}

		DataTable Select_move_begin_moving(SQLSelectQuery qi)
		{
			DataTable dt = null;
			
			int siteID = int.Parse((string)qi.paramValues[0]);
			string destIP = (string)qi.paramValues[1];
			
			try
			{
				// Marks the site as moving, records the destination and stops its processing while
				// the list is locked; the reply is OK even when no site matches or an error was
				// logged.
				lock(ServiceWorker.AllSiteSettingsLocker)
				{
					foreach(SiteSettings ss in ServiceWorker.AllSiteSettings)
					{
						if (ss.SiteID == siteID)
						{
							ss.Status = StatusType.Moving;
							ss.MoveDestIP = destIP;

							ServiceWorker.tasks.StopProcessingSite(siteID);
							break;
						}
					}
				}
			}
			catch(Exception ex)
			{
				Log.Trace(ex);
			}

			dt = new DataTable("results");
			dt.Columns.Add("Status", typeof(string));
			
			DataRow dr = dt.NewRow();
			dr["Status"] = "OK";
			dt.Rows.Add(dr);

			return dt;
		}

		DataTable Select_server_memory_usage(SQLSelectQuery qi)
		{
			DataTable dt = null;
			DataRow dr;
			string recKey = "";
            
			try
			{
				recKey = (string)qi.paramValues[0];
			}
			catch{}

			dt = new DataTable("results");
			dt.Columns.Add("High", typeof(float));
			dt.Columns.Add("Low", typeof(float));
			dt.Columns.Add("Current", typeof(float));
			dt.Columns.Add("HighSiteID", typeof(int));
			dt.Columns.Add("HighSiteName", typeof(string));
			dt.Columns.Add("RunningQueries", typeof(int));
			// The ValidMRS column exists only when the caller sent a key.
			if (recKey.Length > 0)
				dt.Columns.Add("ValidMRS", typeof(bool));
			dt.Columns.Add("GatherPaused", typeof(bool));

			AssertLoaded();

			dr = dt.NewRow();
			// The first six values are set by position and rely on the column order above.
			dr[0] = TaskManager.MemoryUsageHigh;
			dr[1] = TaskManager.MemoryUsageLow;
			dr[2] = TaskManager.MemoryUsageCurrent;
			dr[3] = TaskManager.MemoryHighSiteID;
			dr[4] = TaskManager.MemoryHighSiteName;
			dr[5] = TaskManager.HighRunningQueries;
			if (recKey.Length > 0)
				dr["ValidMRS"] = (string.Compare(recKey, ServiceKey, true) == 0 || ServiceKey == "");
			dr["GatherPaused"] = (Settings.GatherPaused == -1);
			dt.Rows.Add(dr);
						
			return dt;
		}

		/// <summary>
		/// Returns "" when the column is missing or holds DBNull, so settings files without newer
		/// columns still load.
		/// </summary>
		private string CleanRowItem(DataTable table, DataRow row, string columnName)
		{
			if (table.Columns.IndexOf(columnName) != -1 && !row.IsNull(columnName) && row[columnName] != null)
				return row[columnName].ToString();
			return "";
		}

		/// <summary>
		/// The default is used only for a missing, null or empty value; non-numeric text throws
		/// from int.Parse and ends the Load, which the constructor logs.
		/// </summary>
		private int CleanRowItemInt(DataTable table, DataRow row, string columnName, int defaultVal)
		{
			if (table.Columns.IndexOf(columnName) != -1 && !row.IsNull(columnName) && row[columnName] != null && row[columnName].ToString().Length > 0)
				return int.Parse(row[columnName].ToString());
			return defaultVal;
		}
        
        /// <summary>
        /// Created during type initialization; its constructor loads the file, so the first access
        /// to any static member of this class reads the settings.
        /// </summary>
        public static ServerSettings Settings = new ServerSettings();

		/// <summary>
		/// Populates the settings from the file on disk.
		/// </summary>
		public void Load()
		{
			bool save = false;

			lock(Locker)
			{
				// Returns early only when the file exists and its last-write time equals the one
				// recorded by the last Load.
				if (File.Exists(MainFileName) && LastFileChangeDate == System.IO.File.GetLastWriteTime(MainFileName)) //no settings file or no change
					return;

				DataSet ds = new DataSet("ServerSettings");
				// The schema comes from an embedded resource, so the Server table and its columns
				// exist even when there is no file yet.
				ds.ReadXmlSchema(ResourceTextFile.GetResourceStream("ServerSettings.xsd"));

				if (File.Exists(MainFileName))
					ds.ReadXml(MainFileName, XmlReadMode.ReadSchema);

				DataTable dt = ds.Tables["Server"];

				if (dt.Rows.Count > 0)
				{
					DataRow dr = dt.Rows[0];
					
					ServiceKey = CleanRowItem(dt, dr, "ServiceKey");

					// A file written by a different assembly version is marked for rewriting,
					// which records the current version.
					if (CleanRowItem(dt, dr, "FileVersion") != Assembly.GetExecutingAssembly().GetName(false).Version.ToString(4))
						save = true;

					DefaultSessionTimeout = CleanRowItemInt(dt, dr, "DefaultSessionTimeout", DEFAULT_SESSION_TIMEOUT);
					DefaultMaxSessionsTrackedPerSite = CleanRowItemInt(dt, dr, "DefaultMaxSessionsTrackedPerSite", 1000);
					LogReaderTimeSlice = CleanRowItemInt(dt, dr, "LogReaderTimeSlice", 5);
					LogReaderThreads = CleanRowItemInt(dt, dr, "LogReaderThreads", 1);

					try
					{
						string priority = CleanRowItem(dt, dr, "WorkerThreadPriority");
						WorkerThreadPriority = (ThreadPriority)System.Enum.Parse(typeof(ThreadPriority), priority, true);
					}
					catch(Exception)
					{
						Log.Trace("Invalid WorkerThreadPrioritySetting in config file.  Using default.");
						WorkerThreadPriority = ThreadPriority.BelowNormal;
					}

					try
					{
						string priority = CleanRowItem(dt, dr, "Priority");
						Priority = (ProcessPriorityClass)System.Enum.Parse(typeof(ProcessPriorityClass), priority, true);
					}
					catch(Exception)
					{
						Log.Trace("Invalid Priority in config file.  Using default.");
						Priority = System.Diagnostics.ProcessPriorityClass.Normal;
					}
					
					WorkerRowsBeforeSleep = CleanRowItemInt(dt, dr, "WorkerRowsBeforeSleep", 100);
					WorkerSleepTime = CleanRowItemInt(dt, dr, "WorkerSleepTime", 1);
					DebugLevel = CleanRowItemInt(dt, dr, "DebugLevel", 1);
					ErrorEmail = CleanRowItem(dt, dr, "ErrorEmail");
					ErrorSMTP = CleanRowItem(dt, dr, "ErrorSMTP");
					GatherPaused = CleanRowItemInt(dt, dr, "GatherPaused", 0);
					CompressionLevel = CleanRowItemInt(dt, dr, "CompressionLevel", 5);
					SleepMinutesBetweenImportLoops = CleanRowItemInt(dt, dr, "SleepMinutesBetweenImportLoops", 15);
					string tm = CleanRowItem(dt, dr, "ProcessingTimeMin");
					if (tm == null || tm == "")
						ProcessingTimeMin = new DateTime(2000, 1, 1, 0, 0, 0, 0);
					else
					{
						try
						{
							ProcessingTimeMin = DateTime.Parse(tm, CultureInfo.InvariantCulture);
							// Only the time of day is kept, moved onto the fixed reference day, so
							// the stored date part never affects comparisons.
							ProcessingTimeMin = new DateTime(2000, 1, 1, ProcessingTimeMin.Hour, ProcessingTimeMin.Minute, ProcessingTimeMin.Second, ProcessingTimeMin.Millisecond);
						}
						catch
						{
							ProcessingTimeMin = new DateTime(2000, 1, 1, 0, 0, 0, 0);
						}
					}
					tm = CleanRowItem(dt, dr, "ProcessingTimeMax");
					if (tm == null || tm == "")
						ProcessingTimeMax = new DateTime(2000, 1, 1, 23, 59, 59, 999);
					else
					{
						try
						{
							ProcessingTimeMax = DateTime.Parse(tm, CultureInfo.InvariantCulture);
							ProcessingTimeMax = new DateTime(2000, 1, 1, ProcessingTimeMax.Hour, ProcessingTimeMax.Minute, ProcessingTimeMax.Second, ProcessingTimeMax.Millisecond);
						}
						catch
						{
							ProcessingTimeMax = new DateTime(2000, 1, 1, 23, 59, 59, 999);
						}
					}
				}
				else
				{
					// An empty Server table means the field values are written out as a new file.
					save = true;
				}
				ds.Dispose();
            
				IsLoaded = true;
				if (File.Exists(MainFileName))
					LastFileChangeDate = System.IO.File.GetLastWriteTime(MainFileName);
				else
					LastFileChangeDate = DateTime.Now;
			}

			// Save runs outside the lock; Save takes it again itself. The new write time makes the
			// next Load reread the file once.
			if (!File.Exists(MainFileName) || save)
                Save();
           }
       
        
		/// <summary>
		/// Saves the settings to the file on disk.
		/// </summary>
		public void Save()
		{
			// Load must have completed once; otherwise the field defaults could overwrite a file
			// that was never read.
			if (!IsLoaded)
				throw new Exception("Settings must be loaded before they can be saved.");

			lock(Locker)
			{
				DataSet ds = new DataSet("ServerSettings");
				ds.ReadXmlSchema(ResourceTextFile.GetResourceStream("ServerSettings.xsd"));

				// The existing file is read first so columns not set below keep their stored
				// values.
				if (File.Exists(MainFileName))
					ds.ReadXml(MainFileName);

				DataRow dr;

				// Only the first Server row is used; one is created if the table is empty.
				if (ds.Tables["Server"].Rows.Count == 0)
				{
					dr = ds.Tables["Server"].NewRow();
					ds.Tables["Server"].Rows.Add(dr);
				}
				else
					dr = ds.Tables["Server"].Rows[0];

				dr["DefaultSessionTimeout"] = DefaultSessionTimeout;
				dr["DefaultMaxSessionsTrackedPerSite"] = DefaultMaxSessionsTrackedPerSite;
				dr["LogReaderTimeSlice"] = LogReaderTimeSlice;
				dr["LogReaderThreads"] = LogReaderThreads;
				dr["WorkerThreadPriority"] = WorkerThreadPriority.ToString();
				dr["Priority"] = Priority.ToString();
				dr["WorkerRowsBeforeSleep"] = WorkerRowsBeforeSleep;
				dr["WorkerSleepTime"] = WorkerSleepTime;
				dr["DebugLevel"] = DebugLevel;
				dr["ServiceKey"] = ServiceKey;
				dr["FileVersion"] = Assembly.GetExecutingAssembly().GetName(false).Version.ToString(4);
				dr["ErrorEmail"] = ErrorEmail;
				dr["ErrorSMTP"] = ErrorSMTP;
				dr["GatherPaused"] = GatherPaused;
				dr["CompressionLevel"] = CompressionLevel;
				dr["SleepMinutesBetweenImportLoops"] = SleepMinutesBetweenImportLoops;
				// The "t" form keeps hours and minutes only, so seconds and milliseconds are lost
				// on save.
				dr["ProcessingTimeMin"] = ProcessingTimeMin.ToString("t", CultureInfo.InvariantCulture);
				dr["ProcessingTimeMax"] = ProcessingTimeMax.ToString("t", CultureInfo.InvariantCulture);

				ds.AcceptChanges();
				ds.WriteXml(MainFileName);
				ds.Dispose();
			}
		}

		/// <summary>
		/// Clear errors that have been sent.  Each unique error is only sent once per session
		/// </summary>
		public void ClearErrorsSent()
		{
			// Locks the same SyncRoot as SendErrorEmail so clearing cannot interleave with a
			// check-and-add.
			lock(MailsSent.SyncRoot)
			{
				MailsSent.Clear();
			}
		}
		/// <summary>
		/// Sends an error email if the uniquekey has not yet been sent.
		/// </summary>
		/// <param name="Subject">Error email subject</param>
		/// <param name="Message">Error email message</param>
		/// <param name="uniquekey">A unique key for this error</param>
		public void SendErrorEmail(string Subject, string Message, string uniquekey)
		{
			bool sendit = false;
			lock(MailsSent.SyncRoot)
			{
				// The key is recorded before sending and under the lock, so two threads with the
				// same key send once; a send that fails or is skipped still counts as sent.
				if (!MailsSent.Contains(uniquekey))
				{
					sendit = true;
					MailsSent.Add(uniquekey);
				}
			}
			if (sendit)
				SendErrorEmail(Subject, Message);
		}
        
		/// <summary>
		/// Sends an error email
		/// </summary>
		/// <param name="Subject">Error email subject</param>
		/// <param name="Message">Error email message</param>
		public void SendErrorEmail(string Subject, string Message)
		{
			// Both figures default to 0, and any failure reading the working set or the processor
			// counter leaves that figure at 0 in the message.
			int wset = 0;
			float procTime = 0;
			try
			{
				wset = (int)System.Diagnostics.Process.GetCurrentProcess().WorkingSet64;
			}
			catch{}
			try
			{
				PerformanceCounter perfCounter = new PerformanceCounter();
				perfCounter.CategoryName = "Processor";
				perfCounter.CounterName = "% Processor Time";
				perfCounter.InstanceName = "_Total";
				procTime = perfCounter.NextValue();
			}
			catch{}

			try
			{
				// Mail is sent only when both the address and the SMTP server are set; the same
				// address is used as sender and recipient, and send errors are logged.
				if (ErrorEmail.Length > 0 && ErrorSMTP.Length > 0)
					EvbeDex.Common.MAIL.QuickMail.Send(ErrorSMTP
						, ErrorEmail
						, ErrorEmail
						, Subject
						, "RalveLia Notification\r\nServer: " + Constants.MachineName + "\r\n" + DateTime.Now.ToString() + " \r\n\r\n" + Message + " \r\n\r\nMEMORY USED: " + string.Format("{0:N0}", wset) + " \r\nPROCESSOR TIME: " + procTime , 180);
			}
			catch(Exception e)
			{
				Log.Trace(e);
			}
		}
	}
}
