/*
 * Runs one statistics query by sending the query's lowercased table name to the matching static
 * handler under Queries and returning the QueryDataReturn that handler fills. ExecuteQuery first
 * copies its arguments into the public fields, because each handler receives this object and reads
 * its inputs from those fields rather than from parameters. After the dispatch it records the
 * process's memory use into TaskManager's static counters. GetTextStatsItemHT sums text-based
 * daily records over the stored date range and filters them with the stored query, so it depends
 * on ExecuteQuery having set those fields first.
 */
using System;
using System.Collections;
using System.Collections.Specialized;

using RalveLia.Data;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;

using SStatSvc.Config;
using SStatSvc.Control;
using SStatSvc.Stats;
using SStatSvc.SQL;



namespace SStatSvc.Communication
{
	/// <summary>
	/// Query front end that lists the table names it answers in TableNames and dispatches each
	/// request through ExecuteQuery; each call overwrites the instance's query fields.
	/// </summary>
	public class StatsQuery : StatsItemBase
	{
		/// <summary>
		/// Start of the inclusive day range that GetTextStatsItemHT walks one day at a time; it
		/// stays MinValue until ExecuteQuery assigns it.
		/// </summary>
		public DateTime dateStart = DateTime.MinValue;
		/// <summary>
		/// Inclusive end of the day range; a value earlier than dateStart makes GetTextStatsItemHT
		/// return an empty table.
		/// </summary>
		public DateTime dateEnd = DateTime.MinValue;
		/// <summary>
		/// The query being run: its TableName picks the handler, and its ValuePassesWhere filters
		/// values in GetTextStatsItemHT.
		/// </summary>
		public SQLSelectQuery qi = null;
		/// <summary>
		/// Site settings that supply the extension lists passed to the URI and optimization
		/// handlers; those cases read it directly, so it must be non-null for them.
		/// </summary>
		public SiteSettings details = null;
		/// <summary>
		/// Row limit stored for the handlers; nothing in this class reads it.
		/// </summary>
		public int topCount = 0;
		/// <summary>
		/// Reset to false at the start of each ExecuteQuery so a value set during an earlier query
		/// does not carry into the next one.
		/// </summary>
		public bool AlreadySorted = false;

		public StatsQuery() : base()
		{
			// Each name here has a matching lowercase case in ExecuteQuery's switch, and each case
			// has a name here, so a new table needs an entry in both places.
			base.TableNames = new string[]{"fwelcomepage","fwelcomepagevar1","activity","fdailytotals",
			"fmonthlytotals","fhourlytotals","fhourlyaverages","fweekdayaverages",
			"fweekdaytotals","fbandwidthgrandtotalforallsites","fbandwidthgrandtotalforsite","factivitygrandtotalforallsites",
			"factivitygrandtotalforsite","fweeklytotals","fclientips","fclientipsnumberofvisits",
			"funiquevisitorsbyday","funiquevisitorsbymonth","fnewvisitorsbyday","fnewvisitorsbymonth","ftopentryfiles",
			"ftopentrypages","ftopexitpages","ftoppaths","furistemtext3xxerrors","furistemtext404errors",
			"furistemtext500errors","fprotocolstatus","freferrerhosts","freferreruris","freferreruriswithqueries",
			"freferrersearchengines","freferrersearchenginephrasesnoengines","freferrersearchenginephrases","freferrersearchenginekeywords","freferrersearchenginekeywordsnoengines",
			"freferrerurisinsite","fsessionpageviews","fsessionvisitlength","faveragevisitlengthbyday","faveragevisitlengthbydayofweek",
			"faveragevisitlengthbymonth","faveragevisitlengthmonth","ftoppages","ftopdownloads","ftopdocuments",
			"ftopdirectories","ftopdynamicpages","furistemextensions","ftopfiles","ftopimages",		
			"ftopfilesnodefault","fpagesnotindexed","fpagesindexednothitbypeople","foptimizationpages","foptimizationdocuments",
			"foptimizationdownloads","foptimizationimages","foptimizationpages_spider","fbrowsers","fbrowserswithversion",
			"fspiders","fplatforms","fuseragents","fusername","forganization",
			"fisp","fgeographiccountry","fgeographicregion","fgeographicworldregion","fgeographiccountrylookup",
			"factivesessions","ftopentrypagesbypage","ftopqueriesbypage","ftopfullqueriesbypage","ftopexitpagesbypage",
			"ftopreferrersbypage","ftopdirectreferrersbypage","ftopipbandwidthbypage","freturnvisitsbeforehitbyip","forphansessions",
			"ftopreferrersfor404pages","fdailyactivityforfile","ftoppathsbyip","ftopfilesbyip","ftopipsbyfile",
			"ftoppathsbyvisitorstopage","fgeographicsbyfile","fmonthlytotals_spider","fweeklytotals_spider","fdailytotals_spider","fhourlytotals_spider",
			"fhourlyaverages_spider","fweekdaytotals_spider","fweekdayaverages_spider","ftoppages_spider","ftopdirectories_spider",
			"ftopfiles_spider","furistemtext404errors_spider","furistemtext500errors_spider","fgeographiccountrybycity","fgeographicregionbycity"};
		}

