/*
 * Merges report query results fetched from several servers into one result table shaped like a
 * single server's report. CombineServerReportResults picks a combiner by report id. Each combiner
 * parses every server's result rows into small typed holders, merges or appends them, sorts them
 * by the requested column, and writes a new DataTable. Summary reports append one row per source
 * row. Trend reports add up rows that share a Day value. The three traffic combiners also share
 * CombineTrafficFooterTableData, which totals the servers' own footer rows and adds an average
 * row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using EvbeDex.Common;

namespace SSWeb.HelperClasses
{
    /// <summary>
    /// Stateless: every member is static, and each call builds its own lists, dictionaries and
    /// tables.
    /// </summary>
    public class ServerReportsTableCombiner
    {
        /// <summary>
        /// Counters parsed from one source row of a traffic report. Bandwidth values hold byte
        /// counts, truncated to whole numbers when parsed.
        /// </summary>
        private class TrafficData
        {
            public long hits = 0;
            public long views = 0;
            public long visits = 0;
            public long bandwidth = 0;
            public long rawBandwidth = 0;
        }

        /// <summary>
        /// Traffic counters tagged with the name of the server whose result produced them, for the
        /// per-server summary.
        /// </summary>
        private class ServerTrafficData : TrafficData
        {
            public string serverName = "";
        }

        /// <summary>
        /// Traffic counters keyed by the numeric Day value of a trend row. Rows from different
        /// servers with equal values are summed into one instance.
        /// </summary>
        private class TrendTrafficData : TrafficData
        {
            public long fileTimeUtc;
        }

        /// <summary>
        /// Traffic counters for one site row. Sites are not merged by id, so the same site reported
        /// by two servers gives two instances.
        /// </summary>
        private class SiteTrafficData : TrafficData
        {
            public int siteId;
            public string siteName = "";
        }

        /// <summary>
        /// Visitor counters parsed from one visitor report row. These get no byte handling and no
        /// footer totals.
        /// </summary>
        private class VisitsData
        {
            public long visits;
            public long uniqueVisits;
            public long newVisits;
            public long returningVisits;
        }

        /// <summary>
        /// Visitor counters tagged with the source server's name.
        /// </summary>
        private class ServerVisitsData : VisitsData
        {
            public string serverName = "";
        }

        /// <summary>
        /// Visitor counters keyed by the Day value, summed across servers like TrendTrafficData.
        /// </summary>
        private class TrendVisitsData : VisitsData
        {
            public long fileTimeUtc;
        }

        /// <summary>
        /// Visitor counters for one site row, kept separate per source row like SiteTrafficData.
        /// </summary>
        private class SiteVisitsData : VisitsData
        {
            public int siteId;
            public string siteName = "";
        }

        /// <summary>
        /// Entry point that chooses a combiner from reportSettings.reportItemId. The id is trimmed
        /// and lower-cased first, so " Admin_Traffic_Trend " matches. The per-server summaries take
        /// the full ServerQueryDataResult list because they need server.Name. The other combiners
        /// only need each result's queryData.
        /// </summary>
        public static RalveLia.Config.Remoting.POCO.QueryDataReturn CombineServerReportResults(List<ServerQueryDataResult> queryResultList, ReportSettings reportSettings)
        {
            switch (reportSettings.reportItemId.Trim().ToLowerInvariant())
            {
                case "admin_traffic_summary":
                    return CombineTrafficSummaryResults(queryResultList, reportSettings);
                case "admin_traffic_trend":
                    return CombineTrafficTrendResults(queryResultList.Select(q => q.queryData).ToList(), reportSettings);
                case "admin_sites_traffic_summary":
                    return CombineSiteTrafficSummaryResults(queryResultList.Select(q => q.queryData).ToList(), reportSettings);
                case "admin_visitor_summary":
                    return CombineVisitorSummaryResults(queryResultList, reportSettings);
                case "admin_visitor_trend":
                    return CombineVisitorTrendResults(queryResultList.Select(q => q.queryData).ToList(), reportSettings);
                case "admin_site_visitor":
                    return CombineSiteVisitorSummaryResults(queryResultList.Select(q => q.queryData).ToList(), reportSettings);
            }
            // Any other report id is not combined: the first server's data is returned as-is. With
            // an empty list the indexer throws ArgumentOutOfRangeException.
            return queryResultList[0].queryData;
        }

        /// <summary>
        /// Builds one output row per input row per server, without merging. Two results from
        /// servers with the same Name therefore give two rows. The footer comes from the servers'
        /// footer tables, not from the rows kept here.
        /// </summary>
        private static RalveLia.Config.Remoting.POCO.QueryDataReturn CombineTrafficSummaryResults(List<ServerQueryDataResult> queryResultList, ReportSettings reportSettings)
        {
            List<ServerTrafficData> trafficDatas = new List<ServerTrafficData>();
            foreach(var result in queryResultList)
            {
                // The try covers a whole result. A row that fails to parse, or a missing column or
                // table, ends that result's loop. Rows already added from it stay, and the next
                // result is still processed.
                try
                {
                    foreach (DataRow r in result.queryData.TableData.Rows)
                    {
                        // Bandwidth text is parsed as double and cast to long, so "1536.9" becomes
                        // 1536. Hits, views and visits must parse as whole numbers or the catch
                        // below takes over.
                        var data = new ServerTrafficData() { serverName = result.server.Name, hits = long.Parse(r["Hits"].ToString()), views = long.Parse(r["Views"].ToString()), visits = long.Parse(r["Visits"].ToString()), bandwidth = (long)double.Parse(r["BandwidthBytes"].ToString()), rawBandwidth = (long)double.Parse(r["RawBandwidthBytes"].ToString()) };
                        trafficDatas.Add(data);
                    }
                }
                catch
                {
                }
            }
            // The order key is matched after trimming and lower-casing. Only "servername" and the
            // default sort ascending. Every counter key sorts descending whether or not it carries
            // " desc", so "hits" and "hits desc" give the same order.
            switch(reportSettings.orderBy.Trim().ToLowerInvariant())
            {
                case "servername":
                    trafficDatas = trafficDatas.OrderBy(d => d.serverName).ToList(); break;
                case "hits":
                case "hits desc":
                    trafficDatas = trafficDatas.OrderByDescending(d => d.hits).ToList(); break;
                case "views":
                case "views desc":
                    trafficDatas = trafficDatas.OrderByDescending(d => d.views).ToList(); break;
                case "visits":
                case "visits desc":
                    trafficDatas = trafficDatas.OrderByDescending(d => d.visits).ToList(); break;
                // The MB variants sort by the byte value. Those MB values are only computed later,
                // when the table is written.
                case "bandwidthmb":
                case "bandwidthmb desc":
                case "bandwidth":
                case "bandwidth desc":
                    trafficDatas = trafficDatas.OrderByDescending(d => d.bandwidth).ToList(); break;
                case "rawbandwidth":
                case "rawbandwidthmb":
                case "rawbandwidthmb desc":
                case "rawbandwidth desc":
                    trafficDatas = trafficDatas.OrderByDescending(d => d.rawBandwidth).ToList(); break;
                default:
                    trafficDatas = trafficDatas.OrderBy(d => d.serverName).ToList(); break;
            }
            // maxRows of zero or less means no limit. Truncation happens after sorting, so with
            // "hits" and maxRows 2 the two highest-hit rows are kept.
            if (reportSettings.maxRows > 0 && trafficDatas.Count > reportSettings.maxRows)
            {
                trafficDatas = trafficDatas.Take(reportSettings.maxRows).ToList();
            }
            RalveLia.Config.Remoting.POCO.QueryDataReturn dataReturn = new RalveLia.Config.Remoting.POCO.QueryDataReturn();
            // Column order matters because rows are filled by index below. The MB columns are
            // added last, after RawBandwidth.
            DataTable combinedData = new DataTable("results");
            combinedData.Columns.Add("ServerName", typeof(string));
            combinedData.Columns.Add("Hits", typeof(long));
            combinedData.Columns.Add("Views", typeof(long));
            combinedData.Columns.Add("Visits", typeof(long));
            // Bandwidth columns are typed double but receive long byte counts, which the DataRow
            // converts when assigned.
            combinedData.Columns.Add("Bandwidth", typeof(double));
            combinedData.Columns.Add("RawBandwidth", typeof(double));
            combinedData.Columns.Add("BandwidthMB", typeof(double));
            combinedData.Columns.Add("RawBandwidthMB", typeof(double));
            foreach(var data in trafficDatas)
            {
                DataRow r = combinedData.NewRow();
                r[0] = data.serverName;
                r[1] = data.hits;
                r[2] = data.views;
                r[3] = data.visits;
                r[4] = data.bandwidth;
                r[5] = data.rawBandwidth;
                // MB columns are derived from the truncated byte counts through
                // MathFunctions.BytesToMBytes.
                r[6] = MathFunctions.BytesToMBytes(data.bandwidth);
                r[7] = MathFunctions.BytesToMBytes(data.rawBandwidth);
                combinedData.Rows.Add(r);
            }
            dataReturn.TableData = combinedData;
            // The footer is built from every result's FooterData. Rows dropped by maxRows, or
            // skipped by the catch above, still count toward the footer.
            dataReturn.FooterData = CombineTrafficFooterTableData(queryResultList.Select(q => q.queryData).ToList());
            return dataReturn;
        }

        /// <summary>
        /// Shared by the three traffic combiners. It sums the "total" footer rows of all results
        /// and returns a two-row table: "total" and "average". It returns null when no result has a
        /// "total" row.
        /// </summary>
        private static DataTable CombineTrafficFooterTableData(List<RalveLia.Config.Remoting.POCO.QueryDataReturn> queryResultList)
        {
            // Running sums across all servers. Only the counter fields of the base TrafficData are
            // used.
            TrafficData totalFooterData = new TrafficData();
            // Sum of each server's "items" value. It is the divisor for the average row.
            long totalItems = 0;
            // Separates "no total rows at all", which returns null, from totals that happen to be
            // zero.
            bool totalFooterFound = false;
            foreach (var result in queryResultList)
            {
                // A result with a null FooterData or an unparsable value is skipped by the catch,
                // and the remaining results are still read.
                try
                {
                    foreach (DataRow r in result.FooterData.Rows)
                    {
                        // Matching on id is trimmed and case-insensitive. Rows with any other id
                        // are ignored.
                        switch (r["id"].ToString().Trim().ToLowerInvariant())
                        {
                            case "total":
                                totalFooterFound = true;
                                // Items are summed across servers. For example, footers with items
                                // 3 and 2 give totalItems 5.
                                totalItems += long.Parse(r["items"].ToString());
                                totalFooterData.hits += long.Parse(r["hits"].ToString());
                                totalFooterData.views += long.Parse(r["views"].ToString());
                                totalFooterData.visits += long.Parse(r["visits"].ToString());
                                // Byte values are parsed as double and truncated to long before
                                // summing, as in the main tables.
                                totalFooterData.bandwidth += (long)double.Parse(r["bandwidthbytes"].ToString());
                                // Raw bandwidth comes from the "totalbandwidthbytes" column and is
                                // written to the "totalbandwidth" column below.
                                totalFooterData.rawBandwidth += (long)double.Parse(r["totalbandwidthbytes"].ToString());
                                break;
                        }
                    }
                }
                catch
                {
                }
            }
            if (totalFooterFound)
            {
                DataTable combinedData = new DataTable();
                // Untyped DataColumn, so id holds strings. Visits, views and hits appear in this
                // order here, unlike the main tables, because cells are set by index.
                combinedData.Columns.Add("id");
                combinedData.Columns.Add("items", typeof(long));
                combinedData.Columns.Add("visits", typeof(long));
                combinedData.Columns.Add("views", typeof(long));
                combinedData.Columns.Add("hits", typeof(long));
                combinedData.Columns.Add("bandwidth", typeof(double));
                combinedData.Columns.Add("totalbandwidth", typeof(double));
                combinedData.Columns.Add("bandwidthMB", typeof(double));
                combinedData.Columns.Add("totalbandwidthMB", typeof(double));
                DataRow total = combinedData.NewRow();
                total[0] = "total";
                total[1] = totalItems;
                total[2] = totalFooterData.visits;
                total[3] = totalFooterData.views;
                total[4] = totalFooterData.hits;
                total[5] = totalFooterData.bandwidth;
                total[6] = totalFooterData.rawBandwidth;
                total[7] = MathFunctions.BytesToMBytes(totalFooterData.bandwidth);
                total[8] = MathFunctions.BytesToMBytes(totalFooterData.rawBandwidth);
                combinedData.Rows.Add(total);
                DataRow average = combinedData.NewRow();
                average[0] = "average";
                // The average row repeats totalItems in its items cell rather than an average.
                average[1] = totalItems;
                // Guards division by zero when the summed items are 0, for example when every
                // footer reports 0 items.
                if (totalItems > 0)
                {
                    // Long integer division truncates. For example, 1000 visits over 3 items gives
                    // 333, not 333.33.
                    average[2] = totalFooterData.visits / totalItems;
                    average[3] = totalFooterData.views / totalItems;
                    average[4] = totalFooterData.hits / totalItems;
                    average[5] = totalFooterData.bandwidth / totalItems;
                    average[6] = totalFooterData.rawBandwidth / totalItems;
                    // MB averages are taken from the already truncated byte average. For example,
                    // 10,000,001 bytes over 2 items becomes 5,000,000 bytes before conversion.
                    average[7] = MathFunctions.BytesToMBytes(totalFooterData.bandwidth / totalItems);
                    average[8] = MathFunctions.BytesToMBytes(totalFooterData.rawBandwidth / totalItems);
                }
                else
                {
                    // Zero items gives an all-zero average row. The total row above still carries
                    // the summed values.
                    average[2] = 0;
                    average[3] = 0;
                    average[4] = 0;
                    average[5] = 0;
                    average[6] = 0;
                    average[7] = 0;
                    average[8] = 0;
                }
                combinedData.Rows.Add(average);
                return combinedData;
            }
            // Callers store this null directly as FooterData.
            return null;
        }

        /// <summary>
        /// Merges daily rows from all servers by their numeric Day value, so each day appears once
        /// with summed counters. No maxRows limit is applied to trend output.
        /// </summary>
        private static RalveLia.Config.Remoting.POCO.QueryDataReturn CombineTrafficTrendResults(List<RalveLia.Config.Remoting.POCO.QueryDataReturn> queryResultList, ReportSettings reportSettings)
        {
            // Keyed by the parsed Day value. The first row seen for a day becomes the stored
            // object, and later rows are added into it.
            Dictionary<long, TrendTrafficData> trendData = new Dictionary<long, TrendTrafficData>();
            foreach (var result in queryResultList)
            {
                try
                {
                    foreach (DataRow r in result.TableData.Rows)
                    {
                        // Day must parse as a long. A row whose Day or counters fail to parse ends
                        // that result's loop through the catch below.
                        TrendTrafficData data = new TrendTrafficData() { fileTimeUtc = long.Parse(r["Day"].ToString()), hits = long.Parse(r["Hits"].ToString()), views = long.Parse(r["Views"].ToString()), visits = long.Parse(r["Visits"].ToString()), bandwidth = (long)double.Parse(r["BandwidthBytes"].ToString()), rawBandwidth = (long)double.Parse(r["RawBandwidthBytes"].ToString()) };
                        // Same-day rows are summed field by field. For example, server A with 10
                        // hits and server B with 5 hits on one day give one row with 15 hits.
                        if (trendData.ContainsKey(data.fileTimeUtc))
                        {
                            TrendTrafficData td = trendData[data.fileTimeUtc];
                            td.hits += data.hits;
                            td.views += data.views;
                            td.visits += data.visits;
                            td.bandwidth += data.bandwidth;
                            td.rawBandwidth += data.rawBandwidth;
                        }
                        else
                        {
                            // The parsed object itself is stored, so later same-day rows change it
                            // in place.
                            trendData[data.fileTimeUtc] = data;
                        }
                    }
                }
                catch
                {
                }
            }
            // Dictionary order is not a reliable order, so the switch below always sorts, with Day
            // ascending as the default.
            List<TrendTrafficData> data2 = trendData.Values.ToList();
            // Only "day" and the default sort ascending. Every counter key sorts descending,
            // whether or not it carries " desc".
            switch (reportSettings.orderBy.Trim().ToLowerInvariant())
            {
                case "day":
                    data2 = data2.OrderBy(d => d.fileTimeUtc).ToList(); break;
                case "hits":
                case "hits desc":
                    data2 = data2.OrderByDescending(d => d.hits).ToList(); break;
                case "views":
                case "views desc":
                    data2 = data2.OrderByDescending(d => d.views).ToList(); break;
                case "visits":
                case "visits desc":
                    data2 = data2.OrderByDescending(d => d.visits).ToList(); break;
                case "bandwidth":
                case "bandwidthmb":
                case "bandwidthmb desc":
                case "bandwidth desc":
                    data2 = data2.OrderByDescending(d => d.bandwidth).ToList(); break;
                case "rawbandwidth":
                case "rawbandwidthmb":
                case "rawbandwidthmb desc":
                case "rawbandwidth desc":
                    data2 = data2.OrderByDescending(d => d.rawBandwidth).ToList(); break;
                default:
                    data2 = data2.OrderBy(d => d.fileTimeUtc).ToList(); break;
            }
            RalveLia.Config.Remoting.POCO.QueryDataReturn dataReturn = new RalveLia.Config.Remoting.POCO.QueryDataReturn();
            DataTable combinedData = new DataTable("results");
            combinedData.Columns.Add("Day", typeof(long));
            combinedData.Columns.Add("Hits", typeof(long));
            combinedData.Columns.Add("Views", typeof(long));
            combinedData.Columns.Add("Visits", typeof(long));
            combinedData.Columns.Add("Bandwidth", typeof(double));
            combinedData.Columns.Add("RawBandwidth", typeof(double));
            combinedData.Columns.Add("BandwidthMB", typeof(double));
            combinedData.Columns.Add("RawBandwidthMB", typeof(double));
            // The Date column repeats the Day value as the same long.
            combinedData.Columns.Add("Date", typeof(long));
            foreach (var data in data2)
            {
                DataRow r = combinedData.NewRow();
                r[0] = data.fileTimeUtc;
                r[1] = data.hits;
                r[2] = data.views;
                r[3] = data.visits;
                r[4] = data.bandwidth;
                r[5] = data.rawBandwidth;
                r[6] = MathFunctions.BytesToMBytes(data.bandwidth);
                r[7] = MathFunctions.BytesToMBytes(data.rawBandwidth);
                // Copies the boxed Day value already stored in cell 0.
                r[8] = r[0];
                combinedData.Rows.Add(r);
            }
            dataReturn.TableData = combinedData;
            // The footer for trends comes from the servers' own footers, so it is not recomputed
            // from the merged day rows.
            dataReturn.FooterData = CombineTrafficFooterTableData(queryResultList);
            return dataReturn;
        }

        /// <summary>
        /// Appends one row per site row from every result, without merging by SiteID. Traffic
        /// parsing, sorting, maxRows and the shared footer follow the server summary.
        /// </summary>
        private static RalveLia.Config.Remoting.POCO.QueryDataReturn CombineSiteTrafficSummaryResults(List<RalveLia.Config.Remoting.POCO.QueryDataReturn> queryResultList, ReportSettings reportSettings)
        {
            List<SiteTrafficData> trafficDatas = new List<SiteTrafficData>();
            foreach (var result in queryResultList)
            {
                try
                {
                    foreach (DataRow r in result.TableData.Rows)
                    {
                        // SiteName is taken as text and SiteID must parse as an int. A failed
                        // parse ends that result's loop through the catch below.
                        var data = new SiteTrafficData() { siteName = r["SiteName"].ToString(), hits = long.Parse(r["Hits"].ToString()), views = long.Parse(r["Views"].ToString()), visits = long.Parse(r["Visits"].ToString()), bandwidth = (long)double.Parse(r["BandwidthBytes"].ToString()), rawBandwidth = (long)double.Parse(r["RawBandwidthBytes"].ToString()), siteId = int.Parse(r["SiteID"].ToString()) };
                        trafficDatas.Add(data);
                    }
                }
                catch
                {
                }
            }
            // Ascending for "sitename", "siteid" and the default, which is by site name. Every
            // counter key sorts descending.
            switch (reportSettings.orderBy.Trim().ToLowerInvariant())
            {
                case "sitename": 
                    trafficDatas = trafficDatas.OrderBy(d => d.siteName).ToList(); break;
                case "hits":
                case "hits desc":
                    trafficDatas = trafficDatas.OrderByDescending(d => d.hits).ToList(); break;
                case "views":
                case "views desc":
                    trafficDatas = trafficDatas.OrderByDescending(d => d.views).ToList(); break; 
                case "visits":
                case "visits desc":
                    trafficDatas = trafficDatas.OrderByDescending(d => d.visits).ToList(); break; 
                case "bandwidth":
                case "bandwidthmb":
                case "bandwidthmb desc":
                case "bandwidth desc":
                    trafficDatas = trafficDatas.OrderByDescending(d => d.bandwidth).ToList(); break;
                case "rawbandwidth":
                case "rawbandwidthmb":
                case "rawbandwidthmb desc":
                case "rawbandwidth desc":
                    trafficDatas = trafficDatas.OrderByDescending(d => d.rawBandwidth).ToList(); break; 
                case "siteid":
                    trafficDatas = trafficDatas.OrderBy(d => d.siteId).ToList(); break;
                default:
                    trafficDatas = trafficDatas.OrderBy(d => d.siteName).ToList(); break;
            }
            // Applied after sorting, so only the top maxRows sites by the chosen key are kept.
            // Zero or less means no limit.
            if (reportSettings.maxRows > 0 && trafficDatas.Count > reportSettings.maxRows)
            {
                trafficDatas = trafficDatas.Take(reportSettings.maxRows).ToList();
            }
            RalveLia.Config.Remoting.POCO.QueryDataReturn dataReturn = new RalveLia.Config.Remoting.POCO.QueryDataReturn();
            DataTable combinedData = new DataTable("results");
            combinedData.Columns.Add("SiteName", typeof(string));
            combinedData.Columns.Add("Hits", typeof(long));
            combinedData.Columns.Add("Views", typeof(long));
            combinedData.Columns.Add("Visits", typeof(long));
            combinedData.Columns.Add("Bandwidth", typeof(double));
            combinedData.Columns.Add("RawBandwidth", typeof(double));
            // SiteID sits between RawBandwidth and the MB columns. The index-based fills below
            // follow this order.
            combinedData.Columns.Add("SiteID", typeof(int));
            combinedData.Columns.Add("BandwidthMB", typeof(double));
            combinedData.Columns.Add("RawBandwidthMB", typeof(double));
            foreach (var data in trafficDatas)
            {
                DataRow r = combinedData.NewRow();
                r[0] = data.siteName;
                r[1] = data.hits;
                r[2] = data.views;
                r[3] = data.visits;
                r[4] = data.bandwidth;
                r[5] = data.rawBandwidth;
                r[6] = data.siteId;
                r[7] = MathFunctions.BytesToMBytes(data.bandwidth);
                r[8] = MathFunctions.BytesToMBytes(data.rawBandwidth);
                combinedData.Rows.Add(r);
            }
            dataReturn.TableData = combinedData;
            // The footer comes from all results, including sites dropped by maxRows.
            dataReturn.FooterData = CombineTrafficFooterTableData(queryResultList);
            return dataReturn;
        }

        /// <summary>
        /// Per-server visitor summary: one row per input row, tagged with the server name. It sorts
        /// and truncates like the traffic summary but sets no FooterData.
        /// </summary>
        private static RalveLia.Config.Remoting.POCO.QueryDataReturn CombineVisitorSummaryResults(List<ServerQueryDataResult> queryResultList, ReportSettings reportSettings)
        {
            List<ServerVisitsData> visitsDatas = new List<ServerVisitsData>();
            foreach (var result in queryResultList)
            {
                // As in the traffic combiners, a parse failure stops reading the current result,
                // and earlier rows from it remain.
                try
                {
                    foreach (DataRow r in result.queryData.TableData.Rows)
                    {
                        // All four counters must parse as whole numbers. Unlike bandwidth, no
                        // double parsing is used.
                        var data = new ServerVisitsData() { serverName = result.server.Name, visits = long.Parse(r["Visits"].ToString()), uniqueVisits = long.Parse(r["UniqueVisits"].ToString()), newVisits = long.Parse(r["NewVisits"].ToString()), returningVisits = long.Parse(r["ReturningVisits"].ToString()) };
                        visitsDatas.Add(data);
                    }
                }
                catch
                {
                }
            }
            // Ascending for "servername" and the default. Every visit counter key sorts
            // descending, with or without " desc".
            switch (reportSettings.orderBy.Trim().ToLowerInvariant())
            {
                case "servername":
                    visitsDatas = visitsDatas.OrderBy(d => d.serverName).ToList(); break;
                case "visits":
                case "visits desc":
                    visitsDatas = visitsDatas.OrderByDescending(d => d.visits).ToList(); break;
                case "uniquevisits":
                case "uniquevisits desc":
                    visitsDatas = visitsDatas.OrderByDescending(d => d.uniqueVisits).ToList(); break; 
                case "newvisits":
                case "newvisits desc":
                    visitsDatas = visitsDatas.OrderByDescending(d => d.newVisits).ToList(); break; 
                case "returningvisits":
                case "returningvisits desc":
                    visitsDatas = visitsDatas.OrderByDescending(d => d.returningVisits).ToList(); break;
                default:
                    visitsDatas = visitsDatas.OrderBy(d => d.serverName).ToList(); break;
            }
            // A limit is applied only when maxRows is positive and smaller than the row count.
            if (reportSettings.maxRows > 0 && visitsDatas.Count > reportSettings.maxRows)
            {
                visitsDatas = visitsDatas.Take(reportSettings.maxRows).ToList();
            }
            RalveLia.Config.Remoting.POCO.QueryDataReturn dataReturn = new RalveLia.Config.Remoting.POCO.QueryDataReturn();
            DataTable combinedData = new DataTable("results");
            combinedData.Columns.Add("ServerName", typeof(string));
            combinedData.Columns.Add("Visits", typeof(long));
            combinedData.Columns.Add("UniqueVisits", typeof(long));
            combinedData.Columns.Add("NewVisits", typeof(long));
            combinedData.Columns.Add("ReturningVisits", typeof(long));
            foreach (var data in visitsDatas)
            {
                DataRow r = combinedData.NewRow();
                r[0] = data.serverName;
                r[1] = data.visits;
                r[2] = data.uniqueVisits;
                r[3] = data.newVisits;
                r[4] = data.returningVisits;
                combinedData.Rows.Add(r);
            }
            // No footer is built for visitor reports.
            dataReturn.TableData = combinedData;
            return dataReturn;
        }

        /// <summary>
        /// Merges visitor rows by Day across servers by summing every counter, unique visits
        /// included. There is no maxRows limit and no footer.
        /// </summary>
        private static RalveLia.Config.Remoting.POCO.QueryDataReturn CombineVisitorTrendResults(List<RalveLia.Config.Remoting.POCO.QueryDataReturn> queryResultList, ReportSettings reportSettings)
        {
            Dictionary<long, TrendVisitsData> trendData = new Dictionary<long, TrendVisitsData>();
            foreach (var result in queryResultList)
            {
                try
                {
                    foreach (DataRow r in result.TableData.Rows)
                    {
                        // Day and all counters must parse as longs, or the rest of this result is
                        // skipped by the catch.
                        TrendVisitsData data = new TrendVisitsData() { fileTimeUtc = long.Parse(r["Day"].ToString()), visits = long.Parse(r["Visits"].ToString()), uniqueVisits = long.Parse(r["UniqueVisits"].ToString()), newVisits = long.Parse(r["NewVisits"].ToString()), returningVisits = long.Parse(r["ReturningVisits"].ToString()) };
                        // For example, 40 unique visits on server A and 30 on server B for the
                        // same day give 70 in the merged row.
                        if (trendData.ContainsKey(data.fileTimeUtc))
                        {
                            TrendVisitsData vd = trendData[data.fileTimeUtc];
                            vd.visits += data.visits;
                            vd.uniqueVisits += data.uniqueVisits;
                            vd.newVisits += data.newVisits;
                            vd.returningVisits += data.returningVisits;
                        }
                        else
                        {
                            // The first row for a day is stored and later same-day rows are added
                            // into it.
                            trendData[data.fileTimeUtc] = data;
                        }
                    }
                }
                catch
                {
                }
            }
            // Sorting always runs, so the output never relies on dictionary enumeration order.
            List<TrendVisitsData> visitsDatas = trendData.Values.ToList();
            // Day ascending for "day" and the default. The visit counters sort descending.
            switch (reportSettings.orderBy.Trim().ToLowerInvariant())
            {
                case "day":
                    visitsDatas = visitsDatas.OrderBy(d => d.fileTimeUtc).ToList(); break; 
                case "visits":
                case "visits desc":
                    visitsDatas = visitsDatas.OrderByDescending(d => d.visits).ToList(); break;
                case "uniquevisits":
                case "uniquevisits desc":
                    visitsDatas = visitsDatas.OrderByDescending(d => d.uniqueVisits).ToList(); break;
                case "newvisits":
                case "newvisits desc":
                    visitsDatas = visitsDatas.OrderByDescending(d => d.newVisits).ToList(); break;
                case "returningvisits":
                case "returningvisits desc":
                    visitsDatas = visitsDatas.OrderByDescending(d => d.returningVisits).ToList(); break; 
                default:
                    visitsDatas = visitsDatas.OrderBy(d => d.fileTimeUtc).ToList(); break;
            }
            RalveLia.Config.Remoting.POCO.QueryDataReturn dataReturn = new RalveLia.Config.Remoting.POCO.QueryDataReturn();
            DataTable combinedData = new DataTable("results");
            combinedData.Columns.Add("Day", typeof(long));
            combinedData.Columns.Add("Visits", typeof(long));
            combinedData.Columns.Add("UniqueVisits", typeof(long));
            combinedData.Columns.Add("NewVisits", typeof(long));
            combinedData.Columns.Add("ReturningVisits", typeof(long));
            // Date duplicates Day, as in the traffic trend table.
            combinedData.Columns.Add("Date", typeof(long));
            foreach (var data in visitsDatas)
            {
                DataRow r = combinedData.NewRow();
                r[0] = data.fileTimeUtc;
                r[1] = data.visits;
                r[2] = data.uniqueVisits;
                r[3] = data.newVisits;
                r[4] = data.returningVisits;
                // Copies the Day value from cell 0.
                r[5] = r[0];
                combinedData.Rows.Add(r);
            }
            dataReturn.TableData = combinedData;
            return dataReturn;
        }

        /// <summary>
        /// Appends one row per site visitor row from every result, without merging by SiteID. It
        /// sorts and truncates by maxRows and sets no footer.
        /// </summary>
        private static RalveLia.Config.Remoting.POCO.QueryDataReturn CombineSiteVisitorSummaryResults(List<RalveLia.Config.Remoting.POCO.QueryDataReturn> queryResultList, ReportSettings reportSettings)
        {
            List<SiteVisitsData> visitsDatas = new List<SiteVisitsData>();
            foreach (var result in queryResultList)
            {
                try
                {
                    foreach (DataRow r in result.TableData.Rows)
                    {
                        // SiteID must parse as an int and the visit counters as longs. Any failure
                        // ends this result's loop.
                        var data = new SiteVisitsData() { siteName = r["SiteName"].ToString(), visits = long.Parse(r["Visits"].ToString()), uniqueVisits = long.Parse(r["UniqueVisits"].ToString()), newVisits = long.Parse(r["NewVisits"].ToString()), returningVisits = long.Parse(r["ReturningVisits"].ToString()), siteId = int.Parse(r["SiteID"].ToString()) };
                        visitsDatas.Add(data);
                    }
                }
                catch
                {
                }
            }
            // Site name ascending for "sitename" and the default. There is no "siteid" ordering
            // here, unlike the site traffic summary. Visit counters sort descending.
            switch (reportSettings.orderBy.Trim().ToLowerInvariant())
            {
                case "sitename":
                    visitsDatas = visitsDatas.OrderBy(d => d.siteName).ToList(); break;
                case "visits":
                case "visits desc":
                    visitsDatas = visitsDatas.OrderByDescending(d => d.visits).ToList(); break;
                case "uniquevisits":
                case "uniquevisits desc":
                    visitsDatas = visitsDatas.OrderByDescending(d => d.uniqueVisits).ToList(); break; 
                case "newvisits":
                case "newvisits desc":
                    visitsDatas = visitsDatas.OrderByDescending(d => d.newVisits).ToList(); break; 
                case "returningvisits":
                case "returningvisits desc":
                    visitsDatas = visitsDatas.OrderByDescending(d => d.returningVisits).ToList(); break;
                default:
                    visitsDatas = visitsDatas.OrderBy(d => d.siteName).ToList(); break;
            }
            // Truncation after sorting keeps the first maxRows sites. Zero or less means no limit.
            if (reportSettings.maxRows > 0 && visitsDatas.Count > reportSettings.maxRows)
            {
                visitsDatas = visitsDatas.Take(reportSettings.maxRows).ToList();
            }
            RalveLia.Config.Remoting.POCO.QueryDataReturn dataReturn = new RalveLia.Config.Remoting.POCO.QueryDataReturn();
            DataTable combinedData = new DataTable("results");
            combinedData.Columns.Add("SiteName", typeof(string));
            combinedData.Columns.Add("Visits", typeof(long));
            combinedData.Columns.Add("UniqueVisits", typeof(long));
            combinedData.Columns.Add("NewVisits", typeof(long));
            combinedData.Columns.Add("ReturningVisits", typeof(long));
            // SiteID is the last column, and the index-based fills below match this order.
            combinedData.Columns.Add("SiteID", typeof(int));
            foreach (var data in visitsDatas)
            {
                DataRow r = combinedData.NewRow();
                r[0] = data.siteName;
                r[1] = data.visits;
                r[2] = data.uniqueVisits;
                r[3] = data.newVisits;
                r[4] = data.returningVisits;
                r[5] = data.siteId;
                combinedData.Rows.Add(r);
            }
            // Only TableData is set. FooterData is left as the new QueryDataReturn provides it.
            dataReturn.TableData = combinedData;
            return dataReturn;
        }
    }
}
