using System;
using System.Collections.Generic;
using RalveLia.Config.FileManagement;
using RalveLia.Config.Remoting.POCO;

namespace RalveLia.Config.Remoting.Interfaces {
	/// <summary>
	/// The service's state, settings, files and site operations
	/// (tcp://host:50003/ServiceOperations).
	/// </summary>
	public interface IServiceOperations {
		ServerMetrics GetServerMetrics(string authString);
		ServiceConfigurationInfo GetServiceConfigurationInfo();
		void SetServiceConfigurationInfo(ServiceConfigurationInfo info);
		/// <summary>
		/// Sets only the settings named (by field name) in updatedFields.
		/// </summary>
		void SetServiceConfigurationInfo(ServiceConfigurationInfo info, List<string> updatedFields);

		ServiceCurrentActionInfo GetCurrentActionInfoForSite(int siteId);
		List<ServiceCurrentActionInfo> GetCurrentActionInfoForSites(int[] siteIds);
		List<ServiceCurrentActionInfo> GetCurrentActionInfo();
		List<SiteStatusInfo> GetAllSiteStatuses();
		SiteDateRangeInfo GetDateRangeForSite(int siteId);

		void DeleteSite(int siteId, bool deleteFiles);
		/// <summary>
		/// The bytes in the site's SmarterLog folder, or null when it is missing.
		/// </summary>
		long? GetSmarterLogFolderSize(int siteId);
		/// <summary>
		/// "OK" when the folder can take a site of requiredBytes, else the reason.
		/// </summary>
		string CheckDestinationForMove(string smarterLogPath, long requiredBytes);
		void StartMoveProcess(int siteId, string destinationIp);

		List<SiteCheckInfo> CheckSiteHistoryFile();
		SiteCheckInfo CheckSiteHistoryFileForSite(int siteId);
		List<FileCheckInfo> CheckSiteZipFiles();
		List<FileCheckInfo> CheckSiteZipFilesForSite(int siteId);

		List<DirectoryFileInfo> GetFilesAndFolders(string authString, string directory);
		List<IisSiteInfo> GetIisSites(string authString);
		/// <summary>
		/// The lines of the service's log of the type and day that contain searchText.
		/// </summary>
		string ServerLogSearch(DateTime date, string searchText, string logType);

		/// <summary>
		/// Starts exporting a site's logs to a zip in its export folder; gives the ticket.
		/// </summary>
		string StartExportingLogs(int siteId, DateTime dateStart, DateTime dateEnd, LogFileExportFormat format);
		ExportActivityStatus GetExportStatus(string ticket);
		void AbortLogExport(string ticket);
		RemoteFileSender GetExportedLogsForSite(string fileName);
	}
}
