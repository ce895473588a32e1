/*
 * Builds user-agent report tables for a StatsQuery: full agent strings, platforms, browsers,
 * browsers with versions, and spiders. fUserAgents takes a prebuilt Hashtable from
 * query.GetTextStatsItemHT. Each other method reads every day from dateStart to dateEnd inclusive
 * with Clear, OpenForReading, ReadOne until null, and CloseForReading in a finally block. Each
 * record's value is parsed through the shared MasterUserAgentList.instance, filtered with
 * query.qi.ValuePassesWhere and summed into a Hashtable of DailyTotalStatsRecordBase. Every result
 * is sorted and limited through CommonQueryFunctions, with the footer taken from the same instance
 * and query.AlreadySorted set.
 */
using System;
using System.Data;
using System.Collections;
using SStatSvc.Communication;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using SStatSvc.Stats;
using SStatSvc.Config;
using System.Data.OleDb;

namespace SStatSvc.Queries
{
	public class UserAgent
	{
		/// <summary>
		/// Written as both browser and platform for agents flagged isSpider in the platform,
		/// browser and versioned-browser queries, so all spiders fold into one row there.
		/// </summary>
		public const string SPIDER_ID = "41406E01F8614e7eB2AE456551D96204";
		/// <summary>
		/// Shown as the user-agent text when the stored key is empty; it is also passed to
		/// GetTextStatsItemHT.
		/// </summary>
		public const string NOAGENT_ID = "49DF74070B8A4afc9BDEDFF2A48E5451";

		private UserAgent()
		{
		}

		/// <summary>
		/// Lists each distinct user-agent string with its visits and the browser, version and
		/// platform parsed from that string.
		/// </summary>
		public static void fUserAgents(StatsQuery query, ref QueryDataReturn ret)
		{
			UserAgentStatsItem item = new UserAgentStatsItem(query.details);

			Hashtable HashTable = query.GetTextStatsItemHT(item, "useragent", NOAGENT_ID);

			DailyTotalStatsRecordBase data;
			UserAgentInfo UserAgentInfo;

            DataTable ret_datatable = new DataTable("results");

            ret_datatable.Columns.Add("UserAgent");
            ret_datatable.Columns.Add("Visits", typeof(long));
            ret_datatable.Columns.Add("Browser");
            ret_datatable.Columns.Add("Version");
            ret_datatable.Columns.Add("Platform");

            DataRow newrow;

            foreach(string Key in HashTable.Keys)
            {
                data = (DailyTotalStatsRecordBase)(HashTable[Key]);
                UserAgentInfo = MasterUserAgentList.instance.GetUserAgentInfo(Key);

                newrow = ret_datatable.NewRow();

                if (Key.Length == 0) {
                    newrow[0] = NOAGENT_ID;
                } else {
                    // A '+' in the stored string is shown as a space, so "Agent/1.0+(X)" becomes
                    // "Agent/1.0 (X)".
                    newrow[0] = Key.Replace('+', ' ');
                }

                // A row with page views but no sessions is reported as 1 visit; a row with neither
                // stays at 0.
                if (data.Sessions == 0 && data.PageViews > 0) 
                {
                    data.Sessions = 1;
                }

                newrow[1] = data.Sessions;
                newrow[2] = UserAgentInfo.browser;
                newrow[3] = UserAgentInfo.browserversion;
                newrow[4] = UserAgentInfo.platform;

                ret_datatable.Rows.Add(newrow);
            }

			CommonQueryFunctions cqf = new CommonQueryFunctions();

			ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(ret_datatable, cqf, query);
			ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
		}

		/// <summary>
		/// Sums sessions, hits, page views and bandwidth per platform. Spiders are folded into
		/// SPIDER_ID before the platform filter runs, so for them the filter sees SPIDER_ID rather
		/// than the parsed platform.
		/// </summary>
		public static void fPlatforms(StatsQuery query, ref QueryDataReturn ret)
		{
            UserAgentStatsItem item = new UserAgentStatsItem(query.details);

			Hashtable OutputHT = new Hashtable();

			DailyTotalStatsRecordBase data;
			
			for (DateTime date = query.dateStart; date <= query.dateEnd; date = date.AddDays(1.0))
			{
				try
				{
					// Clear runs before each day is opened, and the finally block closes that
					// day's reader even if ReadOne or the sums throw.
					item.Clear();
					item.OpenForReading(date);

					string ReadRef;
					UserAgentInfo ref_useragentinfo;

					TextStatsItemRecord record;
					while ((record = (TextStatsItemRecord)item.ReadOne()) != null)
					{
						ReadRef = record.Value;
						ref_useragentinfo = MasterUserAgentList.instance.GetUserAgentInfo(ReadRef);

						//If the user agent was parsed as a bot, lump it in with the old Spider ID
						if (ref_useragentinfo.isSpider)
						{
							ref_useragentinfo = ref_useragentinfo.ShallowCopy(); //Create a copy to avoid modifying the original
							ref_useragentinfo.browser = SPIDER_ID;
							ref_useragentinfo.browserversion = "";
							ref_useragentinfo.isSpider = true;
							ref_useragentinfo.platform = SPIDER_ID;
						}


						if (query.qi.ValuePassesWhere("platform", ref_useragentinfo.platform)) 
						{
							// This remap runs after the filter, so the where clause tests the
							// platform value before it is replaced. Records with either value end
							// up in the row keyed by the second one.
							if (ref_useragentinfo.platform == "BC64A5A6276440f6AF7830FA776D157C") {
								ref_useragentinfo = ref_useragentinfo.ShallowCopy(); //Create a copy to avoid modifying the original
								ref_useragentinfo.platform = "32AAA9623EC348afB5AF8ECE5B7D452D";
							}

							data = (DailyTotalStatsRecordBase)OutputHT[ref_useragentinfo.platform];

							if (data == null) 
							{
								data = new DailyTotalStatsRecordBase();
								OutputHT[ref_useragentinfo.platform] = data;
							}

							data.Sessions += record.Sessions;
							data.Hits += record.Hits;
							data.PageViews += record.PageViews;
							data.Bandwidth += record.Bandwidth;
						}
					}
				}
				finally
				{
					item.CloseForReading();
				}
			}

			CommonQueryFunctions cqf = new CommonQueryFunctions();

			DataTable TableData = CommonQueryFunctions.HashtableToDataTable(OutputHT, "Platform");
			ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(TableData, cqf, query);
			ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
		}

