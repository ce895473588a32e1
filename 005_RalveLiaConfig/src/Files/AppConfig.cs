using System;
using System.IO;
using System.Collections;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Security;
using System.Security.Cryptography;
using System.Web.UI.WebControls;
using EvbeDex.Web;
using RalveLia.Config.ConfigFiles;

namespace RalveLia.Config {
	/// <summary>
	/// Holds the process-wide configuration in static fields; constructing an instance sets
	/// nothing.
	/// </summary>
	public class AppConfigFile {
		#region private fields
		
		protected static object Locker=new object();
		protected static ArrayList ServerList=new ArrayList();
		protected static ArrayList SiteList=new ArrayList();
		protected static ConfigSettings settings=null;
		protected static DateTime loadedFileTime=DateTime.MinValue;
		protected static string configPath=null;
		#endregion
		#region public properties
		/// <summary>
		/// Read from AppConfig.xml in ConfigPath on first use and whenever the file changes;
		/// assigning it saves the file.
		/// </summary>
		public static ConfigSettings Settings {
			get { lock(Locker) { EnsureLoaded(); return settings; } }
			set { lock(Locker) { EnsureLoaded(); settings=value; Save(); } }
		}

		/// <summary>
		/// The folder of the config files: App_Data/Config under the web root unless set.
		/// </summary>
		public static string ConfigPath {
			get { return configPath ?? Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Config"); }
			set { lock(Locker) { configPath=value; settings=null; } }
		}

		public static string FilePath {
			get { return Path.Combine(ConfigPath, "AppConfig.xml"); }
		}
		#endregion
		#region public functions
		public AppConfigFile() {
		}

		public static ConfigServer[] GetAllServers() {
			lock(Locker) {
				EnsureLoaded();
				ConfigServer[] list=new ConfigServer[ServerList.Count];
				for(int i=0; i<list.Length; i++) {
					list[i]=((ConfigServer)ServerList[i]).Clone();
				}
				return list;
			}
		}

		public static ConfigSite[] GetAllSites() {
			lock(Locker) {
				EnsureLoaded();
				ConfigSite[] list=new ConfigSite[SiteList.Count];
				for(int i=0; i<list.Length; i++) {
					list[i]=((ConfigSite)SiteList[i]).Clone();
				}
				return list;
			}
		}

		/// <summary>
		/// One above the highest site ID in use, so a deleted site's ID is not given out again.
		/// </summary>
		public static int GetFreeSiteID() {
			int max=0;
			foreach(ConfigSite site in GetAllSites()) {
				max=Math.Max(max, site.ID);
			}
			return max+1;
		}

		public static int GetFreeServerID() {
			int max=0;
			foreach(ConfigServer server in GetAllServers()) {
				max=Math.Max(max, server.ID);
			}
			return max+1;
		}

		/// <summary>
		/// Adds or replaces (by ID) a server or site and saves the file.
		/// </summary>
		public static void SaveServer(ConfigServer server) {
			lock(Locker) {
				EnsureLoaded();
				Replace(ServerList, server.Clone(), server.ID);
				Save();
			}
		}

		public static void SaveSite(ConfigSite site) {
			lock(Locker) {
				EnsureLoaded();
				Replace(SiteList, site.Clone(), site.ID);
				Save();
			}
		}

		public static void DeleteServer(int serverID) {
			lock(Locker) {
				EnsureLoaded();
				Replace(ServerList, null, serverID);
				Save();
			}
		}

		public static void DeleteSite(int siteID) {
			lock(Locker) {
				EnsureLoaded();
				Replace(SiteList, null, siteID);
				Save();
			}
		}
		#endregion

		#region file handling
		protected static void Replace(ArrayList list, object item, int id) {
			for(int i=0; i<list.Count; i++) {
				int itemID=list[i] is ConfigSite ? ((ConfigSite)list[i]).ID : ((ConfigServer)list[i]).ID;
				if(itemID==id) {
					list.RemoveAt(i);
					if(item!=null) {
						list.Insert(i, item);
					}
					return;
				}
			}
			if(item!=null) {
				list.Add(item);
			}
		}

		/// <summary>
		/// A missing file gives the default settings and no servers or sites; a broken file throws.
		/// </summary>
		protected static void EnsureLoaded() {
			DateTime fileTime=File.Exists(FilePath) ? File.GetLastWriteTimeUtc(FilePath) : DateTime.MinValue;
			if(settings!=null && fileTime==loadedFileTime) {
				return;
			}
			FileData data=ConfigXml.Load<FileData>(FilePath) ?? new FileData();
			ServerList=new ArrayList(data.Servers ?? new ConfigServer[0]);
			SiteList=new ArrayList(data.Sites ?? new ConfigSite[0]);
			settings=data.Settings ?? new ConfigSettings();
			loadedFileTime=fileTime;
		}

		protected static void Save() {
			FileData data=new FileData();
			data.Settings=settings;
			data.Servers=(ConfigServer[])ServerList.ToArray(typeof(ConfigServer));
			data.Sites=(ConfigSite[])SiteList.ToArray(typeof(ConfigSite));
			ConfigXml.Save(FilePath, data);
			loadedFileTime=File.GetLastWriteTimeUtc(FilePath);
		}

		[XmlRoot("AppConfig")]
		public class FileData {
			public ConfigSettings Settings;
			public ConfigServer[] Servers;
			public ConfigSite[] Sites;
		}
		#endregion
	}
}
