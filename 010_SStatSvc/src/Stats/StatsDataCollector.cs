using System;
using System.Collections.Generic;
using SStatSvc.Config;
using SStatSvc.Utility;
using SStatSvc.Stats;
using SStatSvc.LogFiles;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.Communication;
using System.Data;
using SStatSvc.LogFiles.Smarter.Lookups;
using SStatSvc.SQL;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using System.IO;

namespace SStatSvc.Stats
{
	/// <summary>
	/// Collects and stores daily statistics
	/// </summary>
	public class StatsDataCollector : IDisposable
	{
		private bool hasNewData;
		
		/// <summary>Site details are collected here</summary>
		private SStatSvc.Config.SiteSettings details;

		private SessionVisitLengthStatsItem sessionVisitLengthStats;
		private SessionPageViewsStatsItem sessionPageViewStats;
		private EntryPagesStatsItem entryPageStats;
		private EntryFilesStatsItem entryFileStats;
		private ExitPagesStatsItem exitPageStats;
		private PathsStatsItem pathStats;
		private SStatSvc.LogFiles.Smarter.Lookups.LookupFile_String lookupURIStems;
		private SessionVisitLengthStatsItem lastSessionVisitLengthStats;
		private SessionPageViewsStatsItem lastSessionPageViewStats;
		private EntryPagesStatsItem lastEntryPageStats;
		private EntryFilesStatsItem lastEntryFileStats;
		private ExitPagesStatsItem lastExitPageStats;
		private PathsStatsItem lastPathStats;
		
		/// <summary>The day this object with manage stats for</summary>
		private DateTime _day = DateTime.MinValue;

		/// <summary>Property that allows us to set the active logging day for this instance</summary>

		private DateTime Day
		{
			get
			{
				return _day;
			}
			// Moving to a new date saves and clears the previous day before loading the new one.
			// Setting MinValue only saves and clears.
			set
			{
				if (value.Date != _day)
				{
					if (_day != DateTime.MinValue)
					{
						SaveStatsData();
						ClearStatsData();
					}
					_day = value.Date;
					if (_day != DateTime.MinValue)
					{
						LoadStatsData();
					}
				}
			}
		}
		
		/// <summary> Stats Item Collection. This collection contains all the stat items we will calculate</summary>
		private List<SStatSvc.Stats.StatsItemBase> StatsItems = new List<SStatSvc.Stats.StatsItemBase>();
		
		private DateTime statDay = DateTime.MinValue;
		private DateTime lastStatDay = DateTime.MinValue;

		public StatsDataCollector(SStatSvc.Config.SiteSettings detailsIn)
		{

			this.details = detailsIn;
			
			//	order is significant for the pageviews and views, since they calc differently
			StatsItems.Add(new SStatSvc.Stats.ActivityStatsItem(details));

			StatsItems.Add(new SStatSvc.Stats.ProtocolStatusStatsItem(details));
            StatsItems.Add(new SStatSvc.Stats.ProtocolStatusDetailStatsItem(details));
            StatsItems.Add(new SStatSvc.Stats.ReferrerStatsItem(details, false));
			StatsItems.Add(new SStatSvc.Stats.URIStatsItem(details));
			StatsItems.Add(new SStatSvc.Stats.UserAgentStatsItem(details));
			StatsItems.Add(new SStatSvc.Stats.ClientIPStatsItem(details));
			StatsItems.Add(new SStatSvc.Stats.UsernameStatsItem(details));
			StatsItems.Add(new SStatSvc.Stats.SessionVisitLengthStatsItem(details));
			StatsItems.Add(new SStatSvc.Stats.SessionPageViewsStatsItem(details));
			StatsItems.Add(new SStatSvc.Stats.EntryPagesStatsItem(details));
			StatsItems.Add(new SStatSvc.Stats.EntryFilesStatsItem(details));
			StatsItems.Add(new SStatSvc.Stats.ExitPagesStatsItem(details));
			StatsItems.Add(new SStatSvc.Stats.PathsStatsItem(details));
			StatsItems.Add(new SStatSvc.Stats.UriOptimizationStatsItem(details));
			//	the StatsQuery must always be last.  It does the sorting/filtrering based on the type of select being executed.
			StatsItems.Add(new SStatSvc.Communication.StatsQuery());

			sessionVisitLengthStats = new SessionVisitLengthStatsItem(details);
			sessionPageViewStats = new SessionPageViewsStatsItem(details);
			entryPageStats = new EntryPagesStatsItem(details);
			entryFileStats = new EntryFilesStatsItem(details);
			exitPageStats = new ExitPagesStatsItem(details);
			pathStats = new PathsStatsItem(details);
		}
		
