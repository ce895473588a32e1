/*
 * Splits the tokens of a DELETE statement into a from clause and a where clause. It rejects tokens
 * that belong to other kinds of statement, and it rejects any delete that lacks a table or a where
 * clause.
 */
using System;
using System.Text;
using EvbeDex;

namespace SStatSvc.SQL
{
	public class SQLDeleteQuery : SQLQuery
	{
		public string fromClause = string.Empty;
		public string whereClause = string.Empty;

		private enum QueryPartType
		{
			None,
			FromStatement,
			WhereStatement
		};
		
		public SQLDeleteQuery(string queryTextIn,string[] queryParts)
		{
			// Tokens seen before any FROM or WHERE fall into the None state and are dropped.
			QueryPartType partType = QueryPartType.None;
			StringBuilder sbFrom = new StringBuilder();
			StringBuilder sbWhere = new StringBuilder();

			#region Parse queryparts
			this.QueryText = queryTextIn;
			foreach(string queryPart in queryParts)
			{
				if(queryPart.Length > 0)
				{
					switch(queryPart.ToLower())
					{
						case("delete"):continue;
						case("update"):
						case("set"):
						case("insert"):
						case("into"):
						case("values"):
						case("select"):
						case("group"):
						case("order"):
						case("by"):
							// A bare reserved word throws wherever it appears, even inside the
							// where clause; a quoted 'order' stays one token with its quotes, so
							// it does not match here.
							throw new Exception("Could not parse query (reserved word incorrectly used): " + this.QueryText);
						case("from"):
							partType = QueryPartType.FromStatement;
							continue;
						case("where"):
							partType = QueryPartType.WhereStatement;
							continue;
						default:
							switch(partType)
							{
								case QueryPartType.FromStatement:
									// Tokens are joined with single spaces, and the trailing space
									// is trimmed afterwards.
									sbFrom.Append(queryPart);
									sbFrom.Append(' ');
									break;
								case QueryPartType.WhereStatement:
									sbWhere.Append(queryPart);
									sbWhere.Append(' ');
									break;
							}
							continue;
					}
				}
			}
			// The table name is lower-cased, while the where clause keeps its case for the values
			// it compares.
			this.fromClause = sbFrom.ToString().Trim().ToLower();
			this.whereClause = sbWhere.ToString().Trim();
			#endregion

			#region Validation checks
			if(this.fromClause.Length == 0)
				throw new Exception("Could not parse query (must specify a table name): " + this.QueryText);
			// A delete without a WHERE clause is refused, so a delete of a whole table cannot be
			// expressed.
			if(this.whereClause.Length == 0)
				throw new Exception("Must specify a where clause for a delete statement: " + this.QueryText);
			#endregion

			this.QueryType = QueryTypes.DeleteQuery;
		}
	}
}
