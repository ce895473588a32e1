using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using RalveLia.Config;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.Interfaces;
using RalveLia.Config.SEO;
using RalveLia.Config.SiteTuning;
using SStatSvc.Config;
using SStatSvc.Utility;

namespace SStatSvc.Communication
{
	/// <summary>
	/// Remoting entry point for the spider list and the SEO and site tuning settings of the sites.
	/// The settings the web interface sends (here or with the site list) are kept as XML files in
	/// the SiteSettings folder beside the service. The service has no search engine or page crawler
	/// of its own: a ranking, keyword or competitor retrieval finds nothing, and a started tuning
	/// scan stays queued.
	/// </summary>
	public class SettingsController : MarshalByRefObject, ISettingsController
	{
		private static object settingsLocker = "SettingsControllerLocker";

		public static string SettingsDirectory
		{
			get { return Path.Combine(Constants.AssemblyDirectory, "SiteSettings"); }
		}

		private static string FileName(int siteId, string kind)
		{
			return Path.Combine(SettingsDirectory, siteId + "." + kind + ".xml");
		}

		private static T Read<T>(int siteId, string kind) where T : class
		{
			lock (settingsLocker)
			{
				string file = FileName(siteId, kind);
				if (!File.Exists(file))
					return null;
				using (FileStream fs = File.OpenRead(file))
					return (T)new XmlSerializer(typeof(T)).Deserialize(fs);
			}
		}

		private static void Write<T>(int siteId, string kind, T value)
		{
			lock (settingsLocker)
			{
				Directory.CreateDirectory(SettingsDirectory);
				using (FileStream fs = File.Create(FileName(siteId, kind)))
					new XmlSerializer(typeof(T)).Serialize(fs, value);
			}
		}

		private static void Delete(int siteId, string kind)
		{
			lock (settingsLocker)
				File.Delete(FileName(siteId, kind));
		}

		/// <summary>
		/// Keeps the settings sent with the site list; a site's tuning status stays as the service
		/// last set it.
		/// </summary>
		public static void StoreSiteSettings(ConfigSeoSettings[] seoSettings, ConfigSiteTuning[] tuningSettings)
		{
			if (seoSettings != null)
				foreach (ConfigSeoSettings seo in seoSettings)
					if (seo != null)
					{
						// The site list carries the limits only: the stored keywords, competitors and collections stay.
						ConfigSeoSettings old = Read<ConfigSeoSettings>(seo.siteId, "seo");
						if (old != null)
						{
							seo.keywords = old.keywords;
							seo.competitors = old.competitors;
							seo.collections = old.collections;
						}
						Write(seo.siteId, "seo", seo);
					}
			if (tuningSettings != null)
				foreach (ConfigSiteTuning tuning in tuningSettings)
					if (tuning != null && tuning.siteId > 0)
						new SettingsController().SaveSiteTuning(tuning.siteId, tuning);
		}

		public List<string> GetSpiderList()
		{
			MasterUserAgentList.instance.Load();
			List<string> names = new List<string>();
			foreach (SpiderExpression spider in MasterUserAgentList.instance.Spiders)
				if (!names.Contains(spider.Name))
					names.Add(spider.Name);
			names.Sort(StringComparer.OrdinalIgnoreCase);
			return names;
		}

		/// <summary>
		/// The month folders ("yyyy-MM") of the site's data under the SmarterLog path given.
		/// </summary>
		public List<string> GetSiteSmarterLogsFolders(int siteId, string siteSmarterLogPath)
		{
			List<string> folders = new List<string>();
			DirectoryInfo di = new DirectoryInfo(Path.Combine(siteSmarterLogPath, "WebLogs", siteId.ToString()));
			if (di.Exists)
				foreach (DirectoryInfo month in di.GetDirectories("????-??"))
					folders.Add(month.Name);
			folders.Sort();
			return folders;
		}

