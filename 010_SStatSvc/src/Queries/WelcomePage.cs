/*
 * Builds the statistics for a site welcome page by walking every day from query.dateStart to
 * query.dateEnd inclusive and reading that day's stored stats items (activity, referrers, URIs,
 * user agents, usernames, entry and exit pages, client IPs). fWelcomePageVar1 fills
 * ret.MultiResultTables with several named tables, and fWelcomePage instead fills one summary row
 * in ret.TableData. Text stats items are read per day with Clear, OpenForReading and ReadOne until
 * null, and CloseForReading runs in a finally block. Values are totalled in hashtables keyed by
 * the record value, many of them case-insensitive. The totals then become sorted top-N tables
 * through CommonQueryFunctions, or the single largest key through the nested counterClass. Each
 * helper applies only the where clauses from query.qi whose Item names the field it reads.
 */
using System;

using System.Collections;
using System.Data;
using System.Collections.Specialized;
using System.Net.Sockets;
using System.Security.Principal;
using SStatSvc.Config;
using SStatSvc.Stats;
using SStatSvc.SQL;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using EvbeDex.Common;
using SStatSvc.LogFiles.Smarter;

namespace SStatSvc.Queries
{
	/// <summary>
	/// Has only static members; the private constructor below keeps it from being instantiated.
	/// </summary>
	public class WelcomePage
	{
		//Return a table with multiple results tables
		private WelcomePage()
		{
		}
		/// <summary>
		/// The three Add methods store their tables by key into ret.MultiResultTables, so the
		/// Hashtable must exist before they run. The referrer and URI methods overwrite
		/// query.topCount and query.qi.orderByClause, and those values remain on the caller's query
		/// object after this returns.
		/// </summary>
		public static void fWelcomePageVar1(Communication.StatsQuery query, ref QueryDataReturn ret)
		{
			//note- speed this up by forcing sorting on the dates
			query.AlreadySorted = true;

			ret.MultiResultTables = new Hashtable();
			AddActivityDataTables(query, ref ret);
			AddReferrerDataTables(query, ref ret);
			AddURIDataTables(query, ref ret);
			// Only the multi-table result is returned, so the single-table fields are cleared.
			ret.TableData = null;
			ret.FooterData = null;
		}

		/// <summary>
		/// Stores one row per day under "activitybyday", holding the day's total hits, page views,
		/// visits and bandwidth. If dateStart is after dateEnd, the table is stored with no rows.
		/// </summary>
		public static void AddActivityDataTables(Communication.StatsQuery query, ref QueryDataReturn ret)
		{
			DataTable dt = new DataTable();
			dt.Columns.Add("Date", typeof(Int64));
			dt.Columns.Add("Hits", typeof(Int64));
			dt.Columns.Add("Views", typeof(Int64));
			dt.Columns.Add("Visits", typeof(Int64));
			dt.Columns.Add("Bandwidth", typeof(double));
			dt.Columns.Add("RawBandwidth", typeof(double));
			ActivityStatsItem asi = new ActivityStatsItem(query.details);
			for (DateTime dtDate = query.dateStart; dtDate <= query.dateEnd; dtDate = dtDate.AddDays(1))
			{
				// Load gives the stats item its record, and the loop below reads that record's
				// hourly arrays for this date.
				asi.Load(dtDate);

				DataRow dr = dt.NewRow();
				// .Date drops the time of day before the file-time conversion, so each row's key
				// is that day's midnight.
				dr[0] = dtDate.Date.ToFileTimeUtc(); //must un-adjust the date that was adjusted so we can loose the time info
				// The new row's cells start as DBNull, and the unboxing casts in the hour loop
				// would throw on DBNull, so each cell is seeded with a zero of its column's exact
				// type.
				dr[1] = (long)0;
				dr[2] = (long)0;
				dr[3] = (long)0;
				dr[4] = (double)0;
				dr[5] = (double)0;

				for (int iHour = 0; iHour < 24; iHour++)
				{
					// The hourly arrays are indexed by day of month minus one, then hour; for the
					// 5th of a month the index is 4.
					int iDayIndex = dtDate.Day - 1;
					dr[1] = (long)dr[1] + asi.record.HourlyHits[iDayIndex, iHour];
					dr[2] = (long)dr[2] + asi.record.HourlyPageViews[iDayIndex, iHour];
					dr[3] = (long)dr[3] + asi.record.HourlySessions[iDayIndex, iHour];
					dr[4] = (double)dr[4] + asi.record.HourlyBandwidth[iDayIndex, iHour];
					dr[5] = (double)dr[5] + asi.record.HourlyRawBandwidth[iDayIndex, iHour];
				}
				//convert the sizes to kilobytes
				dr[4] = MathFunctions.BytesToKBytes((double)dr[4]);
				dr[5] = MathFunctions.BytesToKBytes((double)dr[5]);
				dt.Rows.Add(dr);
			}

			ret.MultiResultTables["activitybyday"] = dt;

			return;
		}

