/*
 * Builds the SQL text for a server report item in the same shape as the site report query, but
 * without a site id, per-user filters, interactive file name or group by clause. GenerateQuery
 * resolves the report item and replaces an empty OrderBy, or one with characters other than word
 * characters, spaces, commas, dots and brackets, with the item's DefaultSort on the shared
 * settings. It then formats the query and rebuilds the list of extra values, which holds at most a
 * GroupBy entry.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using RalveLia.Config.V3;
using EvbeDex.Common; using EvbeDex.Common.Utilities;
using SSWeb.HelperClasses.Files;

namespace SSWeb.HelperClasses.Reports
{
    /// <summary>
    /// Classify to generate report query for server manager
    /// </summary>
    public class ServerReportQueryGenerator
    {
        private readonly ServerReportRenderItem _rri;
        private readonly List<string> _otherValuesList = new List<string>();

        /// <summary>
        /// Gets ts the query text.
        /// </summary>
        private string QueryText { get; set; } = "";

        /// <summary>
        /// Initializes this instance.
        /// </summary>
        public ServerReportQueryGenerator(ServerReportRenderItem rri)
        {
            _rri = rri;
        }

        /// <summary>
        /// Generates the query.
        /// </summary>
        public void GenerateQuery()
        {
            ReportItem ri = new ReportItem();
            // Same resolution as for site reports: the existing item, else a lookup by id, else a
            // blank ReportItem.
            if (_rri.TheReportItem != null) ri = _rri.TheReportItem;
            else if (_rri.TheReportSettings.ReportItemId != "") ri = ConfigFileLoader.ReportConfig.GetReportItem(_rri.TheReportSettings.ReportItemId);
            // sorting
            if (_rri.TheReportSettings.OrderBy == "" || !Regex.IsMatch(_rri.TheReportSettings.OrderBy ?? "", @"^[\w\s,\.\[\]]*$")) _rri.TheReportSettings.OrderBy = ri.DefaultSort;
            //parameterize query
            QueryText = FormatQuery(ri);
            // add other things that may not be returned via previous queries
            _otherValuesList.Clear();
            // The list is cleared just before this, so each call leaves at most one GroupBy entry;
            // GroupBy never goes into the query text here.
            if (_rri.TheReportSettings.GroupBy.HasValue()) _otherValuesList.Add($"GroupBy={_rri.TheReportSettings.GroupBy}");
        }

        private string FormatQuery(ReportItem ri)
        {
            var reportFilterString = new StringBuilder();
            var orderByString = new StringBuilder();
            var strOtherQueryVals = new StringBuilder();
            foreach (var where in ri.QueryWheres)
            {
                if (where.Trim().Length > 0)
                {
                    if (reportFilterString.Length > 0) reportFilterString.Append(" and ");
                    reportFilterString.AppendFormat(" ({0}) ", where);
                }
            }
            // add where clause
            if (reportFilterString.Length > 0) reportFilterString.Insert(0, " where ");
            //add in query defaults
            foreach (var defaultVal in ri.QueryParams)
            {
                // Non-blank parameters are appended after maxRows, each prefixed by a comma.
                if (defaultVal.Trim().Length > 0) strOtherQueryVals.AppendFormat(",{0}", defaultVal);
            }
            // order sort
            if (_rri.TheReportSettings.OrderBy.HasValue()) orderByString.AppendFormat("order by {0}", _rri.TheReportSettings.OrderBy);

            var startDate = _rri.TheReportSettings.StartDate;
            var stopDate = _rri.TheReportSettings.StopDate;
            var maxRows = _rri.TheReportSettings.MaxRows;

            // {0} in this interpolated string is the integer 0, so the first function argument is
            // always 0; e.g. select * from T(0,'<start>','<stop>',50)  where  (a)  order by Name,
            // with OrderBy inserted untrimmed.
            return $"select * from {ri.QueryTable}({0}," +
                   $"'{DateTimeHelper.ToString(startDate)}'," +
                   $"'{DateTimeHelper.ToString(stopDate)}'," +
                   $"{maxRows}{strOtherQueryVals}) " +
                   $"{reportFilterString} " +
                   $"{orderByString}";
        }
    }
}