		/// <summary>
		/// Both qiIn and its TableName must be non-null, since TableName.ToLower() runs before any
		/// handler; a name with no matching case still returns a new, empty QueryDataReturn.
		/// </summary>
		public override QueryDataReturn ExecuteQuery(SQLSelectQuery qiIn, SiteSettings detailsIn, DateTime dateStartIn, DateTime dateEndIn, int topCountIn, QueryTask task)
		{
			// The task's status replaces this object's TaskStatus only when both the task and its
			// status exist; otherwise the status from an earlier call stays in place.
			if(task!=null && task.TaskStatus!=null)
				this.TaskStatus = task.TaskStatus;

			// These assignments must come before the switch, because the handlers get this
			// instance and read qi, details, the dates and topCount from it.
			this.AlreadySorted = false;
			this.qi = qiIn;
			this.details = detailsIn;
			this.dateStart = dateStartIn;
			this.dateEnd = dateEndIn;
			this.topCount = topCountIn;
			// Passed by ref to every handler, so a handler may fill this object or replace it with
			// another.
			QueryDataReturn returndata = new QueryDataReturn();

			// The table name is lowercased before matching, so callers may send it in any case. A
			// name with no case here leaves returndata empty, and no handler runs.
			switch(qi.TableName.ToLower())
			{
				case "activity":
					Queries.Activity.ActivityTable(this, ref returndata);
					break;
				case "fdailytotals":
					Queries.Activity.fDailyTotals(this, ref returndata);
					break;
				case "fhourlyaverages":
					Queries.Activity.fHourlyAverages(this, ref returndata);
					break;
				case "fhourlytotals":
					Queries.Activity.fHourlyTotals(this, ref returndata);
					break;
				case "fmonthlytotals":
					Queries.Activity.fMonthlyTotals(this, ref returndata);
					break;
				case "fbandwidthgrandtotalforallsites":
					Queries.Activity.fBandwidthGrandTotalForAllSites(this, ref returndata);
					break;
				case "fbandwidthgrandtotalforsite":
					Queries.Activity.fBandwidthGrandTotalForSite(this, ref returndata);
					break;
				case "factivitygrandtotalforallsites":
					Queries.Activity.fActivityGrandTotalForAllSites(this, ref returndata);
					break;
				case "factivitygrandtotalforsite":
					Queries.Activity.fActivityGrandTotalForSite(this, ref returndata);
					break;
				case "fweekdaytotals":
					Queries.Activity.fWeekdayTotals(this, ref returndata);
					break;
				case "fweeklytotals":
					Queries.Activity.fWeeklyTotals(this, ref returndata);
					break;
				case "fweekdayaverages":
					Queries.Activity.fWeekdayAverages(this, ref returndata);
					break;
				// Spider variants of the activity tables go to separate _Spider methods instead of
				// flags on the regular ones.
				case "fmonthlytotals_spider":
					Queries.Activity.fMonthlyTotals_Spider(this, ref returndata);
					break;
				case "fweeklytotals_spider":
					Queries.Activity.fWeeklyTotals_Spider(this, ref returndata);
					break;
				case "fdailytotals_spider":
					Queries.Activity.fDailyTotals_Spider(this, ref returndata);
					break;
				case "fhourlytotals_spider":
					Queries.Activity.fHourlyTotals_Spider(this, ref returndata);
					break;
				case "fhourlyaverages_spider":
					Queries.Activity.fHourlyAverages_Spider(this, ref returndata);
					break;
				case "fweekdaytotals_spider":
					Queries.Activity.fWeekdayTotals_Spider(this, ref returndata);
					break;
				case "fweekdayaverages_spider":
					Queries.Activity.fWeekdayAverages_Spider(this, ref returndata);
					break;
				case "fbrowsers":
					Queries.UserAgent.fBrowsers(this, ref returndata);
					break;
				case "fbrowserswithversion":
					Queries.UserAgent.fBrowsersWithVersion(this, ref returndata);
					break;
				case "fplatforms":
					Queries.UserAgent.fPlatforms(this, ref returndata);
					break;
				case "fspiders":
					Queries.UserAgent.fSpiders(this, ref returndata);
					break;
				case "fuseragents":
					Queries.UserAgent.fUserAgents(this, ref returndata);
					break;
				case "fclientips":
					Queries.ClientIP.fClientIPsTable(this, ref returndata);
					break;
				case "fclientipsnumberofvisits":
					Queries.ClientIP.fClientIPsNumberOfVisits(this, ref returndata);
					break;
				case "funiquevisitorsbyday":
					Queries.ClientIP.fUniqueVisitorsByDay(this, ref returndata);
					break;
				case "funiquevisitorsbymonth":
					Queries.ClientIP.fUniqueVisitorsByMonth(this, ref returndata);
					break;
				case "fnewvisitorsbyday":
					Queries.ClientIP.fNewVisitorsByDay(this, ref returndata);
					break;
				case "fnewvisitorsbymonth":
					Queries.ClientIP.fNewVisitorsByMonth(this, ref returndata);
					break;
				case "freferrerhosts":
					Queries.Referrer.fReferrerHosts(this, ref returndata, true, false);
					break;
				case "freferrersearchenginekeywords":
					Queries.Referrer.fReferrerSearchEngineKeywords(this, ref returndata);
					break;
				case "freferrersearchenginekeywordsnoengines":
					Queries.Referrer.fReferrerSearchEngineKeywordsNoEngines(this, ref returndata);
					break;
				case "freferrersearchenginephrases":
					Queries.Referrer.fReferrerSearchEnginePhrases(this, ref returndata);
					break;
				case "freferrersearchenginephrasesnoengines":
					Queries.Referrer.fReferrerSearchEnginePhrasesNoEngines(this, ref returndata);
					break;
				case "freferrersearchengines":
					Queries.Referrer.fReferrerSearchEngines(this, ref returndata);
					break;
				// The three referrer URI tables share one handler and differ only in the three
				// boolean flags passed.
				case "freferreruris":
					Queries.Referrer.fReferrerURIs(this, ref returndata, false, true, false);
					break;
				case "freferreruriswithqueries":
					Queries.Referrer.fReferrerURIs(this, ref returndata, true, true, false);
					break;
				case "freferrerurisinsite":
					Queries.Referrer.fReferrerURIs(this, ref returndata, true, false, true);
					break;
				case "ftopdirectories":
					Queries.URI.fTopDirectories(this, ref returndata);
					break;
				case "ftopdocuments":
					// Documents, downloads, dynamic pages, images and pages each pass their own
					// extension list from details. ftopfiles passes a null list with true, and
					// ftopfilesnodefault does the same but adds a trailing false.
					Queries.URI.fURIStemQueryByExtension(this, ref returndata, details.ExtensionDocuments, false);
					break;
				case "ftopdownloads":
					Queries.URI.fURIStemQueryByExtension(this, ref returndata, details.ExtensionDownloads, false);
					break;
				case "ftopdynamicpages":
					Queries.URI.fURIStemQueryByExtension(this, ref returndata, details.ExtensionDynamicDownloads, false);
					break;
				case "ftopfiles":
					Queries.URI.fURIStemQueryByExtension(this, ref returndata, null, true);
					break;
				case "ftopfilesnodefault":
					Queries.URI.fURIStemQueryByExtension(this, ref returndata, null, true, false);
					break;
				case "ftopimages":
					Queries.URI.fURIStemQueryByExtension(this, ref returndata, details.ExtensionImages, false);
					break;
				case "ftoppages":
					Queries.URI.fURIStemQueryByExtension(this, ref returndata, details.ExtensionPages, true);
					break;
				case "furistemextensions":
					Queries.URI.fUriStemExtensions(this, ref returndata);
					break;
				case "ftoppages_spider":
					// Besides the field-based details, the spider URI handler also receives
					// detailsIn directly; it is the same object assigned to details above.
					Queries.URI.fURIStemQueryByExtension_Spider(this, ref returndata, details.ExtensionPages, true, detailsIn);
					break;
				case "ftopdirectories_spider":
					Queries.URI.fTopDirectories_Spider(this, ref returndata);
					break;
				case "ftopfiles_spider":
					Queries.URI.fURIStemQueryByExtension_Spider(this, ref returndata, null, true, detailsIn);
					break;
				case "fpagesnotindexed":
					Queries.URI.fPagesNotIndexed(this, ref returndata);
					break;
				case "fpagesindexednothitbypeople":
					Queries.URI.fPagesIndexedNotHitByPeople(this, ref returndata);
					break;
				case "foptimizationpages":
					// Only the pages tables pass true for both trailing flags; documents,
					// downloads and images pass false for both.
					Queries.UriOptimization.fUriOptimizationQueryByExtension(this, ref returndata, details.ExtensionPages, true, true);
					break;
				case "foptimizationdocuments":
					Queries.UriOptimization.fUriOptimizationQueryByExtension(this, ref returndata, details.ExtensionDocuments, false, false);
					break;
				case "foptimizationdownloads":
					Queries.UriOptimization.fUriOptimizationQueryByExtension(this, ref returndata, details.ExtensionDownloads, false, false);
					break;
				case "foptimizationimages":
					Queries.UriOptimization.fUriOptimizationQueryByExtension(this, ref returndata, details.ExtensionImages, false, false);
					break;
				case "foptimizationpages_spider":
					Queries.UriOptimization.fUriOptimizationQueryByExtension_Spider(this, ref returndata, details.ExtensionPages, true, true);
					break;
				case "ftopentryfiles":
					Queries.Paths.fTopEntryFiles(this, ref returndata);
					break;
				case "ftopentrypages":
					Queries.Paths.fTopEntryPages(this, ref returndata);
					break;
				case "ftopexitpages":
					Queries.Paths.fTopExitPages(this, ref returndata);
					break;
				case "ftoppaths":
					Queries.Paths.fTopPaths(this, ref returndata);
					break;
				case "fprotocolstatus":
					Queries.ProtocolStatus.fProtocolStatus(this, ref returndata);
					break;
				case "furistemtext3xxerrors":
					// The 3xx table passes 3 and the 500 table passes 5, while the 404 tables pass
					// the full code 404.
					Queries.ProtocolStatus.fProtocolStatusURIs(this, ref returndata, 3);
					break;
				case "furistemtext404errors":
					Queries.ProtocolStatus.fProtocolStatusURIs(this, ref returndata, 404);
					break;
				case "furistemtext500errors":
					Queries.ProtocolStatus.fProtocolStatusURIs(this, ref returndata, 5);
					break;
				case "furistemtext404errors_spider":
					Queries.ProtocolStatus.fProtocolStatusURIs_Spider(this, ref returndata, 404);
					break;
				case "furistemtext500errors_spider":
					Queries.ProtocolStatus.fProtocolStatusURIs_Spider(this, ref returndata, 5);
					break;
				case "fusername":
					Queries.Username.fUserName(this, ref returndata);
					break;
				case "factivesessions":
					Queries.CurrentSessions.fActiveSessions(this, ref returndata);
					break;
				case "faveragevisitlengthbyday":
					Queries.VisitLength.fAverageVisitLengthByDay(this, ref returndata);
					break;
				case "faveragevisitlengthbydayofweek":
					Queries.VisitLength.fAverageVisitLengthByDayOfWeek(this, ref returndata);
					break;
				// Both spellings of the monthly visit-length table run the same handler.
				case "faveragevisitlengthbymonth":
				case "faveragevisitlengthmonth":
					Queries.VisitLength.fAverageVisitLengthByMonth(this, ref returndata);
					break;
				case "fsessionpageviews":
					Queries.VisitLength.fSessionPageViews(this, ref returndata);
					break;
				case "fsessionvisitlength":
					Queries.VisitLength.fSessionVisitLength(this, ref returndata);
					break;
				case "fwelcomepage":
					Queries.WelcomePage.fWelcomePage(this, ref returndata);
					break;
				case "fwelcomepagevar1":
					Queries.WelcomePage.fWelcomePageVar1(this, ref returndata);
					break;
				case "fisp":
					Queries.Geographics.fISP(this, ref returndata);
					break;
				case "forganization":
					Queries.Geographics.fOrganization(this, ref returndata);
					break;
				case "fgeographiccountry":
					Queries.Geographics.fGeographicCountry(this, ref returndata);
					break;
				case "fgeographicregion":
					Queries.Geographics.fGeographicRegion(this, ref returndata);
					break;
				case "fgeographicworldregion":
					Queries.Geographics.fGeographicWorldRegion(this, ref returndata);
					break;
				case "fgeographiccountrylookup":
					Queries.Geographics.fGeographicCountryLookup(this, ref returndata);
					break;
				case "fgeographiccountrybycity":
					Queries.Geographics.fGeographicCountryByCity(this, ref returndata);
					break;
				case "fgeographicregionbycity":
					Queries.Geographics.fGeographicRegionByCity(this, ref returndata);
					break;
				case "ftopentrypagesbypage":
					Queries.Interactive.fTopEntryPagesByPage(this, ref returndata);
					break;
				case "ftopqueriesbypage":
					Queries.Interactive.fTopQueriesByPage(this, ref returndata);
					break;
				case "ftopfullqueriesbypage":
					Queries.Interactive.fTopFullQueriesByPage(this, ref returndata);
					break;
				case "ftopexitpagesbypage":
					Queries.Interactive.fTopExitPagesByPage(this, ref returndata);
					break;
				case "ftopreferrersbypage":
					Queries.Interactive.fTopReferrersByPage(this, ref returndata);
					break;
				case "ftopdirectreferrersbypage":
					Queries.Interactive.fTopDirectReferrersByPage(this, ref returndata);
					break;
				case "freturnvisitsbeforehitbyip":
					Queries.Interactive.fReturnVisitsBeforeHitByIP(this, ref returndata);
					break;
				case "ftopipbandwidthbypage":
					Queries.Interactive.fTopIPBandwidthByPage(this, ref returndata);
					break;
				case "forphansessions":
					Queries.Interactive.fOrphanSessions(this, ref returndata);
					break;
				case "ftopreferrersfor404pages":
					Queries.Interactive.fTopReferrersFor404Pages(this, ref returndata);
					break;
				case "fdailyactivityforfile":
					Queries.Interactive.fDailyActivityForFile(this, ref returndata);
					break;
				case "ftoppathsbyip":
					Queries.Interactive.fTopPathsByIP(this, ref returndata);
					break;
				case "ftopfilesbyip":
					Queries.Interactive.fTopFilesByIP(this, ref returndata);
					break;
				case "ftopipsbyfile":
					Queries.Interactive.fTopIPsByFile(this, ref returndata);
					break;
				case "ftoppathsbyvisitorstopage":
					Queries.Interactive.fTopPathsByVisitorsToPage(this, ref returndata);
					break;
				case "fgeographicsbyfile":
					Queries.Interactive.fGeographicsByFile(this, ref returndata);
					break;
			}

			// Runs after every dispatch, including names that matched no case, so each query takes
			// a memory sample.
			this.RecordMemoryUsage();

			return returndata;
		}

