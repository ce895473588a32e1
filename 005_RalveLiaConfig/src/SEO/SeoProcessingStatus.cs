using System;

namespace RalveLia.Config.SEO {
	/// <summary>
	/// State of a site's forced SEO retrieval on the service.
	/// </summary>
	[Serializable]
	public class SeoRetrievalStatus {
		public bool isQueued;
		public int queueIndex;
		public int percentComplete;
		public DateTime lastRetrievalStartDate=DateTime.MinValue;
	}

	[Serializable]
	public class SeoRelatedKeywordResult {
		public string keyword="";
		public long resultsCount;
	}

	/// <summary>
	/// Progress of the search for keywords related to a site's keywords; results once finished.
	/// </summary>
	[Serializable]
	public class SeoRelatedKeywordProcessingStatus {
		public bool finished;
		public int PercentComplete;
		public SeoRelatedKeywordResult[] results=new SeoRelatedKeywordResult[0];
	}

	[Serializable]
	public class SeoPossibleCompetitorResult {
		public string url="";
		public int[] positions=new int[0];
	}

	/// <summary>
	/// Progress of the search for sites that rank for a site's keywords; results once finished.
	/// </summary>
	[Serializable]
	public class SeoPossibleCompetitorStatus {
		public bool finished;
		public int PercentComplete;
		public SeoPossibleCompetitorResult[] results=new SeoPossibleCompetitorResult[0];
	}

	/// <summary>
	/// One status line of the service's SEO background work for a site.
	/// </summary>
	[Serializable]
	public class SeoProcessingStatusResult {
		public int siteId;
		public string analyzer="";
		public string message="";
		public int percentComplete;
	}
}