		/// <summary>
		/// Same as fPlatforms but grouped by browser name, with the same spider folding before the
		/// filter and the same remap applied to the browser value after it.
		/// </summary>
		public static void fBrowsers(StatsQuery query, ref QueryDataReturn ret)
		{
			UserAgentStatsItem item = new UserAgentStatsItem(query.details);

			Hashtable OutputHT = new Hashtable();

			DailyTotalStatsRecordBase data;

			for(DateTime date = query.dateStart; date <= query.dateEnd; date = date.AddDays(1.0))
			{
				try
				{
					item.Clear();
					item.OpenForReading(date);

					string ReadRef;
					UserAgentInfo ref_useragentinfo;

					TextStatsItemRecord record;
					while ((record = (TextStatsItemRecord)item.ReadOne()) != null)
					{
						ReadRef = record.Value;
						ref_useragentinfo = MasterUserAgentList.instance.GetUserAgentInfo(ReadRef);

						//If the user agent was parsed as a bot, lump it in with the old Spider ID
						if (ref_useragentinfo.isSpider)
						{
							ref_useragentinfo = ref_useragentinfo.ShallowCopy(); //Create a copy to avoid modifying the original
							ref_useragentinfo.browser = SPIDER_ID;
							ref_useragentinfo.browserversion = "";
							ref_useragentinfo.isSpider = true;
							ref_useragentinfo.platform = SPIDER_ID;
						}

						if (query.qi.ValuePassesWhere("browser", ref_useragentinfo.browser))
						{
							if (ref_useragentinfo.browser == "BC64A5A6276440f6AF7830FA776D157C") {
								ref_useragentinfo = ref_useragentinfo.ShallowCopy(); //Create a copy to avoid modifying the original
								ref_useragentinfo.browser = "32AAA9623EC348afB5AF8ECE5B7D452D";
							}

							data = (DailyTotalStatsRecordBase)OutputHT[ref_useragentinfo.browser];

							if (data == null) 
							{
								data = new DailyTotalStatsRecordBase();
								OutputHT[ref_useragentinfo.browser] = data;
							}

							data.Sessions += record.Sessions;
							data.Hits += record.Hits;
							data.PageViews += record.PageViews;
							data.Bandwidth += record.Bandwidth;
						}
					}
				}
				finally
				{
					item.CloseForReading();
				}
			}

			CommonQueryFunctions cqf = new CommonQueryFunctions();

			DataTable TableData = CommonQueryFunctions.HashtableToDataTable(OutputHT, "Browser");
			ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(TableData, cqf, query);
			ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }

		/// <summary>
		/// Groups by browser, version and spider flag. Unlike fBrowsers, the browser and version
		/// filters test the parsed values before spider folding. Spiders are therefore filtered
		/// under their own names and then counted under SPIDER_ID with an empty version.
		/// </summary>
		public static void fBrowsersWithVersion(StatsQuery query, ref QueryDataReturn ret)
		{
			UserAgentStatsItem item = new UserAgentStatsItem(query.details);

			Hashtable ht = new Hashtable();

			DailyTotalStatsRecordBase data;
			
			for(DateTime date = query.dateStart; date <= query.dateEnd; date = date.AddDays(1.0))
			{
				try
				{
					item.Clear();
					item.OpenForReading(date);

					string ReadRef;
					UserAgentInfo ref_useragentinfo;

					TextStatsItemRecord record;
					while ((record = (TextStatsItemRecord)item.ReadOne()) != null)
					{
						ReadRef = record.Value;
						ref_useragentinfo = MasterUserAgentList.instance.GetUserAgentInfo(ReadRef);

						if (query.qi.ValuePassesWhere("browser", ref_useragentinfo.browser) &&
							query.qi.ValuePassesWhere("version", ref_useragentinfo.browserversion))
						{
							//If the user agent was parsed as a bot, lump it in with the old Spider ID
							if (ref_useragentinfo.isSpider)
							{
								ref_useragentinfo = ref_useragentinfo.ShallowCopy(); //Create a copy to avoid modifying the original
								ref_useragentinfo.browser = SPIDER_ID;
								ref_useragentinfo.browserversion = "";
								ref_useragentinfo.isSpider = true;
								ref_useragentinfo.platform = SPIDER_ID;
							}

							if (ref_useragentinfo.browser == "BC64A5A6276440f6AF7830FA776D157C") {
								ref_useragentinfo = ref_useragentinfo.ShallowCopy(); //Create a copy to avoid modifying the original
								ref_useragentinfo.browser = "32AAA9623EC348afB5AF8ECE5B7D452D";
							}

							// The isSpider part is never shown but keeps spider and non-spider
							// entries apart. A key "X|5.0|False" yields Browser "X", Version "5.0"
							// and BrowserPlusVersion "X 5.0".
							string browser_id = ref_useragentinfo.browser + "|" + ref_useragentinfo.browserversion + "|" + ref_useragentinfo.isSpider.ToString();
							data = (DailyTotalStatsRecordBase)ht[browser_id];

							if (data == null) 
							{
								data = new DailyTotalStatsRecordBase();
								ht[browser_id] = data;
							}

							data.Sessions += record.Sessions;
							data.Hits += record.Hits;
							data.PageViews += record.PageViews;
							data.Bandwidth += record.Bandwidth;
						}
					}
				}
				finally
				{
					item.CloseForReading();
				}
			}
            
            DataTable ret_datatable = new DataTable("results");

            ret_datatable.Columns.Add("Browser");
            ret_datatable.Columns.Add("Version");
            ret_datatable.Columns.Add("Visits", typeof(long));
            ret_datatable.Columns.Add("Views", typeof(long));
            ret_datatable.Columns.Add("Hits", typeof(long));
            ret_datatable.Columns.Add("Bandwidth", typeof(double));
            ret_datatable.Columns.Add("BrowserPlusVersion");
            DataRow newrow;

            foreach(string Key in ht.Keys)
            {
                data = (DailyTotalStatsRecordBase)(ht[Key]);
                    
                newrow = ret_datatable.NewRow();

                newrow[0] = Key.Split('|')[0];
                newrow[1] = Key.Split('|')[1];

                if (data.Sessions == 0 && data.PageViews > 0) 
                {
                    data.Sessions = 1;
                }

                newrow[2] = data.Sessions;
                newrow[3] = data.PageViews;
                newrow[4] = data.Hits;
                // Bandwidth goes through BytesToKBytes, so this double column holds the converted
                // value, not the summed byte count.
                newrow[5] = EvbeDex.Common.MathFunctions.BytesToKBytes(data.Bandwidth);
                newrow[6] = Key.Split('|')[0] +  " " + Key.Split('|')[1];

                ret_datatable.Rows.Add(newrow);
            }

			CommonQueryFunctions cqf = new CommonQueryFunctions();

			ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(ret_datatable, cqf, query);
			ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }

		/// <summary>
		/// Reads the spider-specific stats item and sums the records whose parsed agent is flagged
		/// isSpider, grouped by the parsed browser name. No SPIDER_ID folding is done, so each
		/// spider keeps its own row.
		/// </summary>
		public static void fSpiders(StatsQuery query, ref QueryDataReturn ret)
		{
			UserAgentStatsItem_Spider item = new UserAgentStatsItem_Spider(query.details);

			Hashtable OutputHT = new Hashtable();

			DailyTotalStatsRecordBase data;


			for (DateTime date = query.dateStart; date <= query.dateEnd; date = date.AddDays(1.0))
			{
				try
				{
					item.Clear();
					item.OpenForReading(date);

					string ReadRef;
					UserAgentInfo ref_useragentinfo;

					TextStatsItemRecord_Spider record;
					while ((record = (TextStatsItemRecord_Spider)item.ReadOne()) != null)
					{
						ReadRef = record.Value;
						ref_useragentinfo = MasterUserAgentList.instance.GetUserAgentInfo(ReadRef);

						// Records that parse as non-spiders are skipped even though they come from
						// the spider item.
						if (ref_useragentinfo.isSpider &&
							query.qi.ValuePassesWhere("browser", ref_useragentinfo.browser))
						{
							data = (DailyTotalStatsRecordBase)OutputHT[ref_useragentinfo.browser];

							if (data == null) 
							{
								data = new DailyTotalStatsRecordBase();
								OutputHT[ref_useragentinfo.browser] = data;
							}

							data.Sessions += record.Sessions;
							data.Hits += record.Hits;
							data.PageViews += record.PageViews;
							data.Bandwidth += record.Bandwidth;
						}
					}
				}
				finally
				{
					item.CloseForReading();
				}
			}

			CommonQueryFunctions cqf = new CommonQueryFunctions();

			DataTable TableData = CommonQueryFunctions.HashtableToDataTable(OutputHT, "Browser");
			ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(TableData, cqf, query);
			ret.FooterData = cqf.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;

		}
	}
}