		/// <summary>
		/// Uses team checks to determine the the session data in from a spider/bot session.
		/// </summary>
		/// <param name="session"></param>
		/// <param name="lookupSupporter"></param>
		/// <returns></returns>
		public int GetSpiderId(SStatSvc.LogFiles.Smarter.SessionItemRecord session, SStatSvc.LogFiles.Smarter.Lookups.LookupSupport lookupSupporter)
		{
			int spiderId = -1;
			try
			{
				string userAgent = lookupSupporter.UserAgents.GetValue(session.UserAgentID);
				string spiderName;
				SStatSvc.Config.MasterUserAgentList.instance.IsSpider(userAgent, out spiderName);
				if (!String.IsNullOrEmpty(spiderName))
				{
					spiderId = lookupSupporter.SpiderBots.GetIndex(spiderName);
				}
				else
				{
					spiderId = -1;
				}
			}
			catch
			{
				spiderId = -1;
			}

			return spiderId;
		}

		/// <summary>
		/// Uses team checks to determine the the session data in from a spider/bot session.
		/// </summary>
		/// <param name="session"></param>
		/// <param name="lookupSupporter"></param>
		/// <returns>True if the session is indeed a bot/spider session.  False otherwise.</returns>
		public bool IsSessionASpider(SStatSvc.LogFiles.Smarter.SessionItemRecord session, SStatSvc.LogFiles.Smarter.Lookups.LookupSupport lookupSupporter)
		{
			int spiderId = GetSpiderId(session, lookupSupporter);
			return (spiderId >= 0);
		}

		/// <summary>Invoked when a complete session is presented, so that we can inspect it's contents for page views</summary>
		/// <remarks>
		/// Now we extract the last part of each path in the string, and use it to calculate page views.
		/// We must also consider that URI that converge to the same page view (with the use of URI queries) are indeed part of
		/// the same page view and not different ones.
		/// We also try to sort them out from different sets of URI queries that go to the same page, in which case each stem is counted.
		/// 
		/// The logic below attempts to count the log entries based on URIs that represent different pages, not those which return the same page.
		/// However, URIs that have URIstems which represent separate page AND have common URI queries on them will NOT be properly accounted for.
		/// </remarks>
		public void OnSessionCompleted(object sender, SStatSvc.LogFiles.Smarter.SessionCompletedEventArgs e, 
			SStatSvc.LogFiles.Smarter.Lookups.LookupSupport lookupsupporter)
		{
			// Session figures are kept for two days at once, the current one and the last one, so
			// sessions that cross midnight still land in a day that is loaded.
			DateTime startTime = details.StatTime(e.theSession.SessionBegin);
			DateTime endTime = details.StatTime(e.theSession.SessionEnd);

			string hostname = "";
			try
			{
				hostname = lookupsupporter.Hosts.GetValue(e.theSession.HostID);
			}
			catch
			{}
			// Spider sessions are left out of every session figure.
			if (IsSessionASpider(e.theSession, lookupsupporter) == true)
			{
				return;
			}
			if (!details.ExcludeIP(e.theSession.ClientIPID) && !details.ExcludeHostHeader(hostname)
				&& e.theSession.URIStemPath.Count > 0  // can;t have any paths if this case happens, there should be at least one argument in a path
				)
			{

				DateTime statDay = startTime.Date;
				// The day is changed only when neither the start nor the end of the session falls
				// on the current day. A session that ends on the current day is credited there
				// without a switch.
				if (!statDay.Equals(this.statDay.Date))
				{
					if (!endTime.Date.Equals(this.statDay.Date))
					{
						//	if the end date of the session is not in the same day as the current stat day, ChangeStatDay() has already called
						//	and so that PP[Entry|Exit]Paht is already determined
						ChangeStatDay(startTime);
					}
				}
				if (lookupURIStems == null)
				{
					lookupURIStems = lookupsupporter.URIStems;
				}
				// The stem lookup is pointed at the session's start day before any collector reads
				// from it.
				lookupURIStems.Day = e.theSession.SessionBegin;
				sessionVisitLengthStats.ProcessSession(e.theSession, details, lookupURIStems);
				sessionPageViewStats.ProcessSession(e.theSession, details, lookupURIStems);
				entryPageStats.ProcessSession(e.theSession, details, lookupURIStems);
				entryFileStats.ProcessSession(e.theSession, details, lookupURIStems);
				exitPageStats.ProcessSession(e.theSession, details, lookupURIStems);
				pathStats.ProcessSession(e.theSession, details, lookupURIStems);
			}
		}
		
