using System;
using System.Collections;
using SStatSvc.Config;
using SStatSvc.Stats;
using SStatSvc.Control;
using SStatSvc.Communication;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using EvbeDex.Common;

namespace SStatSvc.SQL
{
    /// <summary>
    /// Handles queries against the site statistics
    /// </summary>
    public class QueryTable_StatsItem : QueryTable
    {
        /// <summary>
        /// This field hides the base class map, so the two classes keep separate tables and loading
        /// one never fills the other.
        /// </summary>
        private static Hashtable TableMap;



        /// <summary>
        /// Constructor
        /// </summary>
        public QueryTable_StatsItem()
        {
        }



        /// <summary>
        /// Binds the tables to the appropriate handlers
        /// </summary>
        protected static new void LoadMap()
        {
            TableMap = new Hashtable();
        }



        /// <summary>
        /// Determines if this code can handle the specified table query
        /// </summary>
        /// <param name="tableName">Table name used for the query</param>
        /// <returns>True if this code can handle queries for this table</returns>
        public static bool HandlesTable(string tableName)
        {
            // Load mapping if not done
            if (TableMap == null) LoadMap();

            return TableMap.ContainsKey(tableName);
        }



        /// <summary>
        /// Returns the name of the table to query against for queries to the Settings table
        /// </summary>
        /// <param name="tableName">Original table name for the query</param>
        /// <returns>Name of the table to query against</returns>
        public static string XmlTableName(string tableName)
        {
            // Load mapping if not done
            if (TableMap == null) LoadMap();

            return ((string)TableMap[tableName]);
        }

        


        /// <summary>
        /// Executes a SELECT table query
        /// </summary>
        /// <param name="qi">SELECT query</param>
        /// <returns>Query results</returns>
        protected override QueryDataReturn InternalExecuteSelectQuery(SQLSelectQuery qi, QueryTask task)
        {
	        // Arguments are taken by position: site ID, start date, end date, then an optional top
	        // count.
	        if (qi.paramValues.Count < 3)
		        throw new Exception("At least 3 arguments must be passed to the function: SiteID, StartDate, EndDate, and TopCount (optional).");

	        string siteID = (string)qi.paramValues[0];
	        DateTime dtStart = DateTimeHelper.FromString((string)qi.paramValues[1]);
	        DateTime dtEnd = DateTimeHelper.FromString((string)qi.paramValues[2]);
	        int topCount = 0;

	        // Any fourth argument must be an integer string, or int.Parse throws FormatException.
	        if (qi.paramValues.Count > 3)
		        topCount = int.Parse((string)qi.paramValues[3]);

            // Get site settings for appropriate site
            SiteSettings settings = null;
            // An empty result here means the site list is not ready yet, not that the site has no
            // data.
            if (ServiceWorker.AllSiteSettings == null)    // Can't get settings, so can't do query
                return new QueryDataReturn();
            // Holding the shared lock keeps the site list from changing while it is searched.
            lock (ServiceWorker.AllSiteSettingsLocker)
            {
                foreach (SiteSettings setTmp in ServiceWorker.AllSiteSettings)
                {
                    // The compare is an ordinal string match, so "05" will not match site 5.
                    if (setTmp.SiteID.ToString() == siteID)
                    {
                        settings = setTmp;
                        break;
                    }
                }
            }

            // Site not found
            if (siteID != "0" && settings == null)
                return new QueryDataReturn();

	        StatsDataCollector display = new StatsDataCollector(settings);
	        return display.ExecuteQuery(qi, settings, siteID, dtStart, dtEnd, topCount, task);
        }
    }
}
