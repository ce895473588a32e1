namespace RalveLia.Config {
	public class ConfigReportItemFilter {
	}
}
