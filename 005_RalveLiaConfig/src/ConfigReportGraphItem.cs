namespace RalveLia.Config {
	public class ConfigReportGraphItem {
	}
}
