/*
 * Remoting contract for the service's settings calls; a signature change has to match on both
 * caller and service, and parameter and result types cross the wire, so they must stay
 * serializable. Calls are grouped as spider and folder lookups, SEO settings and retrievals, then
 * site tuning.
 */
using System;
using System.Collections.Generic;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.SEO;
using RalveLia.Config.SiteTuning;

namespace RalveLia.Config.Remoting.Interfaces {
	/// <summary>
	/// SEO, site tuning and spider settings kept by the service
	/// (tcp://host:50003/SettingsController).
	/// </summary>
	public interface ISettingsController {
		List<string> GetSpiderList();
		List<string> GetSiteSmarterLogsFolders(int siteId, string siteSmarterLogPath);

		ConfigSeoSettings GetSeoSettings(int siteId);
		void SaveSeoSettings(int siteId, ConfigSeoSettings seoSettings);
		void DeleteSeoSettings(int siteId);
		SeoSearchEngine[] GetSeoSearchEngines();
		SeoCheckResult CheckSeo(int searchEngineId);
		bool IsCreatingSampleSeo(int siteId);
		void QueueCreateSampleSeo(int siteId);
		List<SeoCompetitor> GetCompetitors(string siteUrl, int resultCount);
		/// <summary>
		/// The keyword calls are keyed by siteUrl, not by site id, like GetCompetitors.
		/// </summary>
		void StartGetKeywordsSafe(string siteUrl);
		int GetKeywordStatus(string siteUrl);
		List<SeoKeyword> GetKeywordsSafe(string siteUrl);
		void SetSeoCollection(int siteId, SeoCollection collection, SeoCompetitor siteInfo, SeoKeyword[] keywords, SeoCompetitor[] competitors);
		void DeleteSeoCollection(int siteId, string collectionGuid);
		Dictionary<string, int> GetPageRankings(int siteId);
		void ForceSeoRetrieval(int siteId);
		SeoRetrievalStatus GetSeoForcedRetrievalStatus(int siteId);
		SeoProcessingStatusResult[] GetSeoProcessingStatus(int siteId);
		/// <summary>
		/// How far today's SEO retrieval is, 0 to 100; siteNow is the site's local time.
		/// </summary>
		int GetSoeProcessingPercent(int siteId, DateTime siteNow);
		/// <summary>
		/// Related-keyword and competitor retrievals each have a Begin that takes seed phrases, a
		/// Cancel and a status call, all by site id.
		/// </summary>
		void BeginSeoRelatedKeywordRetrieval(int siteId, string[] seedPhrases);
		void CancelSeoRelatedKeywordRetrieval(int siteId);
		SeoRelatedKeywordProcessingStatus GetSeoRelatedKeywordProcessingStatus(int siteId);
		void BeginSeoCompetitorRetrieval(int siteId, string[] seedPhrases);
		void CancelSeoCompetitorRetrieval(int siteId);
		SeoPossibleCompetitorStatus GetSeoCompetitorProcessingStatus(int siteId);

		/// <summary>
		/// Tuning settings are read, saved and deleted by site id, and a tuning run has start,
		/// pause, resume and stop calls.
		/// </summary>
		ConfigSiteTuning GetSiteTuningSetting(int siteId);
		void SaveSiteTuning(int siteId, ConfigSiteTuning settings);
		void DeleteSiteTuningSetting(int siteId);
		void StartSiteTuning(int siteId);
		void PauseSiteTuning(int siteId);
		void ResumeSiteTuning(int siteId);
		void StopSiteTuning(int siteId);
		SiteTuningErrors GetSiteTuningErrors(int siteId);
		/// <summary>
		/// Dismissal takes a list of error ids and two site ids, userSiteId and siteId.
		/// </summary>
		void DismissSiteTuningErrors(int userSiteId, int siteId, List<int> errorIds);
	}
}
