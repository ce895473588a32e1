namespace RalveLia.Config {
	public class SearchEngineScraper {
	}
}
