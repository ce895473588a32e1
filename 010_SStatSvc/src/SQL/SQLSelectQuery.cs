/*
 * Parses a restricted SELECT statement, given both as text and as word tokens, into lowercased
 * clause strings, a select column list, parameters written in parentheses after the table name,
 * and a list of WHERE conditions. The constructor does all parsing: one pass over the tokens
 * assigns each to a clause, then regular expressions split the columns, the table parameters and
 * the conditions. It throws for a statement without a table or a column, or one that contains a
 * data-changing keyword. Afterwards ValuePassesWhere tests a column value against every condition
 * that names that column.
 */
using System;
using System.Collections;
using System.Text;
using System.Text.RegularExpressions;
using RalveLia.Config;

namespace SStatSvc.SQL
{
    public class SQLSelectQuery : SQLQuery
    {
        /// <summary>
        /// Matches one select column: a run of non-comma characters in which a single-quoted
        /// string, with '' as an escaped quote, is taken whole, so a comma inside quotes does not
        /// split; for a, 'x,y', [b] it yields a, 'x,y' and [b].
        /// </summary>
        private const string COLUMNS_PATTERN = @"((?:\'(?:\'\'|[^\'])*\')|[^,])+";
        /// <summary>
        /// Matches either a quoted string, with no escaping inside, or a run of word characters;
        /// the first match in the from clause is the table and the others are parameters.
        /// </summary>
        private const string FROM_PARAMETERS_PATTERN = @"(?:\'[^\']*\')|\w+";

        private enum QueryPartType
        {
            None,
            SelectStatement,
            FromStatement,
            WhereStatement,
            GroupStatement,
            OrderStatement
        }

        // select 
        private string selectClause = string.Empty;

        // from
        public string fromClause = string.Empty;
        public ArrayList selectColumns = new ArrayList();
        /// <summary>
        /// Parameters lowercased for comparison; paramValuesRaw holds the same values in their
        /// original case, at the same positions.
        /// </summary>
        public ArrayList paramValues = new ArrayList();
        public ArrayList paramValuesRaw = new ArrayList();
        
        // where
        public string whereClause = string.Empty;
        /// <summary>
        /// WhereClause objects built by ParseWhereStatements; ValuePassesWhere requires every one
        /// on a column to pass.
        /// </summary>
        public ArrayList whereClauses = new ArrayList();

        // group by
        public string groupByClause = string.Empty;

        // order by
        public string orderByClause = string.Empty;