		/// <summary>
		/// Adds three top-N tables: referrer hosts, search engines and search phrases, each ranked
		/// by sessions. The stats item's second argument is the inverse of
		/// query.details.IgnoreCase. Phrase keys are case-insensitive, while host and engine keys
		/// use a default Hashtable.
		/// </summary>
		public static void AddReferrerDataTables(Communication.StatsQuery query, ref QueryDataReturn ret)
		{
			SearchEngineList searchEngines = new SearchEngineList();

			ReferrerStatsItem rsi = new ReferrerStatsItem(query.details, !query.details.IgnoreCase);

			Hashtable htReferrerHosts = new Hashtable();
			Hashtable htSearchEngines = new Hashtable();
			Hashtable totalSearchPhrases = CollectionsUtil.CreateCaseInsensitiveHashtable();

			for (DateTime dtDate = query.dateStart; dtDate <= query.dateEnd; dtDate = dtDate.AddDays(1))
			{
				rsi.Load(dtDate);
				// Unlike the other readers here, this one uses Load and walks rsi.WrapperLookup,
				// so it needs no open or close call.
				foreach (TextStatsItemRecord item in rsi.WrapperLookup.Values)
				{
					// Only one trailing slash or backslash is removed, so "host/" becomes "host".
					// A lone "/" is kept, because trimming it would leave an empty string.
					string stHost = StatsItemQuery.ParseHostName(item.Value);
					//fix any hostnames with more than one back/slash
					if (stHost.EndsWith("/") || stHost.EndsWith("\\"))
					{
						if (stHost.Length > 1)
							stHost = stHost.Substring(0, stHost.Length - 1);
					}
					// An empty host is replaced by this fixed marker, so those sessions still
					// collect under a single key.
					if (stHost.Length == 0)
						stHost = "21C077A7A4A14016825A775187E5D0D0";

					// A new host record is stored only when its session total is nonzero. A record
					// already in the table is a reference, so adding to it updates the stored
					// total without storing it again.
					bool bCanAddToReferrerHosts = false;
					DailyTotalStatsRecordBase totalRecReferrers;
					if (htReferrerHosts.ContainsKey(stHost))
						totalRecReferrers = (DailyTotalStatsRecordBase)htReferrerHosts[stHost];
					else
					{
						totalRecReferrers = new DailyTotalStatsRecordBase();
						bCanAddToReferrerHosts = true;
					}
					totalRecReferrers.Sessions += item.Sessions;

					if (totalRecReferrers.Sessions == 0)
						bCanAddToReferrerHosts = false;

					if (bCanAddToReferrerHosts)
						htReferrerHosts[stHost] = totalRecReferrers;

					// A null result means the host is not a known search engine, and then neither
					// the engine nor the phrase totals are touched.
					SearchEngineInfo seInfo = searchEngines.LookupSearchEngine(stHost, query.details.AccuracyThreshold);
					if (seInfo != null)
					{
						bool bCanAddToSearchEngines = false;
						DailyTotalStatsRecordBase totalRecSE;
						if (htSearchEngines.ContainsKey(seInfo.Name))
							totalRecSE = (DailyTotalStatsRecordBase)htSearchEngines[seInfo.Name];
						else
						{
							totalRecSE = new DailyTotalStatsRecordBase();
							bCanAddToSearchEngines = true;
						}
						totalRecSE.Sessions += item.Sessions;

						if (totalRecSE.Sessions == 0)
							bCanAddToSearchEngines = false;

						if (bCanAddToSearchEngines)
							htSearchEngines[seInfo.Name] = totalRecSE;

						// The phrase is taken from the full referrer value, not from the host.
						// Unlike the host and engine tables, a phrase entry is stored as soon as
						// it is first seen, even before any sessions are added.
						string stSearchPhrase = seInfo.GetSearchPhrase(item.Value);
						if (stSearchPhrase.Length > 0)
						{
							DailyTotalStatsRecordBase totalRec = (DailyTotalStatsRecordBase)totalSearchPhrases[stSearchPhrase];
							if (totalRec == null)
							{
								totalRec = new DailyTotalStatsRecordBase();
								totalSearchPhrases[stSearchPhrase] = totalRec;
							}
							totalRec.Sessions += item.Sessions;
						}
					}
				}
			}

			// SortAndLimitDataTable reads topCount and orderByClause from the query, so these are
			// set just before each call. "Visits desc" stays in force for all three tables, and
			// only the limit changes: 10 hosts, 5 engines and 10 phrases.
			query.topCount = 10;
			query.qi.orderByClause = "Visits desc";
			CommonQueryFunctions cqf;
			cqf = new CommonQueryFunctions();
			// HashtableToDataTable is given the column name to use for the hashtable keys.
			DataTable dt = CommonQueryFunctions.HashtableToDataTable(htReferrerHosts, "ReferrerHost");
			ret.MultiResultTables["topreferrers"] = CommonQueryFunctions.SortAndLimitDataTable(dt, cqf, query);

			query.topCount = 5;
			cqf = new CommonQueryFunctions();
			dt = CommonQueryFunctions.HashtableToDataTable(htSearchEngines, "SearchEngineName");
			ret.MultiResultTables["searchengines"] = CommonQueryFunctions.SortAndLimitDataTable(dt, cqf, query);

			query.topCount = 10;
			cqf = new CommonQueryFunctions();
			dt = CommonQueryFunctions.HashtableToDataTable(totalSearchPhrases, "Phrase");
			ret.MultiResultTables["searchphrases"] = CommonQueryFunctions.SortAndLimitDataTable(dt, cqf, query);

			return;
		}

