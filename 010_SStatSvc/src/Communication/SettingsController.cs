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
	/// the SiteSettings folder beside the service. The service has no search engine of its own: a
	/// ranking, keyword or competitor retrieval finds nothing. A started tuning scan is queued for
	/// SiteTuningThread, which keeps its progress in the status and what it found here.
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
		/// Saves the collection (replacing one of the same guid) with the keywords and competitors
		/// given as its own; siteInfo, the collection's own site, is kept among the site's competitors
		/// under the collection's siteId. One not known by id (new ones have none) or by its phrase or
		/// URL is added with the next free id.
		/// </summary>
		public void SetSeoCollection(int siteId, SeoCollection collection, SeoCompetitor siteInfo, SeoKeyword[] keywords, SeoCompetitor[] competitors)
		{
			ConfigSeoSettings seo = GetSeoSettings(siteId);
			List<SeoKeyword> allKeywords = new List<SeoKeyword>(seo.keywords);
			List<SeoCollectionKeywordItem> items = new List<SeoCollectionKeywordItem>();
			foreach (SeoKeyword k in keywords ?? new SeoKeyword[0])
			{
				SeoKeyword known = allKeywords.Find(delegate(SeoKeyword e) { return k.id > 0 ? e.id == k.id : e.searchPhrase == k.searchPhrase; });
				if (known == null)
				{
					known = k;
					known.id = NextId(allKeywords.ConvertAll(delegate(SeoKeyword e) { return e.id; }));
					allKeywords.Add(known);
				}
				known.searchPhrase = k.searchPhrase;
				known.enabled = k.enabled;
				items.Add(new SeoCollectionKeywordItem { keywordId = known.id, enabled = k.enabledForCollection });
			}
			List<SeoCompetitor> allCompetitors = new List<SeoCompetitor>(seo.competitors);
			List<int> competitorIds = new List<int>();
			foreach (SeoCompetitor c in competitors ?? new SeoCompetitor[0])
				competitorIds.Add(KeepCompetitor(allCompetitors, c, true));
			if (siteInfo != null && (siteInfo.id > 0 || siteInfo.url.Length > 0))
				collection.siteId = KeepCompetitor(allCompetitors, siteInfo, false);
			collection.keywords = items.ToArray();
			collection.keywordIds = items.ConvertAll(delegate(SeoCollectionKeywordItem k) { return k.keywordId; }).ToArray();
			collection.competitorIds = competitorIds.ToArray();
			List<SeoCollection> collections = new List<SeoCollection>(seo.collections);
			collections.RemoveAll(delegate(SeoCollection c) { return c.guid == collection.guid; });
			collections.Add(collection);
			seo.collections = collections.ToArray();
			seo.keywords = allKeywords.ToArray();
			seo.competitors = allCompetitors.ToArray();
			SaveSeoSettings(siteId, seo);
		}

		private static int NextId(List<int> ids)
		{
			int max = 0;
			foreach (int id in ids)
				max = Math.Max(max, id);
			return max + 1;
		}

		/// <summary>
		/// The id under which the competitor is kept in the list given; a collection's own site is
		/// known by id only, so that each collection keeps its own.
		/// </summary>
		private static int KeepCompetitor(List<SeoCompetitor> all, SeoCompetitor c, bool byUrl)
		{
			SeoCompetitor known = all.Find(delegate(SeoCompetitor e) { return c.id > 0 ? e.id == c.id : byUrl && e.url == c.url; });
			if (known == null)
			{
				known = c;
				known.id = NextId(all.ConvertAll(delegate(SeoCompetitor e) { return e.id; }));
				all.Add(known);
			}
			known.name = c.name;
			known.url = c.url;
			known.enabled = c.enabled;
			return known.id;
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

		/// <summary>
		/// The site's rank retrieval, once one was asked for.
		/// </summary>
		public SeoProcessingStatusResult[] GetSeoProcessingStatus(int siteId)
		{
			SeoRetrievalStatus retrieval = Read<SeoRetrievalStatus>(siteId, "seoretrieval");
			if (retrieval == null)
				return new SeoProcessingStatusResult[0];
			return new[] { new SeoProcessingStatusResult { siteId = siteId, analyzer = "RankRetrieval", message = CheckSeo(0).Message, percentComplete = retrieval.percentComplete } };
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
			// The site list and the settings web service carry no start URL: the one last given stays.
			if (old != null && settings.url == "null")
				settings.url = old.url;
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

		/// <summary>
		/// Sets the progress of a running scan, unless it was paused or stopped meanwhile (false then).
		/// </summary>
		internal static bool SetTuningProgress(int siteId, string status, long pages, long externalPages)
		{
			lock (settingsLocker)
			{
				ConfigSiteTuning tuning = new SettingsController().GetSiteTuningSetting(siteId);
				if (tuning.status != "Queued" && !tuning.status.StartsWith("Scanning"))
					return false;
				tuning.status = status;
				tuning.pages = pages;
				tuning.externalPages = externalPages;
				Write(siteId, "tuning", tuning);
				return true;
			}
		}

		internal static void SaveTuningErrors(int siteId, SiteTuningErrors errors)
		{
			Write(siteId, "tuningerrors", errors);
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