        public SQLSelectQuery(string queryTextIn, string[] queryParts)
        {
            // Tokens before the first keyword match no state and are dropped.
            QueryPartType parseLocation = QueryPartType.None;

            StringBuilder sbSelectClause = new StringBuilder();
            StringBuilder sbFromClause = new StringBuilder();
            StringBuilder sbWhereClause = new StringBuilder();
            StringBuilder sbGroupByClause = new StringBuilder();
            StringBuilder sbOrderByClause = new StringBuilder();

            QueryText = queryTextIn;

            foreach (string queryPart in queryParts)
            {
                if (queryPart.Length > 0)
                {
                    // Keywords are recognised as whole tokens, in any case and at any position, so
                    // such a token switches state wherever it appears.
                    switch (queryPart.ToLower())
                    {
                        // skip these keywords
                        case "by":
                            // Dropping "by" lets "group by" and "order by" work through the group
                            // and order keywords alone.
                            break;

                        // throw an error for these keywards
                        case "update":
                        case "set":
                        case "insert":
                        case "into":
                        case "values":
                            // A data-changing keyword anywhere in the tokens rejects the whole
                            // query.
                            throw new Exception("Could not parse query (reserved word incorrectly used): " + QueryText);

                        // valid keywords
                        case "select":
                            parseLocation = QueryPartType.SelectStatement; break;
                        case "from":
                            parseLocation = QueryPartType.FromStatement; break;
                        case "where":
                            parseLocation = QueryPartType.WhereStatement; break;
                        case "group":
                            parseLocation = QueryPartType.GroupStatement; break;
                        case "order":
                            parseLocation = QueryPartType.OrderStatement; break;

                        // populate based on where we are in the parsing
                        default:
                            switch (parseLocation)
                            {
                                case QueryPartType.SelectStatement:
                                    // Each token is appended with a trailing space; the Trim below
                                    // removes the last one, so tokens are rejoined with single
                                    // spaces.
                                    sbSelectClause.Append(queryPart); sbSelectClause.Append(' '); break;
                                case QueryPartType.FromStatement:
                                    sbFromClause.Append(queryPart); sbFromClause.Append(' '); break;
                                case QueryPartType.WhereStatement:
                                    sbWhereClause.Append(queryPart); sbWhereClause.Append(' '); break;
                                case QueryPartType.GroupStatement:
                                    sbGroupByClause.Append(queryPart); sbGroupByClause.Append(' '); break;
                                case QueryPartType.OrderStatement:
                                    sbOrderByClause.Append(queryPart); sbOrderByClause.Append(' '); break;
                            }
                            break;
                    }
                }
            }

            // Select, group and order text is lowercased here; from and where keep their case for
            // now, because paramValuesRaw needs the original form.
            this.selectClause = sbSelectClause.ToString().Trim().ToLower();
            this.fromClause = sbFromClause.ToString().Trim();
            this.whereClause = sbWhereClause.ToString().Trim();
            this.groupByClause = sbGroupByClause.ToString().Trim().ToLower();
            this.orderByClause = sbOrderByClause.ToString().Trim().ToLower();


            if (fromClause.Length == 0)
                throw new Exception("Could not parse query (must specify a table name): " + QueryText);

            // parse the select columns first
            Regex r = new Regex(COLUMNS_PATTERN, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            MatchCollection columns = r.Matches(selectClause);
            string column;
            foreach (Match columnMatch in columns)
            {
                // Only the whole match is used as the column; one wrapper of brackets, parentheses
                // and then quotes is removed.
                foreach (Group columnGroup in new Group[] { columnMatch })
                {
                    column = columnGroup.Value.Trim();
                    // For example [Name] gives Name, (x) gives x and ['a'] gives a; doubled quotes
                    // in the value are then folded to one.
                    if (column.StartsWith("[") && column.EndsWith("]"))
                        column = column.Substring(1, column.Length - 2);
                    if (column.StartsWith("(") && column.EndsWith(")"))
                        column = column.Substring(1, column.Length - 2);
                    if (column.StartsWith("'") && column.EndsWith("'"))
                        column = column.Substring(1, column.Length - 2);
                    selectColumns.Add((column.Replace("''", "'")));
                }
            }

            // An empty select clause produces no matches and stops here.
            if (selectColumns.Count == 0)
                throw new Exception("Could not parse query (must specify at least one column): " + QueryText);


            // look for parameters, defined as following the table
            // replace the from clause with just the table name
            // store the parameters in paramValues
            if (fromClause.IndexOf('(') > -1)
            {
                r = new Regex(FROM_PARAMETERS_PATTERN, RegexOptions.IgnoreCase);
                columns = r.Matches(fromClause);
                int currentCol = 0;
                foreach (Match columnMatch in columns)
                {
                    // The pattern has no capturing groups, so Groups holds only the whole match,
                    // and currentCol counts matches.
                    foreach (Group columnGroup in columnMatch.Groups)
                    {
                        if (currentCol > 0)
                        {
                            column = columnGroup.Value.Replace("''", "'");
                            // An empty quoted parameter '' has become a lone quote after the
                            // replace, and is stored as an empty string.
                            if (column == "'")
                            {
                                this.paramValues.Add(string.Empty);
                                this.paramValuesRaw.Add(string.Empty);
                            }
                            else if (column == "''")
                            {
                                this.paramValues.Add("'");
                                this.paramValuesRaw.Add("'");
                            }
                            else if (column.StartsWith("'") && column.EndsWith("'"))
                            {
                                this.paramValues.Add(column.Substring(1, column.Length - 2).ToLower());
                                this.paramValuesRaw.Add(column.Substring(1, column.Length - 2));
                            }
                            else
                            {
                                this.paramValues.Add(column.ToLower());
                                this.paramValuesRaw.Add(column);
                            }
                        }
                        else
                        {
                            fromClause = columnGroup.Value.ToLower();
                        }
                        currentCol++;
                    }
                }
            }
            // Lowercases the table when there were no parentheses; with them, it is already the
            // lowercased first match.
            fromClause = (fromClause).ToLower();


            QueryType = QueryTypes.SelectQuery;

            // Runs last because it reads the whereClause set above.
            ParseWhereStatements();
        }

        /// <summary>
        /// True when no condition names the column; otherwise every condition on that column must
        /// pass, and column names are compared with ordinal, case-sensitive Equals.
        /// </summary>
        public bool ValuePassesWhere(string columnName, string val)
        {
            foreach (WhereClause wc in this.whereClauses)
            {
                if (columnName.Equals(wc.Item))
                {
                    if (!wc.ValuePasses(val))
                        return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Same rule for integer values, using the int overload of ValuePasses.
        /// </summary>
        public bool ValuePassesWhere(string columnName, int val)
        {
            foreach (WhereClause wc in this.whereClauses)
            {
                if (columnName.Equals(wc.Item))
                {
                    if (!wc.ValuePasses(val))
                        return false;
                }
            }
            return true;
        }

        private void ParseWhereStatements()
        {
            this.whereClauses.Clear();

            // Conditions are parsed from a lowercased copy; the whereClause field keeps its case.
            string whereRemainder = this.whereClause.ToLower();
            string pieceWhere;
            while (whereRemainder.Length > 0)
            {
                pieceWhere = "";
                // The search is for the whole word "and" outside single-quoted values.
                Match andMatch = Regex.Match(whereRemainder, @"\band\b(?=(?:[^']*'[^']*')*[^']*$)");
                int idxAnd = andMatch.Success ? andMatch.Index : -1;
                if (idxAnd == -1)
                {
                    pieceWhere = whereRemainder.Trim();
                    whereRemainder = string.Empty;
                }
                else
                {
                    // An "and" at the very start leaves the piece empty, and an empty piece finds
                    // no operator and is skipped.
                    if (idxAnd != 0)
                        pieceWhere = whereRemainder.Substring(0, idxAnd).Trim();

                    // Skips the three letters of "and"; for a=1 and b=2 the piece is a=1 and the
                    // remainder becomes b=2.
                    if ((whereRemainder.Length > idxAnd+3))
                        whereRemainder = whereRemainder.Substring(idxAnd + 3).Trim();
                    else
                        whereRemainder = string.Empty;
                }

                // Removes one outer pair of parentheses around a single condition.
                if (pieceWhere.StartsWith("(") && pieceWhere.EndsWith(")"))
                    pieceWhere = pieceWhere.Substring(1, pieceWhere.Length - 2);

                WhereClause wc = null;
                // Sentinel larger than any real position; the operator found at the smallest index
                // wins.
                int index = 9999999;
                int thisIdx = -1;
                // Two-character operators are tested before "<", ">" and "=", and a later test
                // replaces the choice only at a strictly smaller index, so x <= 5 stays LTE rather
                // than LT; " not like " also starts before the " like " inside it.
                thisIdx = pieceWhere.IndexOf("<="); if (thisIdx != -1 && thisIdx < index) { index = thisIdx; wc = new WhereClauseLTE(); }
                thisIdx = pieceWhere.IndexOf(">="); if (thisIdx != -1 && thisIdx < index) { index = thisIdx; wc = new WhereClauseGTE(); }
                thisIdx = pieceWhere.IndexOf("<>"); if (thisIdx != -1 && thisIdx < index) { index = thisIdx; wc = new WhereClauseNEQ(); }
                thisIdx = pieceWhere.IndexOf("!="); if (thisIdx != -1 && thisIdx < index) { index = thisIdx; wc = new WhereClauseNEQ(); }
                thisIdx = pieceWhere.IndexOf(" not like "); if (thisIdx != -1 && thisIdx < index) { index = thisIdx; wc = new WhereClauseNOTLIKE(); }
                thisIdx = pieceWhere.IndexOf(" like "); if (thisIdx != -1 && thisIdx < index) { index = thisIdx; wc = new WhereClauseLIKE(); }
                thisIdx = pieceWhere.IndexOf('<'); if (thisIdx != -1 && thisIdx < index) { index = thisIdx; wc = new WhereClauseLT(); }
                thisIdx = pieceWhere.IndexOf('>'); if (thisIdx != -1 && thisIdx < index) { index = thisIdx; wc = new WhereClauseGT(); }
                thisIdx = pieceWhere.IndexOf('='); if (thisIdx != -1 && thisIdx < index) { index = thisIdx; wc = new WhereClauseEQ(); }

                // Pieces with no operator, or pieces that the chosen clause's Parse rejects, are
                // dropped without an error.
                if (wc != null && wc.Parse(pieceWhere, index))
                    whereClauses.Add(wc);
            }
        }
    }
}