		/// <summary>
		/// Adds the "toppages" table, which totals hits, sessions and bandwidth per page over the
		/// date range. Records are keyed by their lowercased URI after default documents are
		/// trimmed, so "/Dir/Index.htm" and "/dir/index.htm" merge into one entry.
		/// </summary>
		public static void AddURIDataTables(Communication.StatsQuery query, ref QueryDataReturn ret)
		{
			string[] extensions = query.details.ExtensionPages;
			URIStatsItem usi = new URIStatsItem(query.details);
			Hashtable hash = CollectionsUtil.CreateCaseInsensitiveHashtable();
			TextStatsItemRecord rec;
			DailyTotalStatsRecordBase docInfo;

			string docName;
			string lowerDocname;
			bool isPage;

			for (DateTime dtDate = query.dateStart; dtDate <= query.dateEnd; dtDate = dtDate.AddDays(1))
			{
				try
				{
					// Clear resets the item before each day is opened. The finally block closes
					// the day's reader even if reading throws.
					usi.Clear();
					usi.OpenForReading(dtDate);

					while ((rec = (TextStatsItemRecord)usi.ReadOne()) != null)
					{
						docName = rec.Value;
						// Lowercasing before the extension test and before keying makes both the
						// matching and the totals ignore case.
						lowerDocname = docName.ToLower();


						// Check for default documents and remove filenames prior to document check
						lowerDocname = Hit.TrimDefaultDocuments(lowerDocname, query.details);

						// A record counts as a page when ExtensionPages is null, when its name
						// ends with any listed extension, or when Hit.IsDirectoryHit accepts it.
						isPage = false;

						// If no extensions are specified, then ignore only directory entries
						if (extensions == null)
							isPage = true;
						else
						{
							// The first extension that matches is enough, so the loop stops there.
							foreach (string ext in extensions)
							{
								// If ending with an extension, count as a "page"
								if (lowerDocname.EndsWithInvariant(ext))
								{
									isPage = true;
									break;
								}
							}
						}

						// Check to see if request was a directory
						if (!isPage && Hit.IsDirectoryHit(lowerDocname))
							isPage = true;

						// Add to counters
						if (isPage && rec.Hits + rec.Sessions + rec.Bandwidth > 0 && query.qi.ValuePassesWhere("uristemtext", lowerDocname))
						{
							docInfo = (DailyTotalStatsRecordBase)hash[lowerDocname];
							if (docInfo == null)
							{
								docInfo = new DailyTotalStatsRecordBase();
								hash[lowerDocname] = docInfo;
							}

							docInfo.Hits += rec.Hits;
							docInfo.Sessions += rec.Sessions;
							docInfo.Bandwidth += rec.Bandwidth;
						}
					}
				}
				finally
				{
					usi.CloseForReading();
				}
			}
			// This replaces the "Visits desc" ordering left on the query by the referrer method,
			// and ranks pages by hits with a limit of 10.
			query.topCount = 10;
			query.qi.orderByClause = "Hits desc";
			CommonQueryFunctions cqf = new CommonQueryFunctions();
			DataTable dt = CommonQueryFunctions.HashtableToDataTable(hash, "URIStemText");
			ret.MultiResultTables["toppages"] = CommonQueryFunctions.SortAndLimitDataTable(dt, cqf, query);

			return;

		}


