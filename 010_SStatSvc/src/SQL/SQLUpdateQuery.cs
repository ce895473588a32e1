/*
 * Parses an UPDATE query, already split into words, into its table, set and where text, then
 * splits the set text into separate assignments. The constructor walks the words in order. The
 * keywords update, set and where choose which builder receives the words that follow them, and
 * select, from, group, order or by anywhere throws. Once all words are read, each clause must be
 * non-empty. The set clause is then cut at commas that lie outside quoted strings, and each piece
 * is unwrapped and stored in setStatements before QueryType is set.
 */
using System;
using System.Collections;
using System.Text;
using System.Text.RegularExpressions;

namespace SStatSvc.SQL
{
    /// <summary>
    /// Basic update query object
    /// </summary>
    public class SQLUpdateQuery : SQLQuery
    {
        #region Member Variables

        public string updateClause = string.Empty;
        public string setClause = string.Empty;
        public string whereClause = string.Empty;
        public ArrayList setStatements = new ArrayList();

        #endregion

        #region Character Information

        /// <summary>
        /// Matches one or more of either a single-quoted string, where '' counts as an escaped
        /// quote, or any non-comma character. Commas inside quotes therefore do not split: "a =
        /// 'x,y', b = 2" yields "a = 'x,y'" and " b = 2".
        /// </summary>
        private const string SETSTATEMENT_PATTERN = @"((?:\'(?:\'\'|[^\'])*\')|[^,])+";

        enum QueryPartType
        {
            None,
            UpdateStatement,
            SetStatement,
            WhereStatement,
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Standard constructor. Sets query type and starting values.
        /// </summary>
        /// <param name="queryTextIn">Query being parsed</param>
        /// <param name="queryParts">Array of the parts of the query</param>
        public SQLUpdateQuery(string queryTextIn, string[] queryParts)
        {
            QueryPartType partType = QueryPartType.None; // No part
            StringBuilder tempUpdateClause = new StringBuilder();		// The table being updated
            StringBuilder tempSetClause = new StringBuilder();			// The set
            StringBuilder tempWhereClause = new StringBuilder();		// The where conditions

            // Step 1 - Extract query info from query string
            QueryText = queryTextIn;

            foreach (string temp in queryParts)
            {
                // Empty parts are skipped, so repeated separators in the split query add nothing.
                if (temp.Length > 0)
                {
                    // The comparison is case-insensitive, and any part equal to one of these words
                    // acts as a keyword wherever it appears in the query.
                    switch (temp.ToLower())
                    {
                        case "select":
                        case "from":
                        case "group":
                        case "order":
                        case "by":
                            throw new Exception("Could not parse query (reserved word incorrectly used): " + QueryText);
                        case "update":
                            partType = QueryPartType.UpdateStatement;
                            continue;
                        case "set":
                            partType = QueryPartType.SetStatement;
                            continue;
                        case "where":
                            partType = QueryPartType.WhereStatement;
                            continue;
                        default:
                            // Words seen before the first update keyword leave partType at None
                            // and are dropped.
                            switch (partType)
                            {
                                case QueryPartType.UpdateStatement:
                                    tempUpdateClause.Append(temp);
                                    tempUpdateClause.Append(' ');
                                    break;
                                case QueryPartType.SetStatement:
                                    tempSetClause.Append(temp);
                                    tempSetClause.Append(' ');
                                    break;
                                case QueryPartType.WhereStatement:
                                    tempWhereClause.Append(temp);
                                    tempWhereClause.Append(' ');
                                    break;
                            }
                            continue;
                    }
                }
            }
            // The builders rejoin words with single spaces, and Trim removes the trailing space.
            // The table name and set text are lowercased, including any quoted values in the set
            // text.
            updateClause = tempUpdateClause.ToString().Trim().ToLower();
            setClause = tempSetClause.ToString().Trim().ToLower();
            // The where text keeps its original case.
            whereClause = tempWhereClause.ToString().Trim();

            if (updateClause.Length == 0)
                throw new Exception("Could not parse query (must specify a table name): " + QueryText);

            if (setClause.Length == 0)
                throw new Exception("Could not parse query (must specify a set statement): " + QueryText);

            if (whereClause.Length == 0)
                throw new Exception("Could not parse query (must specify a where statement): " + QueryText);

            Regex r = new Regex(SETSTATEMENT_PATTERN, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            MatchCollection setStatementMatches = r.Matches(setClause);

            string tempValue;
            foreach (Match match in setStatementMatches)
            {
                // Each match adds only its whole value, so every set piece appears in the list
                // once.
                Group group = match.Groups[0];
                {
                    // One layer each of [], then (), then '' is stripped, in that order, so
                    // "[(x)]" becomes "x". Doubled quotes are then collapsed, so "'it''s'" becomes
                    // "it's".
                    tempValue = group.Value.Trim();
                    if (tempValue.StartsWith("[") && tempValue.EndsWith("]"))
                        tempValue = tempValue.Substring(1, tempValue.Length - 2);
                    if (tempValue.StartsWith("(") && tempValue.EndsWith(")"))
                        tempValue = tempValue.Substring(1, tempValue.Length - 2);
                    if (tempValue.StartsWith("'") && tempValue.EndsWith("'"))
                        tempValue = tempValue.Substring(1, tempValue.Length - 2);
                    setStatements.Add(tempValue.Replace("''", "'"));
                }

            }

            // setClause is already known to be non-empty, so this only triggers when it holds
            // nothing but commas.
            if (setStatements.Count == 0)
                throw new Exception("Could not parse query (Must have a valid set statement): " + QueryText);

            // The query type is set only after every check above has passed.
            QueryType = QueryTypes.UpdateQuery;
        }

        #endregion
    }
}
