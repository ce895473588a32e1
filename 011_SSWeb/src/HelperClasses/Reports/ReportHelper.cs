using System;
using System.Linq;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.SEO;
using EvbeDex.Common;
using EvbeDex.Common.Utilities;
using RalveLia.Config.V3;
using SSWeb.HelperClasses.Files;

namespace SSWeb.HelperClasses.Reports
{
	/// <summary>
	/// This class provides helper functions for report tasks to use
	/// </summary>
	public static class ReportHelper
	{
		/// <summary>
		/// Gets a specific custom report based on the guid
		/// </summary>
		public static CustomReport GetCustomReport(string guid, ConfigUser user)
		{
			return user.CustomReports.FirstOrDefault(reportItem => reportItem.guid.EqualsInvariant(guid));
		}

		/// <summary>
		/// Gets the report name for a report
		/// </summary>
		/// <param name="reportType"></param>
		/// <param name="reportId"></param>
		/// <param name="user"></param>
		/// <returns></returns>
		public static string GetReportTitle(ReportTypes reportType, string reportId, ConfigUser user)
		{
			string ret = "";
			try
			{
				switch (reportType)
				{
					case ReportTypes.Interactive:
						ret = GlobalStrings.DataMining;
						break;
					case ReportTypes.ReportItem:
						ret = ResourceManager.GetGlobalResourceString(ConfigFileLoader.ReportConfig.GetReportItem(reportId).TitleResourceName);
						break;
					case ReportTypes.Custom:
						ret = GetCustomReport(reportId, user).name;
						break;
				}
			}
			catch { }
			return ret;
		}

		/// <summary>
		/// Gets the name of the seo competitor.
		/// </summary>
		/// <param name="competitorId">The competitor id.</param>
		/// <param name="siteSeoSettings">The site seo settings.</param>
		/// <returns></returns>
		public static string GetSeoCompetitorName(int competitorId, ConfigSeoSettings siteSeoSettings)
		{
			string toReturn = "";
			try
			{
				var competitors = siteSeoSettings.competitors.Where(c => c.id == competitorId).ToArray();
				if (competitors.Length > 0)
				{
					toReturn = competitors[0].name;
				}
			}
			catch { }
			return toReturn;
		}

		/// <summary>
		/// Gets the name of the seo search engine.
		/// </summary>
		/// <param name="searchEngineId">The search engine id.</param>
		/// <param name="siteSeoSettings">The site seo settings.</param>
		/// <param name="searchEngines">The search engines.</param>
		/// <returns></returns>
		public static string GetSeoSearchEngineName(int searchEngineId, ConfigSeoSettings siteSeoSettings, SeoSearchEngine[] searchEngines)
		{
			string toReturn = "";
			try
			{
				var engines = searchEngines.Where(s => siteSeoSettings.EnabledSearchEngineIds.Contains(s.id)).ToArray().Where(s => s.id == searchEngineId).ToArray();
				if (engines.Length > 0)
				{
					toReturn = engines[0].name;
				}
			}
			catch { }
			return toReturn;
		}

		/// <summary>
		/// Gets the name of the seo keyword.
		/// </summary>
		/// <param name="keywordId">The keyword id.</param>
		/// <param name="siteSeoSettings">The site seo settings.</param>
		/// <returns></returns>
		public static string GetSeoKeywordText(int keywordId, ConfigSeoSettings siteSeoSettings)
		{
			string toReturn = "";
			try
			{
				var keywords = siteSeoSettings.keywords.Where(k => k.id == keywordId).ToArray();
				if (keywords.Length > 0)
				{
					toReturn = keywords[0].searchPhrase;
				}
			}
			catch { }
			return toReturn;
		}
	}
}