		private void Flip<T>(ref T t1, ref T t2)
		{
			T tmp = t1;
			t1 = t2;
			t2 = tmp;
		}

		/// <summary>Changed the day for a set of statstics</summary>
		/// <param name="Day"></param>
		public void ChangeStatDay(DateTime Day)
		{
			if (Day == DateTime.MinValue)
			{
				//	get rid of all statDays
				if (lastStatDay != DateTime.MinValue)
				{
					// Every Save runs before any Commit, for each day held.
					lastSessionVisitLengthStats.Save(lastStatDay, false);
					lastSessionPageViewStats.Save(lastStatDay, false);
					lastEntryPageStats.Save(lastStatDay, false);
					lastEntryFileStats.Save(lastStatDay, false);
					lastExitPageStats.Save(lastStatDay, false);
					lastPathStats.Save(lastStatDay, false);
					lastSessionVisitLengthStats.Commit();
					lastSessionPageViewStats.Commit();
					lastEntryPageStats.Commit();
					lastEntryFileStats.Commit();
					lastExitPageStats.Commit();
					lastPathStats.Commit();
					lastStatDay = DateTime.MinValue;
				}
				if (statDay != DateTime.MinValue)
				{
					sessionVisitLengthStats.Save(statDay, false);
					sessionPageViewStats.Save(statDay, false);
					entryPageStats.Save(statDay, false);
					entryFileStats.Save(statDay, false);
					exitPageStats.Save(statDay, false);
					pathStats.Save(statDay, false);
					sessionVisitLengthStats.Commit();
					sessionPageViewStats.Commit();
					entryPageStats.Commit();
					entryFileStats.Commit();
					exitPageStats.Commit();
					pathStats.Commit();
					statDay = DateTime.MinValue;

				}
			}
			
			else
			{

				DateTime newStatDay = Day.Date;
				if (newStatDay.Equals(statDay.Date))
				{
					return;		//	nothing to do
				}

				// Returning to the previous day reuses the totals already in memory and does not
				// reload them.
				if (Day.Date.Equals(lastStatDay.Date))
				{
					Flip(ref sessionVisitLengthStats, ref lastSessionVisitLengthStats);
					Flip(ref sessionPageViewStats, ref lastSessionPageViewStats);
					Flip(ref entryPageStats, ref lastEntryPageStats);
					Flip(ref entryFileStats, ref lastEntryFileStats);
					Flip(ref exitPageStats, ref lastExitPageStats);
					Flip(ref pathStats, ref lastPathStats);
					//	flp the two days as well
					Flip(ref statDay, ref lastStatDay);
				}
				else
				{
					if (lastStatDay != DateTime.MinValue)
					{
						lastSessionVisitLengthStats.Save(lastStatDay, false);
						lastSessionPageViewStats.Save(lastStatDay, false);
						lastEntryPageStats.Save(lastStatDay, false);
						lastEntryFileStats.Save(lastStatDay, false);
						lastExitPageStats.Save(lastStatDay, false);
						lastPathStats.Save(lastStatDay, false);
						lastSessionVisitLengthStats.Commit();
						lastSessionPageViewStats.Commit();
						lastEntryPageStats.Commit();
						lastEntryFileStats.Commit();
						lastExitPageStats.Commit();
						lastPathStats.Commit();
					}
					// The current objects are handed over without being saved; they are saved
					// later, when they are pushed out of the previous-day slot.
					lastSessionVisitLengthStats = sessionVisitLengthStats;
					lastSessionPageViewStats = sessionPageViewStats;
					lastEntryPageStats = entryPageStats;
					lastEntryFileStats = entryFileStats;
					lastExitPageStats = exitPageStats;
					lastPathStats = pathStats;
					lastStatDay = statDay;
					statDay = Day;
					sessionVisitLengthStats = new SessionVisitLengthStatsItem(details);
					sessionVisitLengthStats.Load(statDay);
					sessionPageViewStats = new SessionPageViewsStatsItem(details);
					sessionPageViewStats.Load(statDay);
					entryPageStats = new EntryPagesStatsItem(details);
					entryPageStats.Load(statDay);
					entryFileStats = new EntryFilesStatsItem(details);
					entryFileStats.Load(statDay);
					exitPageStats = new ExitPagesStatsItem(details);
					exitPageStats.Load(statDay);
					pathStats = new PathsStatsItem(details);
					pathStats.Load(statDay);
				}
			}
		}

