/*
 * Merges report tables from several servers into one result table and a one-row footer of totals.
 * The first pass builds the combined schema: ServerName, then each column name in the order first
 * seen, with the type and expression of its first source. The footer gets ID, Items and the same
 * columns. The second pass copies each source row, adds every long and double value to the
 * footer's "total" row, and, when consolidateDate is set, folds rows with an already-seen "day"
 * value into the earlier row. Kept rows are added to the table only at the end.
 */
namespace SSWeb.HelperClasses.Reports
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;

    using RalveLia.Config.Remoting.POCO;

    public static class ServerReportsTableCombiner
    {
        /// <summary>
        /// Combine up several report RalveLia.Config.Remoting.POCO.QueryDataReturn results into one RalveLia.Config.Remoting.POCO.QueryDataReturn
        /// </summary>
        /// <param name="queryResultList"></param>
        /// <returns></returns>
        public static QueryDataReturn CombineServerReportResults(List<ServerQueryDataResult> queryResultList,
                                                                 bool consolidateDate = false)
        {
            // Public entry point; it passes straight through to CombineResults.
            return CombineResults(queryResultList, consolidateDate);
        }

        /// <summary>
        /// combines all reports results into one report result
        /// </summary>
        /// <param name="queryResultList">QueryData to combine</param>
        /// <returns>combined report data</returns>
        private static QueryDataReturn CombineResults(IEnumerable<ServerQueryDataResult> queryResultList, bool consolidateDate)
        {
            var finalData = new DataTable("results");
            finalData.Columns.Add("ServerName", typeof(string));
            var finalFooter = new DataTable("footer");
            finalFooter.Columns.Add("ID", typeof(string));
            finalFooter.Columns.Add("Items", typeof(long));

            foreach (ServerQueryDataResult serverQueryResult in queryResultList)
            {
                // Null entries and entries without table data are skipped in both passes.
                if (serverQueryResult != null && serverQueryResult.queryData.TableData != null)
                {
                    foreach (DataColumn column in serverQueryResult.queryData.TableData.Columns.Cast<DataColumn>())
                    {
                        // Columns are matched by name only, so the first source that has a name
                        // fixes its type and expression.
                        if (!finalData.Columns.Contains(column.ColumnName))
                        {
                            finalData.Columns.Add(column.ColumnName, column.DataType, column.Expression);
                            if (!finalFooter.Columns.Contains(column.ColumnName))
                                finalFooter.Columns.Add(column.ColumnName, column.DataType, column.Expression);
                        }
                    }
                }
            }
            var TemporaryRows = new List<DataRow>();
            // The footer always has exactly this one row, labelled "total", even when no source
            // has data.
            DataRow finalRow = finalFooter.NewRow();
            finalFooter.Rows.Add(finalRow);
            finalRow["ID"] = "total";

            foreach (ServerQueryDataResult serverQueryResult in queryResultList)
            {
                if (serverQueryResult != null && serverQueryResult.queryData.TableData != null)
                {
                    foreach (DataRow tmpRow in serverQueryResult.queryData.TableData.Rows.Cast<DataRow>())
                    {
                        // Per-source-row state: whether this row merged into an earlier one, and
                        // which row.
                        bool consolidationPerformed = false;
                        DataRow newRow = finalData.NewRow();
                        DataRow foundExistingRow = null;
                        int colCounter = -1;
                        foreach (DataColumn column in serverQueryResult.queryData.TableData.Columns.Cast<DataColumn>())
                        {
                            colCounter++;
                            // Every value is copied into newRow even if the row is merged later
                            // and then dropped.
                            newRow[column.ColumnName] = tmpRow[column.ColumnName];
                            // The day column is found without regard to case. When consolidating,
                            // its value must be a long because of the casts below.
                            if (column.ColumnName.ToLower() == "day")
                            {
                                if (consolidateDate)
                                {
                                    // All kept rows are searched, including rows from other
                                    // servers, so the same day is merged across servers. If
                                    // several rows match, the last one wins.
                                    foreach (DataRow row in TemporaryRows)
                                    {
                                        if ((long)row[column.ColumnName] == (long)newRow[column.ColumnName])
                                        {
                                            foundExistingRow = row;
                                            consolidationPerformed = true;
                                        }
                                    }
                                    // Skips the footer sum for the day column when consolidating.
                                    // Without consolidation a long day column is summed into the
                                    // footer like any other.
                                    continue;
                                }
                            }

                            // Only numeric columns after the day column in the source's column
                            // order are merged, since consolidationPerformed is still false before
                            // it. Example: a matched row with Visits 5 and a new row with Visits 3
                            // leave the matched row at 8, and the footer gains 3 either way.
                            if (column.DataType == typeof(long))
                            {
                                // A null merged value counts as zero, as in the footer code below.
                                if (consolidationPerformed && column.ColumnName.ToLowerInvariant() != "date")
                                    foundExistingRow[column.ColumnName] = (foundExistingRow[column.ColumnName] == DBNull.Value ? 0L : (long)foundExistingRow[column.ColumnName]) + (tmpRow[column.ColumnName] == DBNull.Value ? 0L : (long)tmpRow[column.ColumnName]);
                                long temp = 0;
                                long temp2 = 0;
                                // Missing or DBNull values count as zero on both sides of the
                                // footer sum.
                                if (finalRow[column.ColumnName] != null && finalRow[column.ColumnName] != DBNull.Value)
                                {
                                    temp = (long)finalRow[column.ColumnName];
                                }
                                if (tmpRow[column.ColumnName] != null && tmpRow[column.ColumnName] != DBNull.Value)
                                {
                                    temp2 = (long)tmpRow[column.ColumnName];
                                }
                                finalRow[column.ColumnName] = temp + temp2;
                            }
                            else if (column.DataType == typeof(double))
                            {
                                // Same merge and footer rule as for long columns, using doubles.
                                if (consolidationPerformed && column.ColumnName.ToLower() != "date")
                                    foundExistingRow[column.ColumnName] = (foundExistingRow[column.ColumnName] == DBNull.Value ? 0d : (double)foundExistingRow[column.ColumnName]) +
                                                                          (tmpRow[column.ColumnName] == DBNull.Value ? 0d : (double)tmpRow[column.ColumnName]);

                                double temp = 0;
                                double temp2 = 0;
                                if (finalRow[column.ColumnName] != null && finalRow[column.ColumnName] != DBNull.Value)
                                {
                                    temp = (double)finalRow[column.ColumnName];
                                }
                                if (tmpRow[column.ColumnName] != null && tmpRow[column.ColumnName] != DBNull.Value)
                                {
                                    temp2 = (double)tmpRow[column.ColumnName];
                                }
                                finalRow[column.ColumnName] = temp + temp2;
                            }
                        }
                        // A merged row is dropped. With consolidation off, every source row is
                        // kept.
                        if (!consolidateDate || !consolidationPerformed)
                            TemporaryRows.Add(newRow);
                    }
                }
            }

            // Rows are attached only here, so all merging above works on rows not yet in the
            // table.
            foreach (DataRow temp in TemporaryRows)
            {
                finalData.Rows.Add(temp);
            }

            return new QueryDataReturn
            {
                TableData = finalData,
                FooterData = finalFooter
            };
        }
    }
}
