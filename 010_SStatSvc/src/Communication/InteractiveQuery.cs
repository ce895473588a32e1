/*
 * Answers ad-hoc report queries by rescanning each day's session files and raw hit logs instead of
 * reading stored totals. ExecuteQuery matches the lower-cased from clause of the parsed select to
 * one of ten private builders. All but the orphan-session summary take a page from the fifth query
 * parameter and walk every day from dateStart to dateEnd inclusive. They resolve IDs through the
 * shared lookup after setting its Day, and tally matches in Hashtables keyed by text or ID. Each
 * builder returns a DataTable named "results" whose rows follow the Hashtable's enumeration order.
 */
using System;
using System.Collections;
using System.Data;
using System.Diagnostics;
using System.Runtime.Remoting;
using System.Text;
using System.IO;
using System.Runtime.CompilerServices;
using System.ServiceProcess;
using System.Web;
using System.Security.Cryptography;
using EvbeDex.Common;
using SStatSvc.Stats;
using SStatSvc.Config;
using SStatSvc.SQL;
using SStatSvc.Utility;
using SStatSvc.LogFiles.Listener.Systems;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;

namespace SStatSvc.Communication
{
	/// <summary>
	/// Report provider whose TableNames advertise the virtual tables it can answer; each table is
	/// computed on demand from files rather than read from a database.
	/// </summary>
	public class InteractiveQuery : SStatSvc.Stats.StatsItemBase
	{
		/// <summary>
		/// Replaced with a new LookupSupport at the start of every builder and used for the rest of
		/// that call; its Day is moved forward inside each day loop so that IDs resolve against
		/// that day's lookup data.
		/// </summary>
		private LookupSupport lookup;

		public InteractiveQuery()
		{
			// These lower-case names must match the case labels in ExecuteQuery one for one; a new
			// report needs an entry in both places.
			TableNames = new string[] { "ftopentrypagesbypage", "ftopqueriesbypage", "ftopfullqueriesbypage", "ftopexitpagesbypage", "ftopreferrersbypage", "ftopdirectreferrersbypage", "ftopipbandwidthbypage", "freturnvisitsbeforehitbyip", "forphansessions", "ftopreferrersfor404pages" };
		}


		/// <summary>
		/// ExecuteQuery is called by the routine that reads the requests from the HTML generation pages that need information not returned by the View Factory.
		/// </summary>
		public override DataTable ExecuteQuery(SQLSelectQuery qi, SiteSettings details, DateTime dateStart, DateTime dateEnd, int topCount, QueryTask task)
		{
			Log.TraceBC("InteractiveQuery.ExecuteQuery(" + qi.QueryText + ")", -99, "", 0);
			// Lower-casing makes the table name match case-insensitively; a name with no case
			// label falls through to the null return below.
			switch(qi.fromClause.ToLower())
			{
				case "ftopentrypagesbypage":
					return fTopEntryPagesByPage(qi, details, dateStart, dateEnd, topCount, task);
				case "ftopqueriesbypage":
					return fTopQueriesByPage(qi, details, dateStart, dateEnd, topCount, task);
				case "ftopfullqueriesbypage":
					return fTopFullQueriesByPage(qi, details, dateStart, dateEnd, topCount, task);
				case "ftopexitpagesbypage":
					return fTopExitPagesByPage(qi, details, dateStart, dateEnd, topCount, task);
				case "ftopreferrersbypage":
					return fTopReferrersByPage(qi, details, dateStart, dateEnd, topCount, task);
				case "ftopdirectreferrersbypage":
					return fTopDirectReferrersByPage(qi, details, dateStart, dateEnd, topCount, task);
				case "freturnvisitsbeforehitbyip":
					return fReturnVisitsBeforeHitByIP(qi, details, dateStart, dateEnd, topCount, task);
				case "ftopipbandwidthbypage":
					return fTopIPBandwidthByPage(qi, details, dateStart, dateEnd, topCount, task);
				case "forphansessions":
					return fOrphanSessions(qi, details, dateStart, dateEnd, topCount, task);
				case "ftopreferrersfor404pages":
					return fTopReferrersFor404Pages(qi, details, dateStart, dateEnd, topCount, task);
			}
			return null;
		}


