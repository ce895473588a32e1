/*
 * Builds the SQL text for one report item as a call to a table function, plus a list of name=value
 * pairs for settings the query text does not carry. GenerateQuery picks the report item definition
 * and may replace the requested sort. It then calls FormatQuery, which combines the site id, date
 * range, row limit, extra parameters, the user's exclusion filters, fixed where clauses and
 * order/group clauses. The render item's settings object is shared and is changed here (OrderBy,
 * and MaxRows for some reports), so GenerateQuery must run before QueryText or OtherValues are
 * read.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.V3;
using EvbeDex.Common; using EvbeDex.Common.Utilities;
using SSWeb.HelperClasses.Files;

namespace SSWeb.HelperClasses.Reports
{
    /// <summary>
    /// Classify to generate report query
    /// </summary>
    public class ReportQueryGenerator
    {
        private readonly ReportRenderItem _rri;
        private readonly int _siteId;
        private readonly string _userName;
        /// <summary>
        /// Name=value strings collected by GenerateQuery; entries are only appended and never
        /// cleared, so a second call on the same instance adds them again.
        /// </summary>
        private readonly List<string> _otherValuesList = new List<string>();

        /// <summary>
        /// Gets ts the query text.
        /// </summary>
        public string QueryText { get; private set; } = "";

        /// <summary>
        /// The query's variables (filters, spider) that go with the query text.
        /// </summary>
        public string[] OtherValues => _otherValuesList.ToArray();

        /// <summary>
        /// Initializes this instance.
        /// </summary>
        public ReportQueryGenerator(ReportRenderItem rri, int siteId, string userName)
        {
            _rri = rri;
            _siteId = siteId;
            _userName = userName;
        }

        /// <summary>
        /// Generates the query.
        /// </summary>
        public void GenerateQuery()
        {
            ReportItem ri = new ReportItem();
            // An item already on the render item wins; otherwise it is looked up by id; with an
            // empty id the blank ReportItem above is used.
            if (_rri.TheReportItem != null) ri = _rri.TheReportItem;
            else if (_rri.TheReportSettings.ReportItemId != "") ri = ConfigFileLoader.ReportConfig.GetReportItem(_rri.TheReportSettings.ReportItemId);
            ConfigSite site = ConfigSite.GetOne(_siteId);
            // The user is loaded for this site and user name; FormatQuery reads its
            // ReportItemFilters.
            ConfigUser user = ConfigUser.GetOne(_siteId, _userName, false);
            // sorting
            if (_rri.TheReportSettings.OrderBy == "" || !Regex.IsMatch(_rri.TheReportSettings.OrderBy ?? "", @"^[\w\s,\.\[\]]*$")) _rri.TheReportSettings.OrderBy = ri.DefaultSort;
            //parameterize query
            QueryText = FormatQuery(user, site, ri);
            // add other things that may not be returned via previous queries
            if (!string.IsNullOrEmpty(_rri.TheReportSettings.Filters)) _otherValuesList.Add("Filters=" + _rri.TheReportSettings.Filters);
            // Filters and SpiderFilter are carried only in OtherValues, never in the query text.
            if (!string.IsNullOrEmpty(_rri.TheReportSettings.SpiderFilter)) _otherValuesList.Add("SpiderFilter=" + _rri.TheReportSettings.SpiderFilter);
            // seo settings
            if (_rri.TheReportSettings.IsSeo)
            {
                // SEO ids are added only when positive, and the string settings only when
                // HasValue, so unset values leave no entry; e.g. CompetitorId 7 gives
                // "CompetitorId=7".
                if (_rri.TheReportSettings.CompetitorId > 0) _otherValuesList.Add($"CompetitorId={_rri.TheReportSettings.CompetitorId}");
                if (_rri.TheReportSettings.KeywordId > 0) _otherValuesList.Add($"KeywordId={_rri.TheReportSettings.KeywordId}");
                if (_rri.TheReportSettings.SeoSearchEngineId > 0) _otherValuesList.Add($"SeoSearchEngineId={_rri.TheReportSettings.SeoSearchEngineId}");
                if (_rri.TheReportSettings.GroupBy.HasValue()) _otherValuesList.Add($"GroupBy={_rri.TheReportSettings.GroupBy}");
                if (_rri.TheReportSettings.SeoCollectionGuid.HasValue()) _otherValuesList.Add($"SeoCollectionGuid={_rri.TheReportSettings.SeoCollectionGuid}");
            }
        }

        private string FormatQuery(ConfigUser user, ConfigSite site, ReportItem ri)
        {
            var reportFilterString = new StringBuilder();
            var orderByString = new StringBuilder();
            var strOtherQueryVals = new StringBuilder();
            // Each of the user's exclusion filters for this report becomes one NOT LIKE term, with
            // single quotes in the pattern doubled so it stays one string literal; e.g. field Page
            // and pattern O'Neil% give " (Page not like 'O''Neil%') ".
            foreach (var itemFilter in user.ReportItemFilters)
            {
                if (itemFilter.ReportName == ri.ReportID)
                {
                    if (reportFilterString.Length > 0) reportFilterString.Append(" and ");
                    reportFilterString.AppendFormat(" ({0} not like '{1}') ", itemFilter.FilterField, (itemFilter.FilterQuery ?? "").Replace("'", "''"));
                }
            }
            // Fixed where clauses from the report item are joined to the user terms with " and ";
            // blank ones are skipped, and " where " is added only if any term exists.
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
                // Non-blank query parameters follow maxRows in the function call, each prefixed by
                // a comma; a quoted InteractiveFileName, if set, comes after them.
                if (defaultVal.Trim().Length > 0) strOtherQueryVals.AppendFormat(",{0}", defaultVal);
            }
            //add in interactive filename
            if (_rri.TheReportSettings.InteractiveFileName.HasValue()) strOtherQueryVals.AppendFormat(",'{0}'", _rri.TheReportSettings.InteractiveFileName.Replace("'", "''").Trim());
            // order sort
            if (!string.IsNullOrEmpty(_rri.TheReportSettings.OrderBy))
                orderByString.AppendFormat("order by {0}", _rri.TheReportSettings.OrderBy.Trim());
            // groupby
            if (!string.IsNullOrEmpty(_rri.TheReportSettings.GroupBy))
                orderByString.AppendFormat(" group by {0}", _rri.TheReportSettings.GroupBy.Trim());
            // never limit dates for rows
            if (ri.ReportID.StartsWith("ACT_") || ri.ReportID.ContainsInvariant("_trend") || ri.ReportID.ToUpper(CultureInfo.InvariantCulture) == "INT_DAILYACTIVITY") _rri.TheReportSettings.MaxRows = 0;
            // MaxRows is read after the reset above, so ACT_, _trend and INT_DAILYACTIVITY reports
            // pass 0, and that reset also stays on the shared settings.
            var startDate = _rri.TheReportSettings.StartDate;
            var stopDate = _rri.TheReportSettings.StopDate;
            var maxRows = _rri.TheReportSettings.MaxRows;

            // Example with site 5, QueryTable T, MaxRows 100, one parameter p, one where clause a
            // and OrderBy Hits: select * from T(5,'<start>','<stop>',100,p)  where  (a)  order by
            // Hits, with dates formatted by DateTimeHelper.ToString; a set GroupBy is appended
            // after the order by text.
            return $"select * from {ri.QueryTable}(" +
                   $"{site.ID}," +
                   $"'{DateTimeHelper.ToString(startDate)}'," +
                   $"'{DateTimeHelper.ToString(stopDate)}'," +
                   $"{maxRows}{strOtherQueryVals}) " +
                   $"{reportFilterString} " +
                   $"{orderByString}";
        }
    }
}