		/// <summary>
		/// Samples only while SSCollect.Started is true and updates the current, lowest and highest
		/// working-set figures in TaskManager. Any exception, including one from reading the
		/// process, is caught and dropped, so sampling can never make a query fail.
		/// </summary>
		private void RecordMemoryUsage()
		{
			// Record the highest memory usage witnessed while logging
			try
			{
				if(SSCollect.Started)
				{
					System.Diagnostics.Process currentProcess = System.Diagnostics.Process.GetCurrentProcess();
					if(currentProcess == null)
						return;

					// WorkingSet64 is a long stored as a float, so large values are rounded. For
					// example, a working set between 2^28 and 2^29 bytes is kept only to the
					// nearest 32 bytes.
					float memoryUsage = currentProcess.WorkingSet64;
					TaskManager.MemoryUsageCurrent = memoryUsage;

					// Zero counts as "no low recorded yet", so the first sample always becomes the
					// low.
					if(TaskManager.MemoryUsageLow > memoryUsage || TaskManager.MemoryUsageLow == 0)
						TaskManager.MemoryUsageLow = memoryUsage;

					// When a new peak is seen, the running-query count and current site are copied
					// along with it, so those figures describe the moment of the peak rather than
					// the latest sample.
					if(TaskManager.MemoryUsageHigh < memoryUsage)
					{
						TaskManager.MemoryUsageHigh = memoryUsage;
						TaskManager.HighRunningQueries = TaskManager.RunningQueries;
						TaskManager.MemoryHighSiteID = TaskManager.CurrentSiteID;
						TaskManager.MemoryHighSiteName = TaskManager.CurrentSiteName;
					}
				}
			}
			catch(Exception)
			{
			}
		}

