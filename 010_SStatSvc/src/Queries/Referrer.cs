/*
 * Builds referrer report tables for a StatsQuery. It walks every day from dateStart to dateEnd
 * inclusive, loads that day's referrer records into a ReferrerStatsItem, and folds each record
 * into a Hashtable keyed by host, URI, search engine, phrase or keyword. A record counts only if
 * query.qi.ValuePassesWhere accepts it, and the table ends up as a DataTable on ret.TableData.
 * Most methods pass that table through CommonQueryFunctions.SortAndLimitDataTable, read the footer
 * from the same CommonQueryFunctions instance and set query.AlreadySorted. The engine-keyed phrase
 * and keyword methods build their rows directly and skip that step.
 */
using System;
using System.Collections;
using System.Collections.Specialized;
using System.Data;
using System.Web;

using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using SStatSvc.Stats;
using SStatSvc.Communication;
using SStatSvc.Config;

namespace SStatSvc.Queries
{
    public class Referrer
    {
        /// <summary>
        /// Key used in place of an empty host or URI, so visits with no referrer still get their
        /// own row and can still be matched by the where filter.
        /// </summary>
        public const string NOREFERRER = "21C077A7A4A14016825A775187E5D0D0";
        /// <summary>
        /// Separators used to break a search phrase into keywords; a run of separators yields empty
        /// pieces, which the keyword methods discard by length.
        /// </summary>
        private static char[] KeywordSplits = { ' ', '+', ',', ';', '&', '"', '?' };

        /// <summary>
        /// Accumulator for one phrase or keyword row: Sessions is summed across all matching
        /// records and days, while Engine and Keyword keep the values from the first record that
        /// created the entry.
        /// </summary>
        protected class SearchEngineQueryReturnItem
        {
            public long Sessions;
            public string Engine = "";
            public string Keyword = "";
        }

        /// <summary>
        /// Every member is static; the private constructor stops the class from being instantiated.
        /// </summary>
        private Referrer()
        {
			
        }

        /// <summary>
        /// Sums visits and extra hits per referring host over the date range. Hosts come from
        /// StatsItemQuery.ParseHostName with one trailing slash or backslash removed, so "a.com/"
        /// and "a.com" share a row, and an empty host becomes NOREFERRER. Remove0Visits and
        /// Remove0Hits drop rows whose Sessions or Hits total is zero after all days are summed.
        /// </summary>
        public static void fReferrerHosts(StatsQuery query, ref QueryDataReturn ret, bool Remove0Visits, bool Remove0Hits) 
        {
            ReferrerStatsItem item = new ReferrerStatsItem(query.details, !query.details.IgnoreCase);

            DateTime date;
            Hashtable OutputHT = new Hashtable();
            DailyTotalStatsRecordBase data;
            // Inclusive day-by-day loop; if dateStart is after dateEnd, no day is loaded and
            // OutputHT stays empty.
            for(date = query.dateStart; date <= query.dateEnd; date = date.AddDays(1.0))
            {
                item.Load(date);

                foreach (TextStatsItemRecord record in item.WrapperLookup.Values)
                {
                    string hostname = StatsItemQuery.ParseHostName(record.Value);

                    if (hostname.EndsWith("/") || hostname.EndsWith("\\"))
                    {
                        // A lone "/" is kept rather than reduced to an empty string, and only one
                        // character is trimmed: "a.com/" becomes "a.com", "a.com//" becomes
                        // "a.com/", and "/" stays "/".
                        if (hostname.Length > 1)
                        {
                            hostname = hostname.Substring(0,hostname.Length - 1);
                        }
                    }

                    if (hostname.Length == 0)
                    {
                        hostname = NOREFERRER;
                    }

                    // The filter sees the normalised host, including NOREFERRER for empty ones.
                    if (query.qi.ValuePassesWhere("referrerhost", hostname))
                    {
                        // addflag marks an entry created for this record. That entry is stored
                        // only after the totals are added and only if its Sessions total is
                        // non-zero. A host first seen with zero sessions is therefore not stored,
                        // and a later record for it starts from a fresh accumulator.
                        bool addflag = false;

                        if (OutputHT.ContainsKey(hostname))
                        {
                            data = (DailyTotalStatsRecordBase)OutputHT[hostname];
                        }
                        else
                        {
                            data = new DailyTotalStatsRecordBase();
                            
                            addflag = true;
                        }

                        data.Sessions += record.Sessions;

                        // Only hits beyond the session count are added: Hits 5 with Sessions 2
                        // adds 3, while Hits 2 with Sessions 2 adds nothing.
                        if (record.Hits > record.Sessions)
                        {
                            data.Hits += (record.Hits - record.Sessions);
                        }

                        if (data.Sessions == 0)
                        {
                            addflag = false;
                        }

                        if (addflag)
                        {
                            OutputHT[hostname] = data;
                        }

                    }
                }
            }

            if (Remove0Visits || Remove0Hits)
            {
                // Keys are copied first because removing entries from a Hashtable while
                // enumerating its Keys would invalidate the enumerator.
                ArrayList remove_keys = new ArrayList(OutputHT.Keys);

                foreach (string key in remove_keys)
                {
                    data = (DailyTotalStatsRecordBase)OutputHT[key];
                    
                    if (Remove0Visits && data.Sessions == 0)
                    {
                        OutputHT.Remove(key);
                    }

                    // If the visits test already removed this key, this Remove does nothing, since
                    // Hashtable.Remove ignores missing keys.
                    if (Remove0Hits && data.Hits == 0)
                    {
                        OutputHT.Remove(key);
                    }
                }

                remove_keys.Clear();
            }

            // cqf is handed to SortAndLimitDataTable and is then asked for the footer, so both
            // calls use the one instance, in that order.
            CommonQueryFunctions cqf = new CommonQueryFunctions();

            DataTable TableData = CommonQueryFunctions.HashtableToDataTable(OutputHT, "ReferrerHost");
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(TableData, cqf, query);
            ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }

        /// <summary>
        /// Same aggregation as fReferrerHosts, but keyed by the whole referrer value, lowercased.
        /// Everything from the first '?' is cut off unless IncludeQueryStrings is true. Entries are
        /// stored as soon as they are created, so unlike the host query a URI with zero sessions
        /// still gets a row unless Remove0Visits is set.
        /// </summary>
        public static void fReferrerURIs(StatsQuery query, ref QueryDataReturn ret, bool IncludeQueryStrings, bool Remove0Visits, bool Remove0Hits) 
        {
            ReferrerStatsItem item = new ReferrerStatsItem(query.details, !query.details.IgnoreCase);

            DateTime date;
            Hashtable OutputHT = new Hashtable(); //Table of DailyTotalStatsRecordBase
            DailyTotalStatsRecordBase data;

            for(date = query.dateStart; date <= query.dateEnd; date = date.AddDays(1.0))
            {
                item.Load(date);

                foreach (TextStatsItemRecord record in item.WrapperLookup.Values)
                {
                    string refwostring;

                    if (IncludeQueryStrings)
                    {
                        refwostring = record.Value;
                    }
                    else
                    {
                        // Split('?')[0] keeps the text before the first '?', so "a.com/s?q=x"
                        // becomes "a.com/s"; a value with no '?' comes back whole.
                        refwostring = record.Value.Split('?')[0];
                    }

                    if (refwostring.EndsWith("/") || refwostring.EndsWith("\\"))
                    {
                        if (refwostring.Length > 1)
                        {
                            refwostring = refwostring.Substring(0, refwostring.Length - 1);
                        }
                    }

                    // Lowercasing happens after the slash trim, so "A.com/X/" and "a.com/x" merge
                    // into one key.
                    string refwostring_toLower = refwostring.ToLower();

                    if (refwostring_toLower.Length == 0)
                    {
                        refwostring_toLower = NOREFERRER;
                    }

                    if (query.qi.ValuePassesWhere("referrerhost", refwostring_toLower))
                    {
                        // The Hashtable indexer returns null for a missing key, which signals that
                        // a new accumulator must be created and stored.
                        data = (DailyTotalStatsRecordBase)OutputHT[refwostring_toLower];

                        if (data == null)
                        {
                            data = new DailyTotalStatsRecordBase();

                            OutputHT[refwostring_toLower] = data;
                        }

                        data.Sessions += record.Sessions;

                        if (record.Hits > record.Sessions)
                        {
                            data.Hits += (record.Hits - record.Sessions);
                        }
                    }
                }
            }

            if (Remove0Visits || Remove0Hits)
            {
                ArrayList remove_keys = new ArrayList(OutputHT.Keys);

                foreach (string key in remove_keys)
                {
                    data = (DailyTotalStatsRecordBase)OutputHT[key];

                    if (Remove0Visits && data.Sessions == 0)
                    {
                        OutputHT.Remove(key);
                    }

                    if (Remove0Hits && data.Hits == 0)
                    {
                        OutputHT.Remove(key);
                    }
                }

                remove_keys.Clear();
            }

            CommonQueryFunctions cqf = new CommonQueryFunctions();

            DataTable TableData = CommonQueryFunctions.HashtableToDataTable(OutputHT, "ReferrerHost");
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(TableData, cqf, query);
            ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }

        /// <summary>
        /// Counts visits per search engine name. Each record's host is matched against a
        /// SearchEngineList using query.details.AccuracyThreshold, and records with no match are
        /// skipped. Only Sessions is summed here; hits are not.
        /// </summary>
        public static void fReferrerSearchEngines(StatsQuery query, ref QueryDataReturn ret)  
        {
            SearchEngineList se_list = new SearchEngineList();

            ReferrerStatsItem item = new ReferrerStatsItem(query.details, !query.details.IgnoreCase);

            DateTime date;
            Hashtable OutputHT = new Hashtable(); //Hashtable of DailyTotalStatsRecordBase
            for(date = query.dateStart; date <= query.dateEnd; date = date.AddDays(1.0))
            {
                item.Load(date);

                foreach (TextStatsItemRecord record in item.WrapperLookup.Values)
                {
                    SearchEngineInfo sei = se_list.LookupSearchEngine(StatsItemQuery.ParseHostName(record.Value), query.details.AccuracyThreshold);

                    if (sei != null && query.qi.ValuePassesWhere("searchenginename", sei.Name))
                    {
                        DailyTotalStatsRecordBase TempRec;

                        bool addflag = false;

                        if (OutputHT.ContainsKey(sei.Name))
                        {
                            TempRec = (DailyTotalStatsRecordBase)OutputHT[sei.Name];
                        }
                        else
                        {
                            TempRec = new DailyTotalStatsRecordBase();

                            addflag = true;
                        }

                        TempRec.Sessions += record.Sessions;

                        // Unlike the host query there is no zero-session check, so every matched
                        // engine that passes the filter gets a row.
                        if (addflag)
                        {
                            OutputHT[sei.Name] = TempRec;
                        }
                    }
                }
            }
            
            CommonQueryFunctions cqf = new CommonQueryFunctions();

            DataTable TableData = CommonQueryFunctions.HashtableToDataTable(OutputHT, "SearchEngineName");
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(TableData, cqf, query);
            ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }

        /// <summary>
        /// Counts visits per engine-and-phrase pair, with the phrase taken by the matched engine's
        /// GetSearchPhrase from the full referrer value. Records with an empty phrase are skipped.
        /// The rows go straight to ret.TableData without the sort and limit step, so FooterData and
        /// AlreadySorted are left unchanged.
        /// </summary>
        public static void fReferrerSearchEnginePhrases(StatsQuery query, ref QueryDataReturn ret) 
        {
            ReferrerStatsItem item = new ReferrerStatsItem(query.details, !query.details.IgnoreCase);

            DateTime date;
            // Case-insensitive keys make "Eng|Cheap Shoes" and "eng|cheap shoes" one entry, which
            // keeps the casing of whichever record arrived first.
            Hashtable ht = CollectionsUtil.CreateCaseInsensitiveHashtable(); //Hashtable of SearchEngineQueryReturnItem
            SearchEngineQueryReturnItem data;

            DataTable ret_datatable;
            DataRow newrow;

            SearchEngineList se_list = new SearchEngineList();
            for(date = query.dateStart; date <= query.dateEnd; date = date.AddDays(1.0))
            {
                item.Load(date);

                foreach (TextStatsItemRecord record in item.WrapperLookup.Values)
                {
                    string refString = record.Value;
                    SearchEngineInfo sei = se_list.LookupSearchEngine(StatsItemQuery.ParseHostName(refString), query.details.AccuracyThreshold);

                    if (sei != null && query.qi.ValuePassesWhere("searchenginename", sei.Name))
                    {
                        string keyword = sei.GetSearchPhrase(refString);

                        if ((keyword.Length > 0) && (query.qi.ValuePassesWhere("phrase", keyword)))
                        {
                            // The '|' joins engine and phrase, so the same phrase on two engines
                            // stays in two rows, for example "E1|shoes" and "E2|shoes".
                            string putString = sei.Name + "|" + keyword;

                            data = (SearchEngineQueryReturnItem)ht[putString];

                            if (data == null)
                            {
                                data = new SearchEngineQueryReturnItem();
                                data.Engine = sei.Name;
                                data.Keyword = keyword;

                                ht[putString] = data;
                            }
                            
                            data.Sessions += record.Sessions;
                        }
                    }
                }
            }

            ret_datatable = new DataTable("results");

            ret_datatable.Columns.Add("SearchEngineName");
            ret_datatable.Columns.Add("Phrase");
            ret_datatable.Columns.Add("Visits", typeof(long));

            foreach(string Key in ht.Keys)
            {
                data = (SearchEngineQueryReturnItem)(ht[Key]);

                newrow = ret_datatable.NewRow();

                newrow[0] = data.Engine;
                newrow[1] = data.Keyword;
                // A row whose total is zero sessions is reported as 1 visit, so every listed
                // phrase shows at least one.
                if (data.Sessions == 0L)
                {
                    data.Sessions = 1L;
                }

                newrow[2] = data.Sessions;

                ret_datatable.Rows.Add(newrow);
            }

            ret.TableData = ret_datatable;
        }