		//Return a table with static details
		public static void fWelcomePage(Communication.StatsQuery query, ref QueryDataReturn ret)
		{
			// A one-row table that every helper below writes into. Columns added without a type
			// hold strings, and the totals are Int64. Each helper writes its own columns, and the
			// row is added to the table only after all of them have run.
			DataTable dt = new DataTable("results");

			//now add all the extra columns for the extra stats we need
			dt.Columns.Add("TopReferringSite");
			dt.Columns.Add("TopReferringURL");
			dt.Columns.Add("TopSearchEngine");
			dt.Columns.Add("TopBrowser");
			dt.Columns.Add("TopPlatform");
			dt.Columns.Add("TopAuthenticatedVisitor");
			dt.Columns.Add("TopEntryPage");
			dt.Columns.Add("TopExitPage");
			dt.Columns.Add("TotalUniqueVisitors", typeof(Int64));
			dt.Columns.Add("TotalHits", typeof(Int64));
			dt.Columns.Add("TotalViews", typeof(Int64));
			dt.Columns.Add("TotalBandwidth", typeof(Int64));
			dt.Columns.Add("TotalVisits", typeof(Int64));
			dt.Columns.Add("TotalDownloads", typeof(Int64));
			dt.Columns.Add("TotalRawBandwidth", typeof(Int64));

			DataRow dr = dt.NewRow();

			//fill in the proper items for the results

			fWelcomePage_Referrers(query, dr);
			fWelcomePage_UserAgents(query, dr);
			fWelcomePage_Usernames(query, dr);
			fWelcomePage_EntryPage(query, dr);
			fWelcomePage_ExitPage(query, dr);
			fWelcomePage_ClientIPStats(query, dr);
			fWelcomePage_ActivityStats(query, dr);
			fWelcomePage_PageStats(query, dr);


			dt.Rows.Add(dr);
			ret.TableData = dt;
		}


