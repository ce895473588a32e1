namespace RalveLia.Config {
	/// <summary>
	/// Progress of one search engine's result scraping, shown by the 2.x progress popup.
	/// </summary>
	public class SearchEngineScraper {
		public string Name="";
		public bool Scraping;
		public int MatchesFound;
		public int Depth=1;
	}
}