		public ConfigSeoSettings GetSeoSettings(int siteId)
		{
			return Read<ConfigSeoSettings>(siteId, "seo") ?? new ConfigSeoSettings { siteId = siteId };
		}

		public void SaveSeoSettings(int siteId, ConfigSeoSettings seoSettings)
		{
			seoSettings.siteId = siteId;
			Write(siteId, "seo", seoSettings);
		}

		public void DeleteSeoSettings(int siteId)
		{
			Delete(siteId, "seo");
		}

		/// <summary>
		/// The engines of SearchEngines.xml, numbered from 1 in their order there.
		/// </summary>
		public SeoSearchEngine[] GetSeoSearchEngines()
		{
			SearchEngineInfo[] engines = new SearchEngineList().GetSearchEngines();
			SeoSearchEngine[] result = new SeoSearchEngine[engines.Length];
			for (int i = 0; i < engines.Length; i++)
				result[i] = new SeoSearchEngine { id = i + 1, name = engines[i].Name };
			return result;
		}

		public SeoCheckResult CheckSeo(int searchEngineId)
		{
			return new SeoCheckResult { Result = false, ResultCode = -1, Message = "Rankings cannot be retrieved from this server." };
		}

		public bool IsCreatingSampleSeo(int siteId)
		{
			return false;
		}

		public void QueueCreateSampleSeo(int siteId)
		{
		}

		public List<SeoCompetitor> GetCompetitors(string siteUrl, int resultCount)
		{
			return new List<SeoCompetitor>();
		}

		public void StartGetKeywordsSafe(string siteUrl)
		{
		}

		public int GetKeywordStatus(string siteUrl)
		{
			return 100;
		}

		public List<SeoKeyword> GetKeywordsSafe(string siteUrl)
		{
			return new List<SeoKeyword>();
		}

		/// <summary>
		/// Adds the collection to the site's SEO settings (replacing one of the same guid), with the
		/// keywords and competitors it names.
		/// </summary>
		public void SetSeoCollection(int siteId, SeoCollection collection, SeoCompetitor siteInfo, SeoKeyword[] keywords, SeoCompetitor[] competitors)
		{
			ConfigSeoSettings seo = GetSeoSettings(siteId);
			List<SeoCollection> collections = new List<SeoCollection>(seo.collections);
			collections.RemoveAll(delegate(SeoCollection c) { return c.guid == collection.guid; });
			collection.siteId = siteId;
			collections.Add(collection);
			seo.collections = collections.ToArray();
			List<SeoKeyword> allKeywords = new List<SeoKeyword>(seo.keywords);
			foreach (SeoKeyword k in keywords ?? new SeoKeyword[0])
				if (!allKeywords.Exists(delegate(SeoKeyword e) { return e.id == k.id; }))
					allKeywords.Add(k);
			seo.keywords = allKeywords.ToArray();
			List<SeoCompetitor> allCompetitors = new List<SeoCompetitor>(seo.competitors);
			foreach (SeoCompetitor c in competitors ?? new SeoCompetitor[0])
				if (!allCompetitors.Exists(delegate(SeoCompetitor e) { return e.id == c.id; }))
					allCompetitors.Add(c);
			seo.competitors = allCompetitors.ToArray();
			SaveSeoSettings(siteId, seo);
		}

		public void DeleteSeoCollection(int siteId, string collectionGuid)
		{
			ConfigSeoSettings seo = GetSeoSettings(siteId);
			seo.collections = Array.FindAll(seo.collections, delegate(SeoCollection c) { return c.guid != collectionGuid; });
			SaveSeoSettings(siteId, seo);
		}

		public Dictionary<string, int> GetPageRankings(int siteId)
		{
			return new Dictionary<string, int>();
		}