		//count the top referring site, search engine, and referring url
		//add it to the results row
		public static void fWelcomePage_Referrers(Communication.StatsQuery query, DataRow row)
		{
			// False is passed as the stats item's second argument, and all three tallies use
			// case-insensitive keys. Each referrer record adds its sessions to both the full-URL
			// tally and the host tally.
			ReferrerStatsItem rsi = new ReferrerStatsItem(query.details, false);

			Hashtable referrerHosts = CollectionsUtil.CreateCaseInsensitiveHashtable();
			Hashtable urlHashtable = CollectionsUtil.CreateCaseInsensitiveHashtable();
			Hashtable searchEngines = CollectionsUtil.CreateCaseInsensitiveHashtable();

			for (DateTime dtDate = query.dateStart; dtDate <= query.dateEnd; dtDate = dtDate.AddDays(1))
			{
				try
				{
					rsi.Clear();
					rsi.OpenForReading(dtDate);

					TextStatsItemRecord rec;
					string stHost;
					string stReferrer;
					string stSearchEngine;
					while ((rec = (TextStatsItemRecord)rsi.ReadOne()) != null)
					{
						stReferrer = rec.Value;
						stHost = StatsItemQuery.ParseHostName(stReferrer);
						// Because this is always empty, the searchEngines table never receives a
						// value, and TopSearchEngine is always "N/A".
						stSearchEngine = ""; //not implemented

						//filter the hosts and referrers by the passing where data
						foreach (WhereClause wc in query.qi.whereClauses)
						{
							// A referrer filter is tested against the full referrer value and a
							// referrerhost filter against the host. A failing value is replaced on both
							// fields with the marker, which the checks below then exclude.
							if (wc.Item.ToLower() == "referrer" || wc.Item.ToLower() == "referrerhost")
							{
								if (!wc.ValuePasses(wc.Item.ToLower() == "referrerhost" ? stHost : stReferrer))
								{
									stReferrer = "21C077A7A4A14016825A775187E5D0D0";
									stHost = "21C077A7A4A14016825A775187E5D0D0";
								}
							}
						}


						// A value replaced by the marker is skipped. An empty host is also
						// skipped, because AddValueToHashTable ignores zero-length keys.
						if (stReferrer != "21C077A7A4A14016825A775187E5D0D0")
							counterClass.AddValueToHashTable(urlHashtable, stReferrer, rec.Sessions);
						if (stHost != "21C077A7A4A14016825A775187E5D0D0")
							counterClass.AddValueToHashTable(referrerHosts, stHost, rec.Sessions);
						if (stSearchEngine != "")
							counterClass.AddValueToHashTable(searchEngines, stSearchEngine, rec.Sessions);
					}
				}
				finally
				{
					rsi.CloseForReading();
				}
			}

			//set the results in the row
			row["TopReferringSite"] = counterClass.GetLargestCounter(referrerHosts);
			row["TopReferringURL"] = counterClass.GetLargestCounter(urlHashtable);
			row["TopSearchEngine"] = counterClass.GetLargestCounter(searchEngines);
		}

		//count the top useragent
		//add it to the results row
		public static void fWelcomePage_UserAgents(Communication.StatsQuery query, DataRow row)
		{
			// Totals sessions per browser and per platform. User agents that MasterUserAgentList
			// cannot resolve, and those flagged as spiders, are skipped.
			UserAgentStatsItem usi = new UserAgentStatsItem(query.details);
			Hashtable browserCounters = CollectionsUtil.CreateCaseInsensitiveHashtable();
			Hashtable platformCounters = CollectionsUtil.CreateCaseInsensitiveHashtable();

			for (DateTime dtDate = query.dateStart; dtDate <= query.dateEnd; dtDate = dtDate.AddDays(1))
			{
				try
				{
					usi.Clear();
					usi.OpenForReading(dtDate);
					TextStatsItemRecord rec;
					string browser;
					string platform;
					UserAgentInfo uai;
					while ((rec = (TextStatsItemRecord)usi.ReadOne()) != null)
					{

						uai = MasterUserAgentList.instance.GetUserAgentInfo(rec.Value);
						//ignore spiders please
						if (uai != null && !uai.isSpider)
						{
							//wish we could make this more versitile
							bool browserOK = true;
							bool platformOK = true;
							// A failing useragent clause ends the loop and excludes the record from
							// both counts; browser and platform clauses are all checked.
							foreach (WhereClause wc in query.qi.whereClauses)
							{
								if (wc.Item.ToLower() == "useragent" && !wc.ValuePasses(rec.Value))
								{
									browserOK = false;
									platformOK = false;
									break;
								}
								//browser matches?
								if (wc.Item.ToLower() == "browser" && !wc.ValuePasses(uai.browser))
								{
									browserOK = false;
									continue;
								}
								//platform matches?
								if (wc.Item.ToLower() == "platform" && !wc.ValuePasses(uai.platform))
								{
									platformOK = false;
									continue;
								}
							}

							// The literal "Unknown" is excluded separately for browser and for
							// platform, so a record can still count toward one of them.
							if (uai.browser != "Unknown") //don't count unknowns
							{
								if (browserOK)
								{
									// Name and version are joined, and Trim removes the trailing
									// space when the version is empty; browser "B" with version ""
									// gives the key "B".
									browser = (uai.browser + " " + uai.browserversion).Trim();
									counterClass.AddValueToHashTable(browserCounters, browser, rec.Sessions);
								}
							}
							if (uai.platform != "Unknown") //don't count unknowns
							{
								if (platformOK)
								{
									platform = uai.platform;
									counterClass.AddValueToHashTable(platformCounters, platform, rec.Sessions);
								}
							}
						}
					}
				}
				finally
				{
					usi.CloseForReading();
				}
			}

			row["TopBrowser"] = counterClass.GetLargestCounter(browserCounters);
			row["TopPlatform"] = counterClass.GetLargestCounter(platformCounters);
		}


