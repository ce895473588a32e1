namespace RalveLia.Config {
	public class ConfigReport {
	}
}
