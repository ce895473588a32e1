/*
 * Parses an insert query from its split words. Words after "into" form the table clause,
 * lowercased, and words after "values" form the values clause, each joined with single spaces.
 * Words that belong to other query kinds raise an exception, as does an empty table or values
 * clause.
 */
using System;
using System.Text;

namespace SStatSvc.SQL
{
	/// <summary>
	/// Basic insert query object: insert into table (columns) values (values)
	/// </summary>
	public class SQLInsertQuery : SQLQuery
	{
		public string intoClause = string.Empty;
		public string valuesClause = string.Empty;

		private enum QueryPartType
		{
			None,
			IntoStatement,
			ValuesStatement
		};

		public SQLInsertQuery(string queryTextIn,string[] queryParts)
		{
			QueryPartType partType = QueryPartType.None;
			StringBuilder sbInto = new StringBuilder();
			StringBuilder sbValues = new StringBuilder();

			#region Parse queryparts
			this.QueryText = queryTextIn;
			// Empty parts, "insert" and words before "into" are dropped; for example, "insert",
			// "into", "Hits", "values", "(1,", "2)" give "hits" and "(1, 2)".
			foreach(string queryPart in queryParts)
			{
				if(queryPart.Length > 0)
				{
					switch(queryPart.ToLower())
					{
						case("insert"):continue;
						case("update"):
						case("set"):
						case("select"):
						case("from"):
						case("where"):
						case("group"):
						case("order"):
						case("by"):
							throw new Exception("Could not parse query (reserved word incorrectly used): " + this.QueryText);
						case("into"):
							partType = QueryPartType.IntoStatement;
							continue;
						case("values"):
							partType = QueryPartType.ValuesStatement;
							continue;
						default:
							switch(partType)
							{
								case QueryPartType.IntoStatement:
									sbInto.Append(queryPart);
									sbInto.Append(' ');
									break;
								case QueryPartType.ValuesStatement:
									sbValues.Append(queryPart);
									sbValues.Append(' ');
									break;
							}
							continue;
					}
				}
			}
			this.intoClause = sbInto.ToString().Trim().ToLower();
			// The values clause keeps its case so literal values are not changed.
			this.valuesClause = sbValues.ToString().Trim();
			#endregion

			#region Validation checks
			if(this.intoClause.Length == 0)
				throw new Exception("Could not parse query (must specify a table name): " + this.QueryText);
			if(this.valuesClause.Length == 0)
				throw new Exception("Could not parse query (must specify a values statement): " + this.QueryText);
			#endregion

			this.QueryType = QueryTypes.InsertQuery;
		}
	}
}
