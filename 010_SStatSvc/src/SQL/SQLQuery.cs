/*
 * Tokenises SQL text with a regular expression and builds the query subclass named by the first
 * token, recording a lower-cased table name. Text with no tokens, or with an unrecognised first
 * word, returns a plain SQLQuery whose QueryType is left at its default. GetVariable reads
 * "name=value" entries from otherVariables.
 */
using System;
using System.Collections;
using System.Text.RegularExpressions;
using EvbeDex;

namespace SStatSvc.SQL
{
	public class SQLQuery
	{
		/// <summary>
		/// The alternatives, in order, are: a single-quoted string with '' escapes, a bracketed
		/// name with an optional owner prefix and dot, any run of non-space characters with an
		/// optional prefix, and a prefixed star.
		/// </summary>
		const string QueryPartPattern = "\\'(?:\\'\\'|[^\\'])*\\'|\\[(?:\\S+\\s*\\.\\s*)?\\S+\\]|(?:\\S+\\s*\\.\\s*)?\\S+|(?:\\S+\\s*\\.\\s*)?\\*"; 

		public QueryTypes QueryType;
		public string QueryText;
		public string TableName = "";
		public string[] otherVariables = new string[0];

		public static SQLQuery Parse(string queryText)
		{
			SQLQuery ret = new SQLQuery();
			string[] queryPart;
			
			System.Collections.ArrayList queryParts = new System.Collections.ArrayList();
			Regex getQueryParts = new Regex(QueryPartPattern, RegexOptions.Singleline | RegexOptions.IgnoreCase);
			MatchCollection queryMatches = getQueryParts.Matches(queryText);
			foreach(Match parser in queryMatches)
			{
				// The pattern has only non-capturing groups, so Groups holds group 0 alone and
				// each match adds one token.
				foreach(Group grp in parser.Groups)
				{
					queryParts.Add(grp.Value);
				}
			}
			if(queryParts.Count == 0)
				return ret;
			
			queryPart = (string[])queryParts.ToArray(typeof(string));
			switch(queryPart[0].ToLower())
			{
				case("select"):
					ret = new SQLSelectQuery(queryText,queryPart);
					ret.TableName = ((SQLSelectQuery)ret).fromClause.ToLower();
					break;
				case("update"):
					ret = new SQLUpdateQuery(queryText,queryPart);
					ret.TableName = ((SQLUpdateQuery)ret).updateClause.ToLower();
					break;
				case("insert"):
					ret = new SQLInsertQuery(queryText,queryPart);
					ret.TableName = ((SQLInsertQuery)ret).intoClause.ToLower();
					break;
				case("delete"):
					ret = new SQLDeleteQuery(queryText,queryPart);
					ret.TableName = ((SQLDeleteQuery)ret).fromClause.ToLower();
					break;
			}
			// Cuts the name at its first '(', e.g. "hits(a,b)" becomes "hits"; a '(' at index 0 is
			// left in place.
			if (ret.TableName.IndexOf('(')>0)
				ret.TableName=ret.TableName.Substring(0,ret.TableName.IndexOf('('));
			return ret;
		}

		public string GetVariable(string ID)
		{
			// The first entry that starts with "ID=" and has a nonempty value wins, and matching
			// is case-sensitive; e.g. ID "site" with "site=12" returns "12", and with no such
			// entry the result is "".
			string findPattern = ID + "=";
			foreach(string otherVar in otherVariables)
			{
				if(otherVar.StartsWith(findPattern) && otherVar.Length > findPattern.Length)
					return otherVar.Substring(findPattern.Length);
			}
			return "";
		}
	}
}