		//count the top username
		//add it to the results row
		public static void fWelcomePage_Usernames(Communication.StatsQuery query, DataRow row)
		{
			// Totals sessions per username. A failing username clause replaces the value with "No
			// Username", which is then excluded. As a result, a stored value that is literally "No
			// Username" is never counted, and empty usernames are dropped by AddValueToHashTable.
			UsernameStatsItem usi = new UsernameStatsItem(query.details);
			Hashtable username = CollectionsUtil.CreateCaseInsensitiveHashtable();

			for (DateTime dtDate = query.dateStart; dtDate <= query.dateEnd; dtDate = dtDate.AddDays(1))
			{
				try
				{
					usi.Clear();
					usi.OpenForReading(dtDate);
					TextStatsItemRecord rec;
					string stUser;
					while ((rec = (TextStatsItemRecord)usi.ReadOne()) != null)
					{
						stUser = rec.Value;
						//see if the user id name should be added to the stats
						foreach (WhereClause wc in query.qi.whereClauses)
						{
							if (wc.Item.ToLower() == "username" && !wc.ValuePasses(stUser))
							{
								stUser = "No Username";
							}
						}
						if (stUser != "No Username")
							counterClass.AddValueToHashTable(username, stUser, rec.Sessions);
					}
				}
				finally
				{
					usi.CloseForReading();
				}
			}

			//set the results in the row
			row["TopAuthenticatedVisitor"] = counterClass.GetLargestCounter(username);
		}

		//count the top entry page
		//add it to the results row
		public static void fWelcomePage_EntryPage(Communication.StatsQuery query, DataRow row)
		{
			// Totals sessions per entry page. Clauses on path, directory or uristemtext are tested
			// against the raw, case-preserved page value, and a failure blanks the value so it is
			// skipped.
			EntryPagesStatsItem eps = new EntryPagesStatsItem(query.details);
			Hashtable counter = CollectionsUtil.CreateCaseInsensitiveHashtable();

			for (DateTime dtDate = query.dateStart; dtDate <= query.dateEnd; dtDate = dtDate.AddDays(1))
			{
				try
				{
					eps.Clear();
					eps.OpenForReading(dtDate);
					TextStatsItemRecord rec;
					string stEntryPage;
					while ((rec = (TextStatsItemRecord)eps.ReadOne()) != null)
					{
						stEntryPage = rec.Value;
						//if this entry page matches the where clauses passed in
						foreach (WhereClause wc in query.qi.whereClauses)
						{
							if (wc.Item.ToLower() == "path" || wc.Item.ToLower() == "directory" || wc.Item.ToLower() == "uristemtext")
							{
								if (!wc.ValuePasses(stEntryPage))
									stEntryPage = "";
							}
						}
						if (stEntryPage != "")
							counterClass.AddValueToHashTable(counter, stEntryPage, rec.Sessions);
					}
				}
				finally
				{
					eps.CloseForReading();
				}
			}

			//set the results in the row
			row["TopEntryPage"] = counterClass.GetLargestCounter(counter);
		}

