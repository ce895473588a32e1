using System;

namespace EvbeDex.Common.RSS
{
	/// <summary>
	/// One item of an RSS feed.
	/// </summary>
	[Serializable]
	public class RSSItem
	{
		public string Title { get; set; }

		public string Link { get; set; }

		public string Description { get; set; }

		public DateTime PubDate { get; set; }
	}
}