		/// <summary>
		/// Counts individual query-string items seen on requests to the chosen page, one per
		/// occurrence. For example, if a session requests the page once with items A and B, and
		/// once with A only, the result is A:2 and B:1.
		/// </summary>
		private DataTable fTopQueriesByPage(SQLSelectQuery qi, SiteSettings details, DateTime dateStart, DateTime dateEnd, int topCount, QueryTask task)
		{
			Log.TraceBC("InteractiveQuery.fTopQueriesByPage", -99, "", 0);
			DateTime currentDay;
			Hashtable tHash = new Hashtable();
			QueryReturnItem item;
			DataTable returnTable;
			DataRow row;
			string URIStemText = "";
			lookup = new LookupSupport(details);
			SessionFileReader fileReader = new SessionFileReader(details);
			// The page arrives as a string in the fifth parameter, possibly SQL-quoted;
			// "'/index.htm'" becomes "/index.htm". Quotes are removed only when both ends carry
			// one.
			URIStemText = (string)qi.paramValues[4];
			if(URIStemText.StartsWith("'") && URIStemText.EndsWith("'"))
			{
				URIStemText = URIStemText.Substring(1, URIStemText.Length - 2);
			}

			for (currentDay = dateStart; currentDay <= dateEnd; currentDay = currentDay.AddDays(1))
			{
				lookup.Day = currentDay;

				// GetIndexNoAdd looks the page up without inserting it and returns -1 when the
				// page is unknown for this day, so that day is skipped without loading its
				// sessions.
				int URIStemID = lookup.URIStems.GetIndexNoAdd(URIStemText);
				if(URIStemID != -1)
				{
					// Load the session report
					try
					{
						// A load failure is traced and does not stop the remaining days.
						fileReader.Load(currentDay, details, lookup);
					}
					catch(Exception ex)
					{
						Log.Trace(ex);
					}

					foreach(SessionItemRecord session in fileReader.GetAllSessions())
					{
						for(int i = 0; i < session.URIStemPath.Count; i++)
						{
							// URIStemPath and URIStemQueryItems are parallel by index, so the
							// query items at position i belong to the i-th request in the path.
							if((int)session.URIStemPath[i] == URIStemID)
							{
								foreach(int qID in (int[])session.URIStemQueryItems[i])
								{
									string myQuery = lookup.QueryStringItems.GetValue(qID);
									// Items whose text is empty are not counted.
									if(myQuery.Length > 0)
									{
										item = (QueryReturnItem)tHash[myQuery];
										if(item == null)
										{
											item = new QueryReturnItem();
											tHash[myQuery] = item;
										}
										// PageViews here counts item occurrences, even though the
										// output column is labelled Visits.
										item.PageViews++;
									}
								}
							}
						}
					}
				}
			}

			returnTable = new DataTable("results");
			returnTable.Columns.Add("QueryItem", typeof(System.String));
			returnTable.Columns.Add("Visits", typeof(System.Int64));

			foreach(string key in tHash.Keys)
			{
				item = (QueryReturnItem)tHash[key];
				row = returnTable.NewRow();
				row[0] = key;
				row[1] = item.PageViews;
				returnTable.Rows.Add(row);
			}

			return returnTable;
		}


		/// <summary>
		/// Counts whole query strings on requests to the chosen page. The items of each request are
		/// sorted before being joined, so the same parameters in any order form one key. For
		/// example, items "b=2" and "a=1" become "a=1&amp;b=2".
		/// </summary>
		private DataTable fTopFullQueriesByPage(SQLSelectQuery qi, SiteSettings details, DateTime dateStart, DateTime dateEnd, int topCount, QueryTask task)
		{
			Log.TraceBC("InteractiveQuery.fTopFullQueriesByPage", -99, "", 0);
			DateTime currentDay;
			Hashtable tHash = new Hashtable();
			QueryReturnItem item;
			DataTable returnTable;
			DataRow row;
			string URIStemText = "";
			SessionFileReader fileReader;
			ArrayList items = new ArrayList(20);
			StringBuilder sb = new StringBuilder(200);
			lookup = new LookupSupport(details);
			fileReader = new SessionFileReader(details);
			URIStemText = (string)qi.paramValues[4];
			if(URIStemText.StartsWith("'") && URIStemText.EndsWith("'"))
			{
				URIStemText = URIStemText.Substring(1, URIStemText.Length - 2);
			}

			for (currentDay = dateStart; currentDay <= dateEnd; currentDay = currentDay.AddDays(1))
			{
				lookup.Day = currentDay;

				int URIStemID = lookup.URIStems.GetIndexNoAdd(URIStemText);
				if(URIStemID != -1)
				{
					// Load the session report
					try
					{
						fileReader.Load(currentDay, details, lookup);
					}
					catch(Exception ex)
					{
						Log.Trace(ex);
					}

					foreach(SessionItemRecord session in fileReader.GetAllSessions())
					{
						for(int i = 0; i < session.URIStemPath.Count; i++)
						{
							if((int)session.URIStemPath[i] == URIStemID)
							{
								// The list and builder are reused for every matching request, so
								// they must be emptied here or earlier items would leak into this
								// key.
								items.Clear();
								sb.Length = 0;
								foreach(int qID in (int[])session.URIStemQueryItems[i])
								{
									string myQuery = lookup.QueryStringItems.GetValue(qID);
									items.Add(myQuery);
								}
								items.Sort();
								foreach(string s in items)
								{
									if(sb.Length > 0)
									{
										sb.Append('&');
									}
									sb.Append(s);
								}
								string sSorted = sb.ToString();
								// A request with no query items joins to an empty string and is
								// not counted.
								if(sSorted.Length > 0)
								{
									item = (QueryReturnItem)tHash[sSorted];
									if(item == null)
									{
										item = new QueryReturnItem();
										tHash[sSorted] = item;
									}
									item.PageViews++;
								}
							}
						}
					}
				}
			}

			returnTable = new DataTable("results");
			returnTable.Columns.Add("QueryItem", typeof(System.String));
			returnTable.Columns.Add("Visits", typeof(System.Int64));

			foreach(string key in tHash.Keys)
			{
				item = (QueryReturnItem)tHash[key];
				row = returnTable.NewRow();
				row[0] = key;
				row[1] = item.PageViews;
				returnTable.Rows.Add(row);
			}

			return returnTable;
		}


