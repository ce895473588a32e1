namespace RalveLia.Config {
	public class ConfigReportGroup {
	}
}