		/// <summary>Executes a query against the stats stored</summary>
		/// <param name="selectString"></param>
		/// <returns></returns>
		public QueryDataReturn ExecuteQuery(SQLSelectQuery qi, SStatSvc.Config.SiteSettings details, string siteID, DateTime dateStart, DateTime dateEnd, int topCount, QueryTask task)
		{
			QueryDataReturn qdr = new QueryDataReturn();
			//	This is to skip the parenthesis in 'Table(NumberofRecords)' at the end of FROM statements
			qi.fromClause = qi.fromClause.Split('(')[0];
			// Every item that supports the table runs, and the result of the last one wins.
			// StatsQuery is added last in the constructor so that it takes priority.
			foreach (StatsItemQuery si in StatsItems)
			{
				if (si.Supports(qi.fromClause) == true)
				{
					qdr = si.ExecuteQuery(qi, details, dateStart, dateEnd, topCount, task);
					//
					//	ONLY the StatsQuery knows how to filter/sort the result.  Unless the query comes from the StatsQuery, do filtering here.
					//
					if (si is SStatSvc.Communication.StatsQuery && qi.fromClause.ToLower() != "fwelcomepage")
					{
						if (!((SStatSvc.Communication.StatsQuery)si).AlreadySorted)
						{
							qdr.TableData = FilterResults(qi, qdr.TableData, qi.whereClause, qi.orderByClause, topCount);
						}

					}
					else
					{
						qdr.TableData = FilterResults(qi, qdr.TableData, qi.whereClause, qi.orderByClause, topCount);
					}
				}

			}
			return qdr;

		}
		
		private DataTable FilterResults(SQLSelectQuery qi, DataTable dt, string whereClause, string orderByClause)
		{
			return FilterResults(qi, dt , whereClause, orderByClause, 0);
		}

		/// <summary>
		/// A TopCount of 0 means no limit. "fwelcomepage" ignores the where clause and applies only
		/// the sort.
		/// </summary>
		private DataTable FilterResults(SQLSelectQuery qi, DataTable dt, string whereClause, string orderByClause, int TopCount)
		{
			if (dt == null)
			{
				return dt;
			}

			DataTable ndt = new DataTable(dt.TableName);
			int j = 0;
			foreach (DataColumn dc in dt.Columns)
			{
				ndt.Columns.Add(dc.ColumnName, dc.DataType, dc.Expression);
			}

			DataRow[] rs;
			if (qi.fromClause.ToLower() != "fwelcomepage")
			{
				rs = dt.Select(whereClause, orderByClause);
			}
			else
			{
				rs = dt.Select("", orderByClause);
			}
			foreach (DataRow dr in rs)
			{
				if (TopCount == 0 || j < TopCount)
				{
					ndt.Rows.Add(dr.ItemArray);
					j++;
				}
			}

			return ndt;

		}

