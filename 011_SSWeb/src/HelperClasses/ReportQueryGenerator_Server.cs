/*
 * Turns one report render item's settings into the text of a table-function query plus a list of
 * extra name=value settings. GenerateQuery must run before QueryText and OtherValues are read: it
 * resolves the report item, fills in a default sort, builds the query through FormatQuery and
 * records any GroupBy value.
 */
using System;
using System.Collections.Generic;
using System.Text;
using RalveLia.Config;
using RalveLia.Config.V2;
using RalveLia.Config.Json;
using RalveLia.Config.Json.Grouping;
using RalveLia.Config.Extensions;
using RalveLia.Config.Exceptions;
using RalveLia.Config.V3;
using EvbeDex.Common;

namespace SSWeb.HelperClasses
{
	public class ReportQueryGenerator_Server
	{
		private ReportRenderItem_Server rri;

		public string QueryText
		{
			get { return this.queryText; }
		}
		public string[] OtherValues
		{
			get { return this.otherValuesList.ToArray(); }
		}

		private string queryText = "";
		private List<string> otherValuesList = new List<string>();

		public ReportQueryGenerator_Server(ReportRenderItem_Server rri)
		{
			this.rri = rri;
		}

		/// <summary>
		/// The report item comes from rri.ri if set, else from the global report config by id, else
		/// an empty ReportItem. An empty orderBy is replaced by the item's default sort in the
		/// settings object itself, so the caller sees that change too.
		/// </summary>
		public void GenerateQuery()
		{
			var ri = new ReportItem();
			if (rri.ri != null)
				ri = rri.ri;
			else if (rri.settings.reportItemId != "")
				ri = Global.ReportConfig.GetReportItem(rri.settings.reportItemId);

			if (rri.settings.orderBy == "")
				rri.settings.orderBy = ri.DefaultSort;

			queryText = FormatQuery(ri);
			this.otherValuesList.Clear();
			if (rri.settings.GroupBy.HasValue())
				this.otherValuesList.Add(string.Format("GroupBy={0}", rri.settings.GroupBy));
		}
		
        protected string FormatQuery(ReportItem ri)
		{
            StringBuilder sbTempWhereClause = new StringBuilder();
            StringBuilder sbTempOrderByClause = new StringBuilder();

            StringBuilder sbOtherParams = new StringBuilder();

            // Non-blank filters are wrapped in parentheses and joined with and: x=1, a blank entry
            // and y=2 give where (x=1) and (y=2), while no filters give no where clause.
            foreach (string s in ri.QueryWheres)
            {
                if (s.Trim().Length > 0)
                {
                    if (sbTempWhereClause.Length > 0)
                        sbTempWhereClause.Append(" and ");
                    
                    sbTempWhereClause.AppendFormat(" ({0}) ", s);
                }
            }
            if (sbTempWhereClause.Length > 0)
                sbTempWhereClause.Insert(0, " where ");

            // Each extra parameter is appended after a comma so it follows the row limit in the
            // function's argument list.
            foreach (string s in ri.QueryParams)
            {
                if (s.Trim().Length > 0)
                    sbOtherParams.AppendFormat(",{0}", s);
            }

            // An ordering that IsSafeOrderBy rejects is dropped entirely, leaving the query
            // without an order by clause.
            if (rri.settings.orderBy.Length > 0 && IsSafeOrderBy(rri.settings.orderBy))
                sbTempOrderByClause.AppendFormat("order by {0}", rri.settings.orderBy);

		    int actualMaxRows = rri.settings.maxRows;

            // Summary tables always pass 0 as the row limit, ignoring the user's maxRows.
            if (ri.TableType == (int)ReportItemTableType.Summary)
                actualMaxRows = 0;

		    // Example shape: select * from T(0,'start','stop',100,p1) where (x=1) order by Hits
		    // desc.
		    string qText = string.Format("select * from {0}({1},'{2}','{3}',{4}{5}) {6} {7}",
			                             ri.QueryTable,
			                             0,
			                             DateTimeHelper.ToString(rri.settings.startDate),
			                             DateTimeHelper.ToString(rri.settings.stopDate),
			                             actualMaxRows,
			                             sbOtherParams,
			                             sbTempWhereClause,
			                             sbTempOrderByClause);
            
            return qText;
		}

        /// <summary>
        /// Accepts a comma-separated list where each term is one column token made of letters,
        /// digits, _ . [ ] or a double quote, optionally followed by asc or desc in any case.
        /// Example: Hits desc, [Name] passes; Hits; fails on the semicolon, and a trailing comma
        /// fails because its empty term has no tokens.
        /// </summary>
        private static bool IsSafeOrderBy(string orderBy)
        {
            foreach (string term in orderBy.Split(','))
            {
                string[] tokens = term.Split(new[] { ' ', '\t', '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
                if (tokens.Length < 1 || tokens.Length > 2)
                    return false;

                foreach (char c in tokens[0])
                {
                    if (!char.IsLetterOrDigit(c) && c != '_' && c != '.' && c != '[' && c != ']' && c != '"')
                        return false;
                }

                if (tokens.Length == 2
                    && !string.Equals(tokens[1], "asc", StringComparison.OrdinalIgnoreCase)
                    && !string.Equals(tokens[1], "desc", StringComparison.OrdinalIgnoreCase))
                    return false;
            }

            return true;
        }
	}
}