		/// <summary>
		/// Gets an aggregated totals version of one of the text based stat classes for all stats days in the query range for a single site.
		/// </summary>
		/// <param name="statsitem">stats item to read, usually a new instance of one of the text based types</param>
		/// <param name="primaryColName">column name used to check each value against the query's where clause</param>
		/// <param name="whatBlankIs">value used in place of blank values</param>
		/// <returns>case insensitive Hashtable of summed totals per value, ie: summed totals of each ISP for a specific site for the report range</returns>
		public Hashtable GetTextStatsItemHT( DailyTotalStatsBase statsitem, string primaryColName, string whatBlankIs)
		{
			// Because the table is case-insensitive, values such as "Foo" and "foo" merge into one
			// entry, keyed by whichever casing was inserted first.
			Hashtable ht = CollectionsUtil.CreateCaseInsensitiveHashtable();

			// Running total for the current value; it is reused across records and points at the
			// entry stored in ht, so adding to it updates the table in place.
			DailyTotalStatsRecordBase hstTextStatsItemTotal;
			
			// Visits every day from dateStart to dateEnd inclusive, so a range of the 1st to the
			// 3rd reads three days. The same statsitem is reopened for each day.
			for(DateTime dt = this.dateStart; dt <= this.dateEnd; dt = dt.AddDays(1))
			{
				try
				{
                    // Clearing before opening keeps leftover state from the previous day's read
                    // out of this day's records.
                    statsitem.Clear();
					// There is no catch here, so a failure to open or read a day propagates to the
					// caller. The finally still closes the item first.
					statsitem.OpenForReading(dt);

					TextStatsItemRecord item1;
					// ReadOne returning null marks the end of the day's records.
					while((item1 = (TextStatsItemRecord)statsitem.ReadOne()) != null)
					{
						// Blank values are replaced before filtering and keying, so they are
						// tested against the where clause as whatBlankIs and summed under that
						// key.
						if(item1.Value.Length == 0)
						{
							item1.Value = whatBlankIs;
						}

						// Records whose value fails the query's where clause on primaryColName are
						// skipped and add nothing to any total.
						if(this.qi.ValuePassesWhere(primaryColName, item1.Value))
						{
							// A missing key returns null, which triggers creating a zeroed record;
							// the table only ever holds DailyTotalStatsRecordBase values, so the
							// cast holds.
							hstTextStatsItemTotal = (DailyTotalStatsRecordBase)ht[item1.Value];
							if(hstTextStatsItemTotal == null)
							{
								hstTextStatsItemTotal = new DailyTotalStatsRecordBase();
								ht[item1.Value] = hstTextStatsItemTotal;
							}

							// All four counters are summed across days. For example, a value with
							// 10 hits on day one and 5 on day two ends with Hits 15, and likewise
							// for bandwidth, sessions and page views.
							hstTextStatsItemTotal.Bandwidth += item1.Bandwidth;
							hstTextStatsItemTotal.Hits += item1.Hits;
							hstTextStatsItemTotal.Sessions += item1.Sessions;
							hstTextStatsItemTotal.PageViews += item1.PageViews;
						}
					}
				}
				finally
				{
					statsitem.CloseForReading();
				}
			}
			// Returns one entry per distinct (case-insensitive) value that passed the filter on
			// any day in the range; the table is empty when no day has matching records.
			return ht;		
		}
	}
}