		/// <summary>
		/// For every session that requests the chosen page at least once, counts the session's
		/// entry page. The entry page is the first stem in its path that Hit.IsPageView accepts.
		/// The tally is by entry page.
		/// </summary>
		private DataTable fTopEntryPagesByPage(SQLSelectQuery qi, SiteSettings details, DateTime dateStart, DateTime dateEnd, int topCount, QueryTask task)
		{
			DateTime currentDay;
			Hashtable tHash = new Hashtable();
			QueryReturnItem item;
			DataTable returnTable;
			DataRow row;
			string URIStemText = "";
			lookup = new LookupSupport(details);
			SessionFileReader fileReader = new SessionFileReader(details);
			URIStemText = (string)qi.paramValues[4];
			if(URIStemText.StartsWith("'") && URIStemText.EndsWith("'"))
			{
				URIStemText = URIStemText.Substring(1, URIStemText.Length - 2);
			}

			for (currentDay = dateStart; currentDay <= dateEnd; currentDay = currentDay.AddDays(1))
			{
				lookup.Day = currentDay;

				int URIStemID = lookup.URIStems.GetIndexNoAdd(URIStemText);
				if(URIStemID != -1)
				{
					// Load the session report
					try
					{
						fileReader.Load(currentDay, details, lookup);
					}
					catch(Exception ex)
					{
						Log.Trace(ex);
					}

					foreach(SessionItemRecord session in fileReader.GetAllSessions())
					{
						bool bMatchesPageView = false;
						// The break means a session that hits the page several times is still
						// counted only once.
						foreach(int stemID in session.URIStemPath)
						{
							if(stemID == URIStemID)
							{
								bMatchesPageView = true;
								break;
							}
						}
						if(bMatchesPageView)
						{
							string entryPage = "";
							// Walks the path from the start and keeps only the first stem that is
							// a page view, so stems that IsPageView rejects never become the entry
							// page.
							foreach(int stemID in session.URIStemPath)
							{
								string pathText = lookup.URIStems.GetValue(stemID);
								if(Hit.IsPageView(pathText, details))
								{
									entryPage = pathText;
									break;
								}
							}
						
							// Sessions in which no stem passes IsPageView contribute nothing.
							if(entryPage != "")
							{
								item = (QueryReturnItem)tHash[entryPage];
								if(item == null)
								{
									item = new QueryReturnItem();
									tHash[entryPage] = item;
								}
								item.PageViews++;
							}
						}
					}
				}
			}

			returnTable = new DataTable("results");
			returnTable.Columns.Add("URIStemText", typeof(System.String));
			returnTable.Columns.Add("Visits", typeof(System.Int64));

			foreach(string key in tHash.Keys)
			{
				item = (QueryReturnItem)tHash[key];
				row = returnTable.NewRow();
				row[0] = key;
				row[1] = item.PageViews;
				returnTable.Rows.Add(row);
			}

			return returnTable;
		}