        /// <summary>
        /// Like the phrase query, but each phrase is split on KeywordSplits and each word counts
        /// separately for its engine. For the phrase "red+shoes and boots", the words red, shoes
        /// and boots each get that record's sessions, "and" is dropped, and empty pieces are
        /// skipped. This table is also returned unsorted and with no footer.
        /// </summary>
        public static void fReferrerSearchEngineKeywords(StatsQuery query, ref QueryDataReturn ret) 
        {
            ReferrerStatsItem item = new ReferrerStatsItem(query.details, !query.details.IgnoreCase);

            DateTime date;
            Hashtable ht = CollectionsUtil.CreateCaseInsensitiveHashtable(); //Hashtable of SearchEngineQueryReturnItem
            SearchEngineQueryReturnItem data;

            DataTable ret_datatable;
            DataRow newrow;

            SearchEngineList se_list = new SearchEngineList();
            for(date = query.dateStart; date <= query.dateEnd; date = date.AddDays(1.0))
            {
                item.Load(date);

                foreach (TextStatsItemRecord record in item.WrapperLookup.Values)
                {
                    string refString = record.Value;
                    SearchEngineInfo sei = se_list.LookupSearchEngine(StatsItemQuery.ParseHostName(refString), query.details.AccuracyThreshold);
                    if (sei != null && query.qi.ValuePassesWhere("searchenginename", sei.Name))
                    {
                        string kwstring = sei.GetSearchPhrase(refString);

						if (kwstring.Length > 0) 
						{
							foreach (string keyword in kwstring.Split(KeywordSplits)) 
							{
								// The where filter runs before the stop-word and length tests, so
								// it also sees empty pieces and the words "or" and "and".
								if (query.qi.ValuePassesWhere("keyword", keyword)
									&& keyword.ToLower() != "or"
									&& keyword.ToLower() != "and"
									&& keyword.Length > 0
									)
								{
									// The key uses the lowercased word, while Keyword keeps the
									// casing of the first record seen for it.
									string putString = sei.Name + "|" + keyword.ToLower();

									data = (SearchEngineQueryReturnItem)ht[putString];

									if (data == null)
									{
										data = new SearchEngineQueryReturnItem();
										data.Engine = sei.Name;
										data.Keyword = keyword;

										ht[putString] = data;
									}
                            
									data.Sessions += record.Sessions;
								}
							}
						}
                    }
                }
            }

            ret_datatable = new DataTable("results");

            ret_datatable.Columns.Add("SearchEngineName");
            ret_datatable.Columns.Add("Keyword");
            ret_datatable.Columns.Add("Visits", typeof(long));

            foreach(string Key in ht.Keys)
            {
                data = (SearchEngineQueryReturnItem)(ht[Key]);

                newrow = ret_datatable.NewRow();

                newrow[0] = data.Engine;
                newrow[1] = data.Keyword;
                if (data.Sessions == 0L)
                {
                    data.Sessions = 1L;
                }

                newrow[2] = data.Sessions;

                ret_datatable.Rows.Add(newrow);
            }

            ret.TableData = ret_datatable;
        }

