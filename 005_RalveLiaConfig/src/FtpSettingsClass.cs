using System;

namespace RalveLia.Config {
	/// <summary>
	/// Where and how often the service downloads a site's logs by FTP, optionally through a proxy.
	/// </summary>
	[Serializable]
	public class FtpSettingsClass {
		public bool Enabled=false;
		public string Server="";
		public int Port=21;
		public string Directory="";
		public string Username="";
		public string Password="";
		/// <summary>
		/// Hours between downloads.
		/// </summary>
		public int Interval=24;
		public string ProxyType="";
		public string ProxyAddress="";
		public int ProxyPort=0;
		public string ProxyUsername="";
		public string ProxyPassword="";
		/// <summary>
		/// Whether a partly downloaded file is continued rather than fetched again.
		/// </summary>
		public bool SupportsResume=true;
		public string LogFileWildcard="*.log";
		public int LogMaxDays=-1;

		public FtpSettingsClass() {
		}

		public void CopyTo(FtpSettingsClass target) {
			target.Enabled=Enabled;
			target.Server=Server;
			target.Port=Port;
			target.Directory=Directory;
			target.Username=Username;
			target.Password=Password;
			target.Interval=Interval;
			target.ProxyType=ProxyType;
			target.ProxyAddress=ProxyAddress;
			target.ProxyPort=ProxyPort;
			target.ProxyUsername=ProxyUsername;
			target.ProxyPassword=ProxyPassword;
			target.SupportsResume=SupportsResume;
			target.LogFileWildcard=LogFileWildcard;
			target.LogMaxDays=LogMaxDays;
		}
	}
}
