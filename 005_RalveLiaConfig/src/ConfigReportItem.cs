namespace RalveLia.Config {
	public class ConfigReportItem {
	}
}
