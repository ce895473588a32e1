using System;
using System.Collections.Generic;
using System.Text;
using System.Xml.Serialization;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.ImportFilters;

namespace RalveLia.Config {
	#region ConfigSiteSettings Class
	/// <summary>
	/// A site's settings, kept in its site file (Sites/Site{ID}.xml). ToString gives the record the
	/// service reads from the site list.
	/// </summary>
	[Serializable]
	public class ConfigSiteSettings {
		#region */ Site /*
		public int SiteID;
		public int ServerID;
		public string DomainName="";
		public string DomainUrl="";
		public string DefaultDocument="";
		public int TimeZoneIndex=TimeZoneList.GetDefaultID();
		public string Skin="";
		public bool AllowSkinOverrideByUser=true;
		/// <summary>
		/// What the service is doing with the site: "", "paused", "disabled", "moving",
		/// "reprocessing", "reimporting".
		/// </summary>
		public string CurrentAction="";
		#endregion

		#region */ Log files /*
		/// <summary>
		/// Whether the site's web logs are imported (a site may be used for SEO only).
		/// </summary>
		public bool LogFileEnabled=true;
		public string LogFileFormat="auto";
		public string LogFilePath="";
		public string LogFileWildcard="*.log";
		public int LogMaxDays=-1;
		public List<ConfigLogLocation> LogLocations=new List<ConfigLogLocation>();
		public string SmarterLogPath="";
		public int SmarterLogMaxMonths=-1;
		public string LogFileExportPath="";
		public string LogFileExportPathURL="";
		public int AccuracyThreshold=7;
		public string IPExcludeList="";
		public string DirectoryExcludeList="";
		public string RandomQuerystrings="";
		public bool StripAfterSemicolon=false;
		public List<ImportFilterBase> importFilterList=new List<ImportFilterBase>();
		public List<DynamicPage> dynamicPageList=new List<DynamicPage>();
		public List<PageAlias> pageAliasList=new List<PageAlias>();
		public FtpSettingsClass FtpSettings=new FtpSettingsClass();
		#endregion

		#region */ Moving to another server /*
		public string MoveStatus="";
		public int MoveServerID;
		public string MoveSmarterLogPath="";
		public string MoveLogFilePath="";
		public List<ConfigLogLocation> MoveLogLocations=new List<ConfigLogLocation>();
		public string MoveDestIP="";
		#endregion

		#region */ E-mail /*
		public string SMTPServer="";
		public int SmtpPort=25;
		public bool EnableSmtpAuth=false;
		public bool EnableSmtpSsl=false;
		public string SmtpAuthUsername="";
		public string SmtpAuthPassword="";
		public string EmailReportFromAddress="";
		public string SmtpFriendlyName="";
		#endregion

		#region */ SEO and site tuning /*
		public bool SeoEnabled=false;
		public int SeoMaxCampaigns=5;
		public int SeoMaxCompetitors=5;
		public int SeoMaxKeywords=25;
		public int SeoMaxRankingToRetrieve=50;
		public int[] SeoDisabledSearchEngines=new int[0];
		public ConfigSiteTuning siteTuning=new ConfigSiteTuning();
		#endregion

		/// <summary>
		/// The time zone ID under its 2.x name; the same value as TimeZoneIndex.
		/// </summary>
		[XmlIgnore]
		public int TimeZoneID {
			get { return TimeZoneIndex; }
			set { TimeZoneIndex=value; }
		}

		public ConfigSiteSettings() {
		}

		/// <summary>
		/// Null when the site has no site file.
		/// </summary>
		public static ConfigSiteSettings GetOne(int siteID) {
			SiteConfigFile file=SiteConfigFile.Load(siteID);
			return file==null ? null : file.Settings;
		}

		public void Save() {
			SiteConfigFile.Update(SiteID, delegate(SiteConfigFile file) { file.Settings=this; });
		}

		public ConfigServer GetServer() {
			return ConfigServer.GetOne(ServerID);
		}

		#region */ Site list record /*
		public static string EnPipe(string val) {
			return (val ?? "").Replace(",", "@@COMMA@@").Replace("|", "@@PIPE@@").Replace("\r", "@@CR@@").Replace("\n", "@@LF@@");
		}

