/*
 * Builds the SQL text for a report render item as a select from the report's table function. The
 * function receives the site id, the start and stop dates, a row limit and extra parameters, and
 * the call is followed by where clauses from the user's filters and the report, plus an order by.
 * Settings that are not part of the query are collected separately as "Name=value" strings.
 * GenerateQuery must run before QueryText or OtherValues is read; until then they are empty.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using RalveLia.Config;
using RalveLia.Config.V3;
using EvbeDex.Common;

namespace SSWeb.HelperClasses
{
	public class ReportQueryGenerator
	{
		public string QueryText
		{
			get { return queryText; }
		}

		public string[] OtherValues
		{
			get { return otherValuesList.ToArray(); }
		}

		private ReportRenderItem rri;
		private int siteId;
		private string queryText = "";
		/// <summary>
		/// Never cleared, so calling GenerateQuery twice repeats every entry.
		/// </summary>
		private List<string> otherValuesList = new List<string>();
		private string userName = "";

		public ReportQueryGenerator(ReportRenderItem rri, int siteId, string userName)
		{
			this.rri = rri;
			this.siteId = siteId;
			this.userName = userName;
		}

		public void GenerateQuery()
		{
			// The report item is taken from the one embedded in the render item, then by id from
			// the report config, and otherwise stays an empty ReportItem.
			var ri = new ReportItem();
			if (rri.ri != null)
				ri = rri.ri;
			else if (rri.settings.reportItemId != "")
				ri = Global.ReportConfig.GetReportItem(rri.settings.reportItemId);

			var site = ConfigSite.GetOne(siteId);
			var user = ConfigUser.GetOne(siteId, userName, false);

			// This writes into the caller's settings object, so the default sort remains visible
			// to the caller afterwards.
			if (rri.settings.orderBy == "")
				rri.settings.orderBy = ri.DefaultSort;
			queryText = FormatQuery(user, site, ri);

			if (rri.settings.Filters != null && rri.settings.Filters != "")
				otherValuesList.Add("Filters=" + rri.settings.Filters);

			if (!string.IsNullOrEmpty(rri.settings.SpiderFilter))
				otherValuesList.Add("SpiderFilter=" + rri.settings.SpiderFilter);

			// SEO values are added only for SEO reports, and ids only when positive, so 0 means
			// "not set".
			if (rri.settings.IsSeo)
			{
				if (rri.settings.CompetitorId > 0)
					otherValuesList.Add(string.Format("CompetitorId={0}", rri.settings.CompetitorId));
				if (rri.settings.KeywordId > 0)
					otherValuesList.Add(string.Format("KeywordId={0}", rri.settings.KeywordId));
				if (rri.settings.SeoSearchEngineId > 0)
					otherValuesList.Add(string.Format("SeoSearchEngineId={0}", rri.settings.SeoSearchEngineId));

				if (rri.settings.GroupBy.HasValue())
					otherValuesList.Add(string.Format("GroupBy={0}", rri.settings.GroupBy));

				if (rri.settings.SeoCollectionGuid.HasValue())
					otherValuesList.Add(string.Format("SeoCollectionGuid={0}", rri.settings.SeoCollectionGuid));
			}
		}

		private string FormatQuery(ConfigUser user, ConfigSite site, ReportItem ri)
		{
			var wheres = new System.Text.StringBuilder();
			var orderBys = new System.Text.StringBuilder();
			var otherValues = new System.Text.StringBuilder();

			// First add the item report filters
			foreach (var f in user.ReportItemFilters)
			{
				if (f.ReportName == ri.ReportID)
				{
					if (wheres.Length > 0)
						wheres.Append(" and ");
					// A user filter becomes an exclusion, with single quotes doubled. For example,
					// field "url" with query "%a'b%" gives (url not like '%a''b%').
					wheres.AppendFormat(" ({0} not like '{1}') ", f.FilterField,
					                    f.FilterQuery == null ? null : f.FilterQuery.Replace("'", "''"));
				}
			}

			// Add report item wheres
			foreach (var s in ri.QueryWheres)
			{
				if (s.Trim().Length > 0)
				{
					if (wheres.Length > 0)
						wheres.Append(" and ");
					wheres.AppendFormat(" ({0}) ", s);
				}
			}

			// Add an initial where
			if (wheres.Length > 0)
				wheres.Insert(0, " where ");

			// Add on other values
			foreach (var q in ri.QueryParams)
			{
				// Each non-blank parameter gets a leading comma so that it follows the maxRows
				// argument inside the function call.
				if (q.Trim().Length > 0)
					otherValues.AppendFormat(",{0}", q);
			}
			if (rri.settings.InteractiveFileName.HasValue())
				otherValues.AppendFormat(",'{0}'", rri.settings.InteractiveFileName.Replace("'", "''").Trim());

			// Get OrderBy for the report
			var orderBy = IsSafeOrderBy(rri.settings.orderBy) ? rri.settings.orderBy : (ri.DefaultSort ?? "");
			if (orderBy.Length > 0)
				orderBys.AppendFormat("order by {0}", orderBy);

			// Do some fixups
			if (ri.ReportID.StartsWith("ACT_") || ri.ReportID.ToUpper(System.Globalization.CultureInfo.InvariantCulture) == "INT_DAILYACTIVITY")
				rri.settings.maxRows = 0;

			int maxRows = rri.settings.maxRows;
			if (ri.TableType == 1)
				maxRows = 0;
			// For example, table "fn", site 5, maxRows 100 and no extras give "select * from
			// fn(5,'<start>','<stop>',100)" followed by the where and order-by text.
			var finalQuery = string.Format("select * from {0}({1},'{2}','{3}',{4}{5}) {6} {7}", ri.QueryTable, site.ID,
			                               DateTimeHelper.ToString(rri.settings.startDate),
			                               DateTimeHelper.ToString(rri.settings.stopDate), maxRows, otherValues, wheres, orderBys);

			return finalQuery;
		}

		private static bool IsSafeOrderBy(string orderBy)
		{
			return orderBy != null && Regex.IsMatch(orderBy, @"^[\w\s,\.\[\]]*$");
		}
	}
}
