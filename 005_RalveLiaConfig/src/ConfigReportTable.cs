namespace RalveLia.Config {
	public class ConfigReportTable {
	}
}