		//count the top exit page
		//add it to the results row
		public static void fWelcomePage_ExitPage(Communication.StatsQuery query, DataRow row)
		{
			// Does the same for exit pages, with the same three clause items and the same
			// blank-to-skip rule as the entry-page helper.
			ExitPagesStatsItem eps = new ExitPagesStatsItem(query.details);
			Hashtable counter = CollectionsUtil.CreateCaseInsensitiveHashtable();

			for (DateTime dtDate = query.dateStart; dtDate <= query.dateEnd; dtDate = dtDate.AddDays(1))
			{
				try
				{
					eps.Clear();
					eps.OpenForReading(dtDate);
					TextStatsItemRecord rec;
					string stExitPage;
					while ((rec = (TextStatsItemRecord)eps.ReadOne()) != null)
					{
						stExitPage = rec.Value;
						//if this exit page matches the where clauses passed in
						foreach (WhereClause wc in query.qi.whereClauses)
						{
							if (wc.Item.ToLower() == "path" || wc.Item.ToLower() == "directory" || wc.Item.ToLower() == "uristemtext")
							{
								if (!wc.ValuePasses(stExitPage))
									stExitPage = "";
							}
						}
						if (stExitPage != "")
							counterClass.AddValueToHashTable(counter, stExitPage, rec.Sessions);
					}
				}
				finally
				{
					eps.CloseForReading();
				}
			}

			//set the results in the row
			row["TopExitPage"] = counterClass.GetLargestCounter(counter);
		}

		/// <summary>
		/// Counts distinct ClientIP values across the whole range, so an address seen on several
		/// days counts once.
		/// </summary>
		public static void fWelcomePage_ClientIPStats(Communication.StatsQuery query, DataRow row)
		{
			ClientIPStatsItem csi = new ClientIPStatsItem(query.details);

			// Only the keys of this table matter, as a record of which addresses have already been
			// counted.
			Hashtable hash = new Hashtable();
			long iTotalUnique = 0;
			for (DateTime dtDate = query.dateStart; dtDate <= query.dateEnd; dtDate = dtDate.AddDays(1))
			{
				try
				{
					csi.Clear();
					csi.OpenForReading(dtDate);
					ClientIPStatsItemRecord rec;
					while ((rec = (ClientIPStatsItemRecord)csi.ReadOne()) != null)
					{
						bool passes = true;
						if (!hash.ContainsKey(rec.ClientIP))
						{
							if (passes)
							{
								hash[rec.ClientIP] = 1;
								iTotalUnique++;
							}
						}
					}
				}
				finally
				{
					csi.CloseForReading();
				}
			}

			row["TotalUniqueVisitors"] = iTotalUnique;
		}

		/// <summary>
		/// Sums the 24 hourly buckets of every day in the range into range-wide totals.
		/// </summary>
		public static void fWelcomePage_ActivityStats(Communication.StatsQuery query, DataRow row)
		{
			ActivityStatsItem asi;
			DateTime dt;
			long iTotalHits = 0;
			long iTotalPageViews = 0;
			long iTotalBandwidth = 0;
			long iTotalVisits = 0;
			long iTotalRawBandwidth = 0;

			asi = new ActivityStatsItem(query.details);

			for (dt = query.dateStart; dt <= query.dateEnd; dt = dt.AddDays(1))
			{
				asi.Load(dt);
				// Day of month is a zero-based array index so drop by one
				int day = dt.Day - 1;
				for (int i = 0; i < 24; i++)
				{
					iTotalHits = iTotalHits + asi.record.HourlyHits[day, i];
					iTotalPageViews = iTotalPageViews + asi.record.HourlyPageViews[day, i];
					iTotalBandwidth = iTotalBandwidth + asi.record.HourlyBandwidth[day, i];
					iTotalVisits = iTotalVisits + asi.record.HourlySessions[day, i];
					iTotalRawBandwidth = iTotalRawBandwidth + asi.record.HourlyRawBandwidth[day, i];
				}
			}
			row["TotalHits"] = iTotalHits;
			row["TotalViews"] = iTotalPageViews;
			// Bandwidth is converted to kilobytes once, on the range total, and then rounded to a
			// whole number. Math.Round uses banker's rounding by default, so 2.5 becomes 2 and 3.5
			// becomes 4.
			row["TotalBandwidth"] = Math.Round(MathFunctions.BytesToKBytes(iTotalBandwidth), 0);
			row["TotalVisits"] = iTotalVisits;
			row["TotalRawBandwidth"] = Math.Round(MathFunctions.BytesToKBytes(iTotalRawBandwidth), 0);
		}