		/// <summary>
		/// Works in two passes over the range. The first pass reads the raw hit logs and sums
		/// BytesReceived plus BytesSent of hits to the page per SessionID. The second pass reads
		/// the session files and, for every session found in the first pass, adds that page figure
		/// and the session's total Bandwidth to its client IP. The totals are reported in kilobytes
		/// through BytesToKBytes.
		/// </summary>
		private DataTable fTopIPBandwidthByPage(SQLSelectQuery qi, SiteSettings details, DateTime dateStart, DateTime dateEnd, int topCount, QueryTask task)
		{
			DateTime currentDay;
			DataTable returnTable;
			DataRow row;
			string URIStemText = "";
			lookup = new LookupSupport(details);
			SessionFileReader fileReader = new SessionFileReader(details);
			URIStemText = (string)qi.paramValues[4];
			if(URIStemText.StartsWith("'") && URIStemText.EndsWith("'"))
			{
				URIStemText = URIStemText.Substring(1, URIStemText.Length - 2);
			}
			Hashtable sessionHash = new Hashtable();
			Hashtable pageBandwidth = new Hashtable();
			Hashtable totalBandwidth = new Hashtable();

			SmarterLogFile myLogFile;
			// One log-file object serves every day; it is opened and closed per day inside the
			// loop.
			myLogFile = new SmarterLogFile(details, lookup, details.FullSmarterLogPath);

			int URIID; 
			object o;
			for(currentDay = dateStart; currentDay <= dateEnd; currentDay = currentDay.AddDays(1))
			{
				lookup.Day = currentDay;
				URIID = lookup.URIStems.GetIndexNoAdd(URIStemText);
				if(URIID != -1)
				{
					Hit entry;

					try
					{
						// Any exception while opening or reading a day's log lands in the empty
						// catch below, and that day's remaining hits are silently skipped.
						myLogFile.Open(currentDay, FileAccess.Read);
						do
						{
							entry = myLogFile.ReadSmarterLogEntry();
							if((entry != null) && (entry.URIStemID == URIID))
							{					
								// Sums are kept as boxed doubles. Two hits on the page in one
								// session, with 500+1500 and 200+300 bytes, leave 2500 under that
								// SessionID.
								o = sessionHash[entry.SessionID];
								if(o == null)
								{
									o = (double)0;
								}
								o = (double)(entry.BytesReceived + entry.BytesSent + (double)o);
								sessionHash[entry.SessionID] = o;
							}
						}
						while(entry != null);
						myLogFile.Close();
					}
					catch{}
				}
			}

			// This pass covers every day of the range, not only the days on which the page was
			// known, and joins sessions to the first pass by SessionID alone.
			for(currentDay = dateStart; currentDay <= dateEnd; currentDay = currentDay.AddDays(1))
			{
				lookup.Day = currentDay;

				// Load the session report
				try
				{
					fileReader.Load(currentDay, details, lookup);
				}
				catch(Exception ex)
				{
					Log.Trace(ex);
				}

				foreach(SessionItemRecord session in fileReader.GetAllSessions())
				{
					if(sessionHash.ContainsKey(session.SessionID))
					{
						// Total bandwidth per IP sums the Bandwidth of every matched session,
						// including bytes spent on other pages.
						o = totalBandwidth[session.ClientIPID];
						if(o == null)
						{
							o = (double)0;
						}
						o = (double)(session.Bandwidth + (double)o);
						totalBandwidth[session.ClientIPID] = o;

						o = pageBandwidth[session.ClientIPID];
						if(o == null)
						{
							o = (double)0;
						}
						// Adds the bytes this session spent on the chosen page to its IP's page
						// total.
						o = (double)((double)sessionHash[session.SessionID] + (double)o);
						pageBandwidth[session.ClientIPID] = o;
					}
				}
			}

			returnTable = new DataTable("results");
			returnTable.Columns.Add("IP", typeof(System.String));
			returnTable.Columns.Add("Bandwidth", typeof(System.Double));
			returnTable.Columns.Add("TotalBandwidth", typeof(System.Double));

			foreach(DictionaryEntry h in pageBandwidth)
			{
				row = returnTable.NewRow();
				// The unbox to long requires ClientIPID to have been stored as a boxed long.
				row[0] = lookup.ClientIPs.GetValue((long)h.Key);
				o = pageBandwidth[h.Key];
				if(o == null)
				{
					row[1] = 0;
				}
				else
				{
					row[1] = EvbeDex.Common.MathFunctions.BytesToKBytes((double)o);
				}

				o = totalBandwidth[h.Key];
				if(o == null)
				{
					row[2] = 0;
				}
				else
				{
					row[2] = EvbeDex.Common.MathFunctions.BytesToKBytes((double)o);
				}

				// TotalBandwidth is raised to at least the page figure. If the page shows 12.0 and
				// the total 10.0, both columns show 12.0.
				if((double)row[2] < (double)row[1])
				{
					row[2] = row[1];
				}

				// IPs whose page bandwidth converts to zero or less are left out of the result.
				if((double)row[1] > 0)
				{
					returnTable.Rows.Add(row);
				}
			}

			sessionHash.Clear();
			pageBandwidth.Clear();
			totalBandwidth.Clear();

			return returnTable;
		}



