using System.Collections;
using System.Data;

using EvbeDex.Common;

using RalveLia.Data;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;

using SStatSvc.Communication;
using SStatSvc.Config;
using SStatSvc.Control;
using SStatSvc.Stats;
using SStatSvc.Utility;


namespace SStatSvc.SQL
{
	/// <summary>
	/// Handles query requests
	/// </summary>
	public class QueryTable
	{
        /// <summary>
        /// Filled lazily by the first HandlesTable or XmlTableName call, so code that reads it
        /// directly must call LoadMap first or it will see null.
        /// </summary>
        private static Hashtable TableMap;

		public QueryTable()
		{
		}


        /// <summary>
        /// Binds the tables to the appropriate handlers
        /// </summary>
        protected static void LoadMap()
        {
            // The map is created with no entries, so HandlesTable returns false and XmlTableName
            // returns null for every name until something adds to it.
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

			// Hashtable lookup is case-sensitive, so a table name must match the stored key
			// exactly.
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

            // Returns null when the name is not a key, because the Hashtable indexer yields null
            // for a missing key rather than throwing.
            return ((string)TableMap[tableName]);
        }

        
        /// <summary>
        /// Executes a query on the appropriate table class
        /// </summary>
        /// <param name="qi">Query to execute</param>
        /// <returns>Query results</returns>
        public static QueryDataReturn ExecuteQuery(SQLQuery qi, QueryTask task)
        {
            QueryDataReturn ret = new QueryDataReturn();
			Log.Trace(qi.QueryText, -100, "Query", 1);

            // Call the appropriate table
            QueryTable qo;
            // The order of the checks sets priority: settings first, then the service controller,
            // and any other name goes to the per-site statistics handler.
            if (ServerSettings.HandlesTable(qi.TableName))
                qo = ServerSettings.Settings;
            else if (ServiceWorker.HandlesTable(qi.TableName))
				qo = new ServiceWorker();
			else
                qo = new QueryTable_StatsItem();

            // A query type with no case here leaves ret as the empty result made above, so the
            // caller gets an empty return rather than an error.
            switch (qi.QueryType)
            {
                case QueryTypes.SelectQuery:
                    // The cast assumes QueryType matches the runtime class of qi; a mismatch
                    // throws InvalidCastException.
                    ret = qo.InternalExecuteSelectQuery((SQLSelectQuery)qi, task);
                    break;
                case QueryTypes.UpdateQuery:
                    ret = qo.InternalExecuteUpdateQuery((SQLUpdateQuery)qi);
                    break;
                case QueryTypes.InsertQuery:
                    ret = qo.InternalExecuteInsertQuery((SQLInsertQuery)qi);
                    break;
                case QueryTypes.DeleteQuery:
                    ret = qo.InternalExecuteDeleteQuery((SQLDeleteQuery)qi);
                    break;
            }
            return ret;
        }
        
		public static QueryDataReturn ExecuteQuery(SQLQuery qi)
		{
			// A null task is passed on to the select handler, which must accept it.
			return ExecuteQuery(qi, null);
		}


        /// <summary>
        /// Executes a SELECT table query
        /// </summary>
        /// <param name="qi">SELECT query</param>
        /// <returns>Query results</returns>
        protected virtual QueryDataReturn InternalExecuteSelectQuery(SQLSelectQuery qi, QueryTask task)
        {
            // The base handlers return an empty result, so a subclass that does not override an
            // operation quietly answers it with no data.
            return new QueryDataReturn();
        }


        /// <summary>
        /// Executes an UPDATE table query
        /// </summary>
        /// <param name="qi">UPDATE query</param>
        /// <returns>Query results</returns>
        protected virtual QueryDataReturn InternalExecuteUpdateQuery(SQLUpdateQuery qi)
        {
            return new QueryDataReturn();
        }


        /// <summary>
        /// Executes an INSERT table query
        /// </summary>
        /// <param name="qi">INSERT query</param>
        /// <returns>Query results</returns>
        protected virtual QueryDataReturn InternalExecuteInsertQuery(SQLInsertQuery qi)
        {
            return new QueryDataReturn();
        }


        /// <summary>
        /// Executes a DELETE table query
        /// </summary>
        /// <param name="qi">DELETE query</param>
        /// <returns>Query results</returns>
        protected virtual QueryDataReturn InternalExecuteDeleteQuery(SQLDeleteQuery qi)
        {
            return new QueryDataReturn();
        }


        /// <summary>
        /// Filters the results of a query
        /// </summary>
        /// <param name="dt">Datatable of values to filter</param>
        /// <param name="whereClause">WHERE clause</param>
        /// <param name="orderClause">ORDER BY clause</param>
        /// <param name="TopCount">Number of records to return from the top of the set</param>
        /// <returns>Query results</returns>
        protected QueryDataReturn FilterResults(DataTable dt, string whereClause, string orderClause, int TopCount)
        {
            QueryDataReturn qdr = new QueryDataReturn();
            // Only names, types and expressions are copied; keys, constraints and defaults are not
            // carried into the output table.
            DataTable dtOut = new DataTable(dt.TableName);

            // Copy column structure
            foreach (DataColumn dc in dt.Columns)
                dtOut.Columns.Add(dc.ColumnName, dc.DataType, dc.Expression);

            // Get records to use
            DataRow[] rows = dt.Select(whereClause, orderClause);
            // TopCount of 0 means no limit. Any negative value returns no rows, because the count
            // check stops the loop at once.
            if (TopCount == 0)
            {
                foreach (DataRow row in rows)
                    dtOut.Rows.Add(row.ItemArray);
            }
            else
            {
                int count = 0;
                foreach (DataRow row in rows)
                {
                    // Rows are already ordered by orderClause, so with TopCount 3 the first three
                    // sorted matches are kept.
                    if (count >= TopCount) break;
                    dtOut.Rows.Add(row.ItemArray);
                    count++;
                }
            }
            qdr.TableData = dtOut;
            return qdr;
        }


        /// <summary>
        /// Filters the results of a query
        /// </summary>
        /// <param name="dt">Datatable of values to filter</param>
        /// <param name="whereClause">WHERE clause</param>
        /// <param name="orderClause">ORDER BY clause</param>
        /// <returns>Query results</returns>
        protected QueryDataReturn FilterResults(DataTable dt, string whereClause, string orderClause)
        {
            // A top count of 0 returns every matching row.
            return FilterResults(dt, whereClause, orderClause, 0);
        }
	}
}
