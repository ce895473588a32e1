namespace RalveLia.Config {
	public class ConfigReportTableItem {
	}
}