		/// <summary>
		/// Produces diagnostic counts over every session record in the range, without using the
		/// page parameter. It returns eight fixed Category/Count rows.
		/// </summary>
		private DataTable fOrphanSessions(SQLSelectQuery qi, SiteSettings details, DateTime dateStart, DateTime dateEnd, int topCount, QueryTask task)
		{
			lookup = new LookupSupport(details);
			DateTime currentDay;
			DataTable returnTable;
			DataRow row;
			SessionFileReader fileReader = new SessionFileReader(details);
			SmarterLogFile myLogFile = new SmarterLogFile(details, lookup, details.FullSmarterLogPath);
			Hashtable emptyHash = new Hashtable();
			Hashtable uniqueHash = new Hashtable();
			Hashtable multiDayHash = new Hashtable();
			int sessions = 0;
			int duplicateSessions = 0;
			int valid = 0;
			int startedBeforeRange = 0;
			int stoppedAfterRange = 0;
			int noPageViews = 0;

			// Create a special lookup that allow direct ID usage instead of name->id
			LookupFile_String_ByID stemIDLookups = LookupSupport.GetURIStemLookup_ByID(details);

			for(currentDay = dateStart; currentDay <= dateEnd; currentDay = currentDay.AddDays(1))
			{
				lookup.Day = currentDay;
				// The by-ID lookup must follow the same day as lookup so that EntryPage resolves
				// this day's stem IDs.
				stemIDLookups.Day = currentDay;

				// Load the session report
				try
				{
					fileReader.Load(currentDay, details, lookup);
				}
				catch(Exception ex)
				{
					Log.Trace(ex);
				}

				foreach(SessionItemRecord session in fileReader.GetAllSessions())
				{
					bool bValid = true;
					sessions++;

					// Counted for every record, whether or not the record turns out valid.
					if(session.EntryPage(stemIDLookups, details).Length == 0)
					{
						noPageViews++;
					}
					
					// Starting before the range makes a session invalid, but ending after it is
					// only counted. Because of the else, a session that does both is counted only
					// as started-before.
					if(session.SessionBegin.Date < dateStart.Date)
					{
						bValid = false;
						startedBeforeRange++;
					}
					else if(session.SessionEnd.Date > dateEnd.Date)
					{
						stoppedAfterRange++;
					}

					// A SessionID seen again anywhere in the range counts as a duplicate and makes
					// that record invalid; the first record for the ID keeps its own status.
					if(uniqueHash.ContainsKey(session.SessionID))
					{
						duplicateSessions++;
						bValid = false;
					}
					uniqueHash[session.SessionID] = 1;

					// Keyed by SessionID, so sessions over midnight counts distinct IDs rather
					// than records.
					if(session.SessionBegin.Date != session.SessionEnd.Date)
					{
						multiDayHash[session.SessionID] = 1;
					}

					// An ID enters emptyHash when any of its records has an empty path, and it
					// stays there even if a later record has stems. Only a non-empty record whose
					// ID was never empty can add to valid. For example, ID 7 empty on one day and
					// non-empty on the next counts as empty and duplicate, never valid.
					if(session.URIStemPath.Count == 0)
					{
						emptyHash[session.SessionID] = 0;
					}
					else if(emptyHash.ContainsKey(session.SessionID))
					{
						emptyHash[session.SessionID] = session.URIStemPath.Count;
					}
					else
					{
						if(bValid)
						{
							valid++;
						}
					}
				}
			}

			// Rows are added in a fixed order that the caller can read by position.
			returnTable = new DataTable("results");
			returnTable.Columns.Add("Category", typeof(System.String));
			returnTable.Columns.Add("Count", typeof(System.Int32));

			row = returnTable.NewRow();
			row[0] = "Sessions";
			row[1] = sessions;
			returnTable.Rows.Add(row);

			row = returnTable.NewRow();
			row[0] = "Valid Sessions";
			row[1] = valid;
			returnTable.Rows.Add(row);

			row = returnTable.NewRow();
			row[0] = "Sessions that started before range";
			row[1] = startedBeforeRange;
			returnTable.Rows.Add(row);

			row = returnTable.NewRow();
			row[0] = "Sessions that ended after range";
			row[1] = stoppedAfterRange;
			returnTable.Rows.Add(row);

			row = returnTable.NewRow();
			row[0] = "Empty sessions";
			row[1] = emptyHash.Count;
			returnTable.Rows.Add(row);

			row = returnTable.NewRow();
			row[0] = "Duplicate sessions";
			row[1] = duplicateSessions;
			returnTable.Rows.Add(row);

			row = returnTable.NewRow();
			row[0] = "Sessions over midnight";
			row[1] = multiDayHash.Count;
			returnTable.Rows.Add(row);

			row = returnTable.NewRow();
			row[0] = "Sessions with no views";
			row[1] = noPageViews;
			returnTable.Rows.Add(row);

			return returnTable;
		}