		/// <summary>
		/// Sums hits, not sessions, for URIs that end with one of query.details.ExtensionDownloads.
		/// The test uses the lowercased URI.
		/// </summary>
		public static void fWelcomePage_PageStats(Communication.StatsQuery query, DataRow row)
		{
			URIStatsItem usi = new URIStatsItem(query.details);
			bool isDownload;
			string stURIStemText;
			long totalDownloads = 0;


			for (DateTime dtDate = query.dateStart; dtDate <= query.dateEnd; dtDate = dtDate.AddDays(1))
			{
				try
				{
					usi.Clear();
					usi.OpenForReading(dtDate);
					TextStatsItemRecord rec;
					while ((rec = (TextStatsItemRecord)usi.ReadOne()) != null)
					{

						stURIStemText = rec.Value.ToLower();
						isDownload = false;

						//is this a download page?
						foreach (string stDownload in query.details.ExtensionDownloads)
						{
							// The first extension that matches decides the record. The path-style
							// where clauses are then checked, and any failing clause clears
							// isDownload before the loop stops.
							if (stURIStemText.EndsWith(stDownload))
							{
								isDownload = true;
								foreach (WhereClause wc in query.qi.whereClauses)
								{
									if (wc.Item.ToLower() == "uristemtext" || wc.Item.ToLower() == "path" || wc.Item.ToLower() == "directory")
									{
										if (!wc.ValuePasses(stURIStemText))
											isDownload = false;
									}
								}
								break;
							}
						}

						if (isDownload)
							totalDownloads += rec.Hits;
					}
				}
				finally
				{
					usi.CloseForReading();
				}
			}
			row["TotalDownloads"] = totalDownloads;
		}


		/// <summary>
		/// A mutable box for a long. Because it is stored in the hashtables by reference, totals
		/// can be increased in place without storing the entry again.
		/// </summary>
		private class counterClass
		{
			public long Val;

			public counterClass(long newVal)
			{
				this.Val = newVal;
			}

			public counterClass()
			{
			}


			//returns the key of the largest counter
			public static string GetLargestCounter(System.Collections.Hashtable ht)
			{
				// The comparison is strictly greater than, so counts of zero or less never win and
				// "N/A" stays the result. Among equal counts the first key met wins, and that
				// follows Hashtable enumeration order, not insertion order; with {a:3, b:3} either
				// key may be returned.
				long iMax, iCount;
				string stRetVal = "N/A";

				iMax = 0;
				//find the biggest counter
				foreach (string stKey in ht.Keys)
				{
					iCount = ((counterClass)ht[stKey]).Val;
					if (iCount > iMax)
					{
						iMax = iCount;
						stRetVal = stKey;
					}
				}

				return stRetVal;
			}

			/// <summary>
			/// Zero-length keys are ignored, and key must not be null, because key.Length is read
			/// first. The first call for a key creates its counter, and later calls add to it:
			/// adding ("x", 2) and then ("x", 3) leaves Val at 5.
			/// </summary>
			public static void AddValueToHashTable(Hashtable ht, string key, long valueToAdd)
			{
				//add the value to the counter
				// Skip counters w/ key lengths of 0
				if (key.Length > 0)
				{
					// Hashtable's indexer returns null for a missing key, which is what marks a
					// key as new.
					counterClass cc = (counterClass)ht[key];
					if (cc == null)
					{
						ht[key] = new counterClass(valueToAdd);
					}
					else
					{
						cc.Val = cc.Val + valueToAdd;
					}
				}
			}
		}
	}
}
