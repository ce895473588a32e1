using System.IO;
using EvbeDex.Web;

namespace RalveLia.Config.Utility.Logging {
	/// <summary>
	/// The web UI's logs, one file each under App_Data/Logs (SSWeb: the general log, SSLog.log). Entries are held in memory until
	/// Flush, which the logging thread calls every 15 seconds.
	/// </summary>
	public static class Log {
		public static readonly BufferedLog SSWeb=new BufferedLog("SSLog.log");
		public static readonly BufferedLog Move=new BufferedLog("Move.log");
		public static readonly BufferedLog ServiceCommunication=new BufferedLog("ServiceCommunication.log");
		public static readonly BufferedLog EmailReports=new BufferedLog("EmailReports.log");

		private static string folder;

		/// <summary>
		/// The folder of the log files: App_Data/Logs under the web root unless set.
		/// </summary>
		public static string Folder {
			get { return folder ?? Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Logs"); }
			set { folder=value; }
		}
	}
}