		/// <summary>Processes a hit in the stats, returning StatsDataEntryInfo bits for the log file entry processed</summary>
		/// <param name="log"></param>
		/// <returns></returns>
		public StatsEntryInfo Process(SStatSvc.LogFiles.LogFileEntry entry, SStatSvc.LogFiles.Smarter.Hit theHit, 
			SStatSvc.LogFiles.Smarter.SessionItemRecord theSession, SStatSvc.Config.SiteSettings details)
		{

			//	gather - File exceptions, Path exceptions, Page View flagging, First of session logging, IP Exceptions, Completed Sessions, curPath
			//	gather into common xxxxxEntryInfo, which gets passed to all colelctors
			
			//	page view calcultion MUST happen in order (there's a dependency)
			
			bool isExcluded = details.ExcludeIP(theHit.ClientIPID) || details.ExcludeFile(entry.URIStem) || details.ExcludeHostHeader(entry.Host);
			StatsEntryInfo statinfo = new StatsEntryInfo();
			// The first hit of a session (SessionHitIndex 0) marks a new session, even when that
			// hit is excluded.
			statinfo.IsNewSession = (theHit.SessionHitIndex == 0);

			if (theHit.ProtocolStatus < 400 && !isExcluded)
			{
				statinfo.IsPageView = LogFiles.Smarter.Hit.IsPageView(entry.URIStem, details);
			}
			else
			{
				statinfo.IsPageView = false;
			}
			if (!isExcluded && statinfo.IsPageView)
			{
				//	The "entry", for every session will be the first page a user views, the "exit" will be the last page view
				if (theSession.InitialReferrerIndex == -1)
				{
					statinfo.IsFirstPageOfSession = true;
					// Records the first page view as the session entry. Seeing that same hit again
					// also counts as first page.
					theSession.InitialReferrerIndex = theHit.SessionHitIndex;
				}
				else if (theSession.InitialReferrerIndex == theHit.SessionHitIndex)
				{
					statinfo.IsFirstPageOfSession = true;
				}
			}

			// Setting Day can save the previous day and load another, so this must happen before
			// the collectors run.
			Day = details.StatTime(entry.LogTime);

			foreach (SStatSvc.Stats.StatsItemBase sci in StatsItems)
			{
				if (!isExcluded)
				{
					sci.Process(entry, statinfo, theHit, theSession, details);
				}
				else
				{
					//	raw bandwidth
					if (sci.GetType() == typeof(SStatSvc.Stats.ActivityStatsItem))
					{
						DateTime et = details.StatTime(entry.LogTime);
						((SStatSvc.Stats.ActivityStatsItem)sci).record.HourlyRawBandwidth[et.Day - 1, et.Hour] += (entry.BytesReceived + entry.BytesSent);
					}
				}
			}

			hasNewData = true;
			return statinfo;
		}

		/// <summary>Clear all stats data that has been loaded out of memory</summary>
		private void ClearStatsData()
		{
			foreach (StatsItemBase sc in StatsItems)
			{
				sc.Clear();
			}
			hasNewData = false;
		}
		/// <summary>Load the stats data for the active day</summary>
		private void LoadStatsData()
		{
			foreach (StatsItemBase sc in StatsItems)
			{
				sc.Load(Day);
			}
			hasNewData = false;
		}

		/// <summary>Save the stats data into the tables</summary>
		private void SaveStatsData()
		{
			// Skips saving when nothing has been processed since the last load or save. Every item
			// is saved before any commit.
			if (hasNewData == true)
			{
				foreach (StatsItemBase sc in StatsItems)
				{
					sc.Save(Day, false);
				}
				foreach (StatsItemBase sc in StatsItems)
				{
					sc.Commit();
				}
				hasNewData = false;
			}
		}

		/// <summary>Flushes data that is complete and not being used to the database (used before an application shutdown)</summary>
		public void Flush()
		{
			SaveStatsData();
			ChangeStatDay(DateTime.MinValue);
		}
		
		/// <summary>Frees appropriate resources - sessions, commits data to db</summary>
		public void Dispose()
		{
			// Setting MinValue saves the current day; ChangeStatDay(DateTime.MinValue) saves the
			// two session days.
			Day = DateTime.MinValue;
			ChangeStatDay(DateTime.MinValue);
		}
	}
}