		/// <summary>
		/// For each day, finds the sessions that request the chosen page and then reads that day's
		/// hit log for their hits. Each session gets the referrer of its first page-view hit, or,
		/// if it has none, the referrer of its first hit. Sessions are then counted per referrer.
		/// </summary>
		private DataTable fTopReferrersByPage(SQLSelectQuery qi, SiteSettings details, DateTime dateStart, DateTime dateEnd, int topCount, QueryTask task)
		{
			DateTime currentDay;
			Hashtable tHash = new Hashtable();
			QueryReturnItem item;
			DataTable returnTable;
			DataRow row;
			string URIStemText = "";
			lookup = new LookupSupport(details);
			SessionFileReader fileReader = new SessionFileReader(details);
			URIStemText = (string)qi.paramValues[4];
			if(URIStemText.StartsWith("'") && URIStemText.EndsWith("'"))
			{
				URIStemText = URIStemText.Substring(1, URIStemText.Length - 2);
			}
			
			SmarterLogFile myLogFile = new SmarterLogFile(details, lookup, details.FullSmarterLogPath);

			for (currentDay = dateStart; currentDay <= dateEnd; currentDay = currentDay.AddDays(1))
			{
				lookup.Day = currentDay;

				// Rebuilt every day, so a session is matched only within the day whose file lists
				// it.
				Hashtable sessionHash = new Hashtable();
				int URIStemID = lookup.URIStems.GetIndexNoAdd(URIStemText);
				if(URIStemID != -1)
				{
					// Load the session report
					try
					{
						fileReader.Load(currentDay, details, lookup);
					}
					catch(Exception ex)
					{
						Log.Trace(ex);
					}

					sessionHash.Clear();
					foreach(SessionItemRecord session in fileReader.GetAllSessions())
					{
						foreach(int stemID in session.URIStemPath)
						{
							if(stemID == URIStemID)
							{
								// Add, unlike the indexer, requires SessionIDs to be unique within
								// one day's sessions; a repeat throws.
								sessionHash.Add(session.SessionID, 1);
								break;
							}
						}
					}

					Hashtable sessionEntryPage = new Hashtable(sessionHash.Count);
					Hashtable sessionReferrers = new Hashtable(sessionHash.Count);

					if(sessionHash.Count > 0)
					{
						// Unlike the other log scans, this open and read are not wrapped in
						// try/catch, so their exceptions reach the caller.
						myLogFile.Open(currentDay, FileAccess.Read);
						Hit entry;
						do
						{
							entry = myLogFile.ReadSmarterLogEntry();
							if((entry != null) && sessionHash.ContainsKey(entry.SessionID))
							{
								string stemPath = lookup.URIStems.GetValue(entry.URIStemID);
								// The first hit of each session sets a fallback referrer, which is
								// used when no page-view hit follows.
								if(!sessionReferrers.ContainsKey(entry.SessionID))
								{
									sessionReferrers[entry.SessionID] = lookup.Referrers.GetValue(entry.ReferrerID);
								}

								// Once a session has a page-view request, its referrer becomes the
								// entry referrer. This is the referrer of that page-view request
								// itself.
								if((!sessionEntryPage.ContainsKey(entry.SessionID)) && (Hit.IsPageView(stemPath, details)))
								{
									sessionEntryPage[entry.SessionID] = lookup.Referrers.GetValue(entry.ReferrerID);
								}
							}
						}
						while(entry != null);

						myLogFile.Close();
					}

					// A session with referrers X on its first hit and Y on its first page-view hit
					// counts under Y. A session with no page-view hit counts under X, and an empty
					// result becomes "No Referrer".
					foreach(DictionaryEntry d in sessionReferrers)
					{
						string sReferrer = d.Value.ToString();
						object o = sessionEntryPage[d.Key];
						if(o != null)
						{
							sReferrer = o.ToString();
						}
						if(sReferrer.Length == 0)
						{
							sReferrer = "No Referrer";
						}
						item = (QueryReturnItem)tHash[sReferrer];
						if(item == null)
						{
							item = new QueryReturnItem();
							tHash[sReferrer] = item;
						}
						// One count per session per day, not per hit.
						item.PageViews++;
					}
				}
			}

			returnTable = new DataTable("results");
			returnTable.Columns.Add("Referrer", typeof(System.String));
			returnTable.Columns.Add("Visits", typeof(System.Int64));

			foreach(string key in tHash.Keys)
			{
				item = (QueryReturnItem)tHash[key];
				row = returnTable.NewRow();
				row[0] = key;
				row[1] = item.PageViews;
				returnTable.Rows.Add(row);
			}

			return returnTable;
		}


		/// <summary>
		/// Counts every hit to the chosen page under that hit's own referrer, reading only the raw
		/// hit logs. When a task is supplied, it also reports progress through it.
		/// </summary>
		private DataTable fTopDirectReferrersByPage(SQLSelectQuery qi, SiteSettings details, DateTime dateStart, DateTime dateEnd, int topCount, QueryTask task)
		{
			DateTime currentDay;
			Hashtable tHash = new Hashtable();
			QueryReturnItem item;
			DataTable returnTable;
			DataRow row;
			string URIStemText = "";
			lookup = new LookupSupport(details);
			SessionFileReader fileReader = new SessionFileReader(details);
			URIStemText = (string)qi.paramValues[4];
			if(URIStemText.StartsWith("'") && URIStemText.EndsWith("'"))
			{
				URIStemText = URIStemText.Substring(1, URIStemText.Length - 2);
			}
			SmarterLogFile myLogFile = new SmarterLogFile(details, lookup, details.FullSmarterLogPath);
			Hit entry;

			currentDay = dateStart;
			while(currentDay <= dateEnd)
			{
				lookup.Day = currentDay;
				// The task is optional; null skips every progress update.
				if(task != null)
				{
					task.currentAction = "Analyzing " + currentDay.ToShortDateString();
				}

				int URIStemID = lookup.URIStems.GetIndexNoAdd(URIStemText);
				if(URIStemID != -1)
				{
					try
					{
						myLogFile.Open(currentDay, FileAccess.Read);
						do
						{
							entry = myLogFile.ReadSmarterLogEntry();
							if((entry != null) && (entry.URIStemID == URIStemID))
							{
								string sReferrer = lookup.Referrers.GetValue(entry.ReferrerID);
								// A null or empty referrer is grouped under "No Referrer".
								if((sReferrer == null) || (sReferrer == ""))
								{
									sReferrer = "No Referrer";
								}
								item = (QueryReturnItem)tHash[sReferrer];
								if(item == null)
								{
									item = new QueryReturnItem();
									tHash[sReferrer] = item;
								}
								item.PageViews++;
							}
						}
						while(entry != null);
						myLogFile.Close();
					}
					catch{}
				}
				currentDay = currentDay.AddDays(1);
				if(task != null)
				{
					// Percent equals the days completed times 100, divided by the days in the
					// range. For a four-day range, after the first day it gives 1*100/4 = 25, and
					// after the last it gives 100.
					task.percentComplete = (int)((currentDay.Subtract(dateStart).TotalDays * 100) / (dateEnd.Subtract(dateStart).TotalDays + 1));
				}
			}

			returnTable = new DataTable("results");
			returnTable.Columns.Add("Referrer", typeof(System.String));
			returnTable.Columns.Add("Visits", typeof(System.Int64));

			foreach(string key in tHash.Keys)
			{
				item = (QueryReturnItem)tHash[key];
				row = returnTable.NewRow();
				row[0] = key;
				row[1] = item.PageViews;
				returnTable.Rows.Add(row);
			}

			return returnTable;
		}


