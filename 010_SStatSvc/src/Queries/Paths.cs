using System.IO;

namespace SStatSvc.Queries
{
    /// <summary>
    /// A static class containing the queries related to the "Paths" section of reports in SS2
    /// </summary>
    public class Paths
    {
        private Paths()
        {
        }

        /// <summary>
        /// Method to return the query results for Top Entry Files in SS2  
        /// </summary>
        /// <param name="query"></param>
        /// <param name="ret"></param>
        public static void fTopEntryFiles(Communication.StatsQuery query, ref RalveLia.Config.Remoting.POCO.QueryDataReturn ret)
        {
            // All four reports follow the same steps: load the text stats, filter into a hashtable
            // keyed by the column, convert to a table, then sort and limit it. That last step also
            // fills the footer totals.
            Stats.EntryFilesStatsItem statsItem = new SStatSvc.Stats.EntryFilesStatsItem(query.details);
            CommonQueryFunctions footerData = new CommonQueryFunctions();
            System.Collections.Hashtable resultHashtable = query.GetTextStatsItemHT(statsItem, "uristemtext", "");
            System.Data.DataTable dt = CommonQueryFunctions.HashtableToDataTable(resultHashtable, "URIStemText");
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, footerData, query);
            ret.FooterData = footerData.FinalizeAndRetrieveTable();
            // This flag tells the caller the table is already sorted and limited, so it should not
            // be sorted again.
            query.AlreadySorted = true;
        }

        /// <summary>
        /// Method to return the query results for Top Entry Pages in SS2  
        /// </summary>
        /// <param name="query"></param>
        /// <param name="ret"></param>
        public static void fTopEntryPages(Communication.StatsQuery query, ref RalveLia.Config.Remoting.POCO.QueryDataReturn ret)
        {
            Stats.EntryPagesStatsItem statsItem = new SStatSvc.Stats.EntryPagesStatsItem(query.details);
            CommonQueryFunctions footerData = new CommonQueryFunctions();
            System.Collections.Hashtable resultHashtable = query.GetTextStatsItemHT(statsItem, "uristemtext", "");
            System.Data.DataTable dt = CommonQueryFunctions.HashtableToDataTable(resultHashtable, "URIStemText");
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, footerData, query);
            ret.FooterData = footerData.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }

        /// <summary>
        /// Method to return the query results for Top Exit Pages in SS2  
        /// </summary>
        /// <param name="query"></param>
        /// <param name="ret"></param>
        public static void fTopExitPages(Communication.StatsQuery query, ref RalveLia.Config.Remoting.POCO.QueryDataReturn ret)
        {
            Stats.ExitPagesStatsItem statsItem = new SStatSvc.Stats.ExitPagesStatsItem(query.details);
            CommonQueryFunctions footerData = new CommonQueryFunctions();
            System.Collections.Hashtable resultHashtable = query.GetTextStatsItemHT(statsItem, "uristemtext", "");
            System.Data.DataTable dt = CommonQueryFunctions.HashtableToDataTable(resultHashtable, "URIStemText");
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, footerData, query);
            ret.FooterData = footerData.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }

        /// <summary>
        /// Method to return the query results for Top Paths in SS2  
        /// </summary>
        /// <param name="query"></param>
        /// <param name="ret"></param>
        public static void fTopPaths(Communication.StatsQuery query, ref RalveLia.Config.Remoting.POCO.QueryDataReturn ret)
        {
            Stats.PathsStatsItem statsItem = new SStatSvc.Stats.PathsStatsItem(query.details);
            CommonQueryFunctions footerData = new CommonQueryFunctions();
            // Paths are keyed by the "path" column instead of "uristemtext". The table column name
            // must match, or filtering and sorting will use the wrong field.
            System.Collections.Hashtable resultHashtable = query.GetTextStatsItemHT(statsItem, "path", "");
            System.Data.DataTable dt = CommonQueryFunctions.HashtableToDataTable(resultHashtable, "Path");
            ret.TableData = CommonQueryFunctions.SortAndLimitDataTable(dt, footerData, query);
            ret.FooterData = footerData.FinalizeAndRetrieveTable();
            query.AlreadySorted = true;
        }
    }
}