		/// <summary>
		/// A forced retrieval runs at once; with no engine to ask it finds nothing.
		/// </summary>
		public void ForceSeoRetrieval(int siteId)
		{
			Write(siteId, "seoretrieval", new SeoRetrievalStatus { percentComplete = 100, lastRetrievalStartDate = DateTime.Now });
		}

		public SeoRetrievalStatus GetSeoForcedRetrievalStatus(int siteId)
		{
			return Read<SeoRetrievalStatus>(siteId, "seoretrieval") ?? new SeoRetrievalStatus { percentComplete = 100 };
		}

		public SeoProcessingStatusResult[] GetSeoProcessingStatus(int siteId)
		{
			return new SeoProcessingStatusResult[0];
		}

		public int GetSoeProcessingPercent(int siteId, DateTime siteNow)
		{
			return 100;
		}

		public void BeginSeoRelatedKeywordRetrieval(int siteId, string[] seedPhrases)
		{
		}

		public void CancelSeoRelatedKeywordRetrieval(int siteId)
		{
		}

		public SeoRelatedKeywordProcessingStatus GetSeoRelatedKeywordProcessingStatus(int siteId)
		{
			return new SeoRelatedKeywordProcessingStatus { finished = true, PercentComplete = 100 };
		}

		public void BeginSeoCompetitorRetrieval(int siteId, string[] seedPhrases)
		{
		}

		public void CancelSeoCompetitorRetrieval(int siteId)
		{
		}

		public SeoPossibleCompetitorStatus GetSeoCompetitorProcessingStatus(int siteId)
		{
			return new SeoPossibleCompetitorStatus { finished = true, PercentComplete = 100 };
		}

		/// <summary>
		/// The site's tuning settings; status "null" when never started.
		/// </summary>
		public ConfigSiteTuning GetSiteTuningSetting(int siteId)
		{
			return Read<ConfigSiteTuning>(siteId, "tuning") ?? new ConfigSiteTuning { siteId = siteId, status = "null" };
		}

		public void SaveSiteTuning(int siteId, ConfigSiteTuning settings)
		{
			ConfigSiteTuning old = Read<ConfigSiteTuning>(siteId, "tuning");
			settings.siteId = siteId;
			if (old != null && settings.status.Length == 0)
			{
				settings.status = old.status;
				settings.pages = old.pages;
				settings.externalPages = old.externalPages;
			}
			if (settings.status.Length == 0)
				settings.status = "null";
			Write(siteId, "tuning", settings);
		}

		public void DeleteSiteTuningSetting(int siteId)
		{
			Delete(siteId, "tuning");
			Delete(siteId, "tuningerrors");
		}

		private void SetTuningStatus(int siteId, string status)
		{
			ConfigSiteTuning tuning = GetSiteTuningSetting(siteId);
			tuning.status = status;
			Write(siteId, "tuning", tuning);
		}

		public void StartSiteTuning(int siteId)
		{
			SetTuningStatus(siteId, "Queued");
		}

		public void PauseSiteTuning(int siteId)
		{
			SetTuningStatus(siteId, "Paused");
		}

		public void ResumeSiteTuning(int siteId)
		{
			SetTuningStatus(siteId, "Queued");
		}

		public void StopSiteTuning(int siteId)
		{
			SetTuningStatus(siteId, "null");
		}

		public SiteTuningErrors GetSiteTuningErrors(int siteId)
		{
			return Read<SiteTuningErrors>(siteId, "tuningerrors") ?? new SiteTuningErrors();
		}

		/// <summary>
		/// Marks the errors of siteId with the ids given as dismissed; userSiteId is the site of the
		/// user who asks.
		/// </summary>
		public void DismissSiteTuningErrors(int userSiteId, int siteId, List<int> errorIds)
		{
			SiteTuningErrors errors = GetSiteTuningErrors(siteId);
			foreach (SiteTuningError error in errors.collections)
				if (errorIds.Contains(error.id))
					error.isDismissed = true;
			Write(siteId, "tuningerrors", errors);
		}
	}
}