		/// <summary>
		/// Same tally as the direct-referrer report, restricted to hits on the chosen page that
		/// returned status 404.
		/// </summary>
		private DataTable fTopReferrersFor404Pages(SQLSelectQuery qi, SiteSettings details, DateTime dateStart, DateTime dateEnd, int topCount, QueryTask task)
		{
			DateTime currentDay;
			Hashtable tHash = new Hashtable();
			QueryReturnItem item;
			DataTable returnTable;
			DataRow row;
			string URIStemText = "";
			lookup = new LookupSupport(details);
			SessionFileReader fileReader = new SessionFileReader(details);
			URIStemText = (string)qi.paramValues[4];
			if(URIStemText.StartsWith("'") && URIStemText.EndsWith("'"))
			{
				URIStemText = URIStemText.Substring(1, URIStemText.Length - 2);
			}
			SmarterLogFile myLogFile = new SmarterLogFile(details, lookup, details.FullSmarterLogPath);

			for (currentDay = dateStart; currentDay <= dateEnd; currentDay = currentDay.AddDays(1))
			{
				lookup.Day = currentDay;

				int URIStemID = lookup.URIStems.GetIndexNoAdd(URIStemText);
				if(URIStemID != -1)
				{
					try
					{
						myLogFile.Open(currentDay, FileAccess.Read);
						Hit entry;
						do
						{
							entry = myLogFile.ReadSmarterLogEntry();
							// All three tests must hold: a hit was read, it is for the page, and
							// its ProtocolStatus is 404.
							if((entry != null) && entry.URIStemID == URIStemID && entry.ProtocolStatus == 404)
							{
								string sReferrer = lookup.Referrers.GetValue(entry.ReferrerID);
								if((sReferrer == null) || (sReferrer == ""))
								{
									sReferrer = "No Referrer";
								}
								item = (QueryReturnItem)tHash[sReferrer];
								if(item == null)
								{
									item = new QueryReturnItem();
									tHash[sReferrer] = item;
								}
								item.PageViews++;
							}
						}
						while(entry != null);
						myLogFile.Close();
					}
					catch{}
				}
			}

			returnTable = new DataTable("results");
			returnTable.Columns.Add("Referrer", typeof(System.String));
			returnTable.Columns.Add("Visits", typeof(System.Int64));

			foreach(string key in tHash.Keys)
			{
				item = (QueryReturnItem)tHash[key];
				row = returnTable.NewRow();
				row[0] = key;
				row[1] = item.PageViews;
				returnTable.Rows.Add(row);
			}

			return returnTable;
		}



		/// <summary>
		/// For every session that requests the chosen page, counts the session's exit page. The
		/// exit page is the last stem in its path that Hit.IsPageView accepts.
		/// </summary>
		private DataTable fTopExitPagesByPage(SQLSelectQuery qi, SiteSettings details, DateTime dateStart, DateTime dateEnd, int topCount, QueryTask task)
		{
			DateTime currentDay;
			Hashtable tHash = new Hashtable();
			QueryReturnItem item;
			DataTable returnTable;
			DataRow row;
			string URIStemText = "";
			lookup = new LookupSupport(details);
			SessionFileReader fileReader = new SessionFileReader(details);
			URIStemText = (string)qi.paramValues[4];
			if(URIStemText.StartsWith("'") && URIStemText.EndsWith("'"))
			{
				URIStemText = URIStemText.Substring(1, URIStemText.Length - 2);
			}

			for (currentDay = dateStart; currentDay <= dateEnd; currentDay = currentDay.AddDays(1))
			{
				lookup.Day = currentDay;

				int URIStemID = lookup.URIStems.GetIndexNoAdd(URIStemText);
				if(URIStemID != -1)
				{
					// Load the session report
					try
					{
						fileReader.Load(currentDay, details, lookup);
					}
					catch(Exception ex)
					{
						Log.Trace(ex);
					}

					foreach(SessionItemRecord session in fileReader.GetAllSessions())
					{
						bool bMatchesPageView = false;
						foreach(int stemID in session.URIStemPath)
						{
							if(stemID == URIStemID)
							{
								bMatchesPageView = true;
								break;
							}
						}
						if(bMatchesPageView)
						{
							string exitPage = "";
							// There is no break, so each later page view overwrites the earlier
							// one. If IsPageView holds for A and C but not for B or D, the path
							// A,B,C,D gives C.
							foreach(int stemID in session.URIStemPath)
							{
								string pathText = lookup.URIStems.GetValue(stemID);
								if(Hit.IsPageView(pathText, details))
								{
									exitPage = pathText;
								}
							}
						
							if(exitPage != "")
							{
								item = (QueryReturnItem)tHash[exitPage];
								if(item == null)
								{
									item = new QueryReturnItem();
									tHash[exitPage] = item;
								}
								item.PageViews++;
							}
						}
					}
				}
			}

			returnTable = new DataTable("results");
			returnTable.Columns.Add("URIStemText", typeof(System.String));
			returnTable.Columns.Add("Visits", typeof(System.Int64));

			foreach(string key in tHash.Keys)
			{
				item = (QueryReturnItem)tHash[key];
				row = returnTable.NewRow();
				row[0] = key;
				row[1] = item.PageViews;
				returnTable.Rows.Add(row);
			}

			return returnTable;
		}