        /// <summary>
        /// Counts visits per search phrase across all engines together. The key is the phrase
        /// alone, so the same phrase from two engines shares one row, and only the first engine's
        /// name is kept and never output. No engine-name filter is applied here, only the phrase
        /// filter.
        /// </summary>
        public static void fReferrerSearchEnginePhrasesNoEngines(StatsQuery query, ref QueryDataReturn ret)
        {
			try 
			{
				SearchEngineList se_list = new SearchEngineList();

				ReferrerStatsItem item = new ReferrerStatsItem(query.details, !query.details.IgnoreCase);

				DateTime date;
				Hashtable ht = CollectionsUtil.CreateCaseInsensitiveHashtable(); //Hashtable of SearchEngineQueryReturnItem
				SearchEngineQueryReturnItem data;

				DataTable ret_datatable;
				DataRow newrow;

				for(date = query.dateStart; date <= query.dateEnd; date = date.AddDays(1.0))
				{
					item.Load(date);

					foreach (TextStatsItemRecord record in item.WrapperLookup.Values)
					{
						string refString = record.Value;
						SearchEngineInfo sei = se_list.LookupSearchEngine(StatsItemQuery.ParseHostName(refString), query.details.AccuracyThreshold);
						if (sei != null)
						{
							string keyword = sei.GetSearchPhrase(refString);

							if (keyword.Length > 0 && query.qi.ValuePassesWhere("phrase", keyword))
							{
								data = (SearchEngineQueryReturnItem)ht[keyword];

								if (data == null)
								{
									data = new SearchEngineQueryReturnItem();
									data.Engine = sei.Name;
									data.Keyword = keyword;

									ht[keyword] = data;
								}
                            
								data.Sessions += record.Sessions;
							}
						}
					}
				}

				ret_datatable = new DataTable("results");

				ret_datatable.Columns.Add("Phrase");
				ret_datatable.Columns.Add("Visits", typeof(long));

				foreach(string Key in ht.Keys)
				{
					data = (SearchEngineQueryReturnItem)(ht[Key]);

					newrow = ret_datatable.NewRow();

					newrow[0] = data.Keyword;
					// As in the engine-keyed queries, a zero total is shown as 1 visit.
					if (data.Sessions == 0L)
					{
						data.Sessions = 1L;
					}

					newrow[1] = data.Sessions;

					ret_datatable.Rows.Add(newrow);
				}

				CommonQueryFunctions cqf = new CommonQueryFunctions();

				ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(ret_datatable, cqf, query);

				ret.FooterData = cqf.FinalizeAndRetrieveTable();
                query.AlreadySorted = true;
			}
			catch(Exception) 
			{
				throw;
			}
		}

        /// <summary>
        /// Keyword counterpart of fReferrerSearchEnginePhrasesNoEngines: each phrase is split on
        /// KeywordSplits and words are keyed without the engine. There is no empty-phrase check
        /// before splitting. An empty string splits into one empty piece, which the length test
        /// then discards.
        /// </summary>
        public static void fReferrerSearchEngineKeywordsNoEngines(StatsQuery query, ref QueryDataReturn ret) 
        {
            SearchEngineList se_list = new SearchEngineList();

            ReferrerStatsItem item = new ReferrerStatsItem(query.details, !query.details.IgnoreCase);

            DateTime date;
            Hashtable ht = CollectionsUtil.CreateCaseInsensitiveHashtable(); //Hashtable of SearchEngineQueryReturnItem
            SearchEngineQueryReturnItem data;

            DataTable ret_datatable;
            DataRow newrow;

            for(date = query.dateStart; date <= query.dateEnd; date = date.AddDays(1.0))
            {
                item.Load(date);

                foreach (TextStatsItemRecord record in item.WrapperLookup.Values)
                {
                    string refString = record.Value;
                    SearchEngineInfo sei = se_list.LookupSearchEngine(StatsItemQuery.ParseHostName(refString), query.details.AccuracyThreshold);
                    if (sei != null)
                    {
                        string kwstring = sei.GetSearchPhrase(refString);

                        foreach (string keyword in kwstring.Split(KeywordSplits))
                        {
							if (query.qi.ValuePassesWhere("keyword", keyword)
								&& keyword.ToLower() != "or"
								&& keyword.ToLower() != "and"
								&& keyword.Length > 0
								) 
							{
								// Keys are the word as written; the case-insensitive table still
								// merges "Shoes" and "shoes" into one row, shown with the first
								// casing seen.
								data = (SearchEngineQueryReturnItem)ht[keyword];

								if (data == null)
								{
									data = new SearchEngineQueryReturnItem();
									data.Engine = sei.Name;
									data.Keyword = keyword;

									ht[keyword] = data;
								}
                            
								data.Sessions += record.Sessions;
							}
                        }
                    }
                }
            }

            ret_datatable = new DataTable("results");

            ret_datatable.Columns.Add("Keyword");
            ret_datatable.Columns.Add("Visits", typeof(long));

            foreach(string Key in ht.Keys)
            {
                data = (SearchEngineQueryReturnItem)(ht[Key]);

                newrow = ret_datatable.NewRow();

                newrow[0] = data.Keyword;
                if (data.Sessions == 0L)
                {
                    data.Sessions = 1L;
                }

                newrow[1] = data.Sessions;

                ret_datatable.Rows.Add(newrow);
            }

            // Sorting and limiting run after the zero-to-one adjustment, so adjusted rows sort as
            // 1 visit.
            CommonQueryFunctions cqf = new CommonQueryFunctions();

            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(ret_datatable, cqf, query);

            ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }
    }
 

}
