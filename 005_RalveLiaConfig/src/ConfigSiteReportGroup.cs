namespace RalveLia.Config {
	public class ConfigSiteReportGroup {
	}
}