		/// <summary>
		/// For each client IP, counts sessions in date order up to and including the first one that
		/// requests the chosen page, and reports that count. It also reports the first page view of
		/// the IP's first session in the range.
		/// </summary>
		private DataTable fReturnVisitsBeforeHitByIP(SQLSelectQuery qi, SiteSettings details, DateTime dateStart, DateTime dateEnd, int topCount, QueryTask task)
		{
			DateTime currentDay;
			// tVisitHash holds running session counts for IPs still waiting for the page,
			// tDoneHash holds the final counts, and tPageHash holds the landing page of each IP's
			// first session.
			Hashtable tVisitHash = new Hashtable();
			Hashtable tDoneHash = new Hashtable(10000);
			Hashtable tPageHash = new Hashtable(1000);
			object o;
			DataTable returnTable;
			DataRow row;
			string URIStemText = "";
			lookup = new LookupSupport(details);
			int iCur;
			SessionFileReader fileReader = new SessionFileReader(details);
			URIStemText = (string)qi.paramValues[4];
			if(URIStemText.StartsWith("'") && URIStemText.EndsWith("'"))
			{
				URIStemText = URIStemText.Substring(1, URIStemText.Length - 2);
			}

			SmarterLogFile myLogFile = new SmarterLogFile(details, lookup, details.FullSmarterLogPath);

			for (currentDay = dateStart; currentDay <= dateEnd; currentDay = currentDay.AddDays(1))
			{
				lookup.Day = currentDay;

				// A -1 here does not skip the day: sessions are still counted so that visits
				// before the page existed add to each IP's total.
				int URIStemID = lookup.URIStems.GetIndexNoAdd(URIStemText);
				// Load the session report
				try
				{
					fileReader.Load(currentDay, details, lookup);
				}
				catch(Exception ex)
				{
					Log.Trace(ex);
				}

				foreach(SessionItemRecord session in fileReader.GetAllSessions())
				{
					// Once an IP has reached the page, its later sessions are ignored.
					if(!tDoneHash.ContainsKey(session.ClientIPID))
					{					
						o = tVisitHash[session.ClientIPID];
						if(o == null)
						{
							iCur = 1;
						}
						else
						{
							iCur = (int)o + 1;
						}
						tVisitHash[session.ClientIPID] = iCur;

						if(URIStemID != -1)
						{
							bool bSearch = true;
							foreach(int stemID in session.URIStemPath)
							{
								// The landing page is recorded only for the IP's first session,
								// and only up to its first page view. If the page stem appears
								// before any page view, the break comes first and the IP's
								// URIStemText is empty.
								if(iCur == 1)
								{
									if(bSearch)
									{
										string pathText = lookup.URIStems.GetValue(stemID);
										if(Hit.IsPageView(pathText, details))
										{
											bSearch = false;
											tPageHash[session.ClientIPID] = pathText;
										}
									}
								}
								if(stemID == URIStemID)
								{
									// Sessions S1 and S2 without the page, then S3 with it, give
									// the IP a final count of 3; a hit in the first session gives
									// 1.
									tDoneHash[session.ClientIPID] = iCur;
									tVisitHash.Remove(session.ClientIPID);
									break;
								}
							}
						}
					}
				}
			}

			returnTable = new DataTable("results");
			returnTable.Columns.Add("IP", typeof(System.String));
			returnTable.Columns.Add("Visits", typeof(System.Int64));
			returnTable.Columns.Add("URIStemText", typeof(System.String));

			// The foreach casts each key to long, so ClientIPID must be a boxed long.
			foreach(long key in tDoneHash.Keys)
			{
				row = returnTable.NewRow();
				row[0] = lookup.ClientIPs.GetValue(key);
				row[1] = tDoneHash[key];
				string s = (string)tPageHash[key];
				if(s == null)
				{
					s = "";
				}
				row[2] = s;
				returnTable.Rows.Add(row);
			}

			return returnTable;
		}


		/// <summary>
		/// Mutable counter held as a Hashtable value, so incrementing PageViews updates the tally
		/// in place without storing the item again.
		/// </summary>
		protected class QueryReturnItem
		{
			public string Text;
			public long PageViews = 0;
		}
	}
}
