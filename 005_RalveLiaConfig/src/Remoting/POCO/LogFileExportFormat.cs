/*
 * Formats StartExportingLogs can write a site's exported logs in.
 */
namespace RalveLia.Config.Remoting.POCO {
	public enum LogFileExportFormat {
		AccelerateLog,
		IIS,
		CommonLogCombined
	}
}