		/// <summary>
		/// The import filters of one kind as the service's exclude list, inclusive ones as ">>value&lt;&lt;",
		/// after the given list text.
		/// </summary>
		protected string FilterList(string list, params ImportFilterType[] types) {
			StringBuilder sb=new StringBuilder(list);
			foreach(ImportFilterBase f in importFilterList) {
				if(Array.IndexOf(types, f.type)<0) {
					continue;
				}
				if(sb.Length>0) {
					sb.Append(',');
				}
				sb.Append(f.matchBehavior==ImportFilterMatchBehaviorType.InclusiveMatchingOnly ? ">>"+f.filterValue+"<<" : f.filterValue);
			}
			return sb.ToString();
		}

		/// <summary>
		/// The 47 comma separated fields of a site that the service parses; the first log location
		/// stands in for the log path where none is set. Extension lists are left empty, as the
		/// service takes them from the site defaults.
		/// </summary>
		public override string ToString() {
			ConfigLogLocation loc=LogLocations.Count>0 ? LogLocations[0] : null;
			string logPath=LogFilePath.Length==0 && loc!=null ? loc.FilePath : LogFilePath;
			string wildcard=LogFilePath.Length==0 && loc!=null ? loc.FileWildcard : LogFileWildcard;
			int maxDays=LogFilePath.Length==0 && loc!=null ? loc.MaxDays : LogMaxDays;
			string moveLogPath=MoveLogFilePath.Length==0 && MoveLogLocations.Count>0 ? MoveLogLocations[0].FilePath : MoveLogFilePath;
			string[] fields=new string[47];
			for(int i=0; i<fields.Length; i++) {
				fields[i]="";
			}
			fields[0]=ServerID.ToString();
			fields[1]=SiteID.ToString();
			fields[2]="0";
			fields[3]=SmarterLogMaxMonths.ToString();
			fields[4]=LogFileFormat;
			fields[6]=EnPipe(DomainName);
			fields[7]=EnPipe(SmarterLogPath);
			fields[8]=EnPipe(logPath);
			fields[9]=EnPipe(wildcard);
			fields[10]=EnPipe(LogFileExportPath);
			fields[11]=EnPipe(LogFileExportPathURL);
			fields[12]=EnPipe(CurrentAction);
			fields[13]=EnPipe(MoveStatus);
			fields[14]=MoveServerID.ToString();
			fields[15]=EnPipe(MoveSmarterLogPath);
			fields[16]=EnPipe(moveLogPath);
			fields[17]=EnPipe(MoveDestIP);
			fields[18]=AccuracyThreshold.ToString();
			fields[19]=maxDays.ToString();
			fields[20]="T"+TimeZoneIndex;
			fields[21]=EnPipe(FilterList(IPExcludeList, ImportFilterType.IPAddress));
			fields[28]=FtpSettings.Enabled.ToString();
			fields[29]=FtpSettings.Interval.ToString();
			fields[30]=EnPipe(FtpSettings.Server);
			fields[31]=FtpSettings.Port.ToString();
			fields[32]=EnPipe(FtpSettings.Directory);
			fields[33]=EnPipe(FtpSettings.Username);
			fields[34]=EnPipe(FtpSettings.Password);
			fields[35]=EnPipe(FtpSettings.ProxyType);
			fields[36]=EnPipe(FtpSettings.ProxyAddress);
			fields[37]=FtpSettings.ProxyPort.ToString();
			fields[38]=EnPipe(FtpSettings.ProxyUsername);
			fields[39]=EnPipe(FtpSettings.ProxyPassword);
			fields[45]=FtpSettings.SupportsResume.ToString();
			fields[40]=EnPipe(FilterList(DirectoryExcludeList, ImportFilterType.Directory));
			fields[41]=EnPipe(RandomQuerystrings);
			fields[42]=StripAfterSemicolon.ToString();
			fields[43]=EnPipe(DefaultDocument);
			fields[44]=EnPipe(FilterList("", ImportFilterType.HostHeader));
			fields[46]=EnPipe(FilterList("", ImportFilterType.Exact, ImportFilterType.RequestUri));
			return string.Join(",", fields);
		}
		#endregion
	}
	#endregion
}
