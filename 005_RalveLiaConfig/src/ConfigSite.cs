using System;
using System.Data;
using RalveLia.Config.ConfigFiles;

namespace RalveLia.Config {
	#region ConfigSite Class
	/// <summary>
	/// A site's entry in AppConfig.xml; its settings and users are in its own site file.
	/// </summary>
	[Serializable]
	public class ConfigSite {
		public int ID;
		public string Name="";
		public int ServerID;

		public ConfigSite() {
		}

		public ConfigSite Clone() {
			return (ConfigSite)MemberwiseClone();
		}

		public static ConfigSite[] GetAll() {
			return AppConfigFile.GetAllSites();
		}

		public static ConfigSite[] GetAllForServer(int serverID) {
			return Array.FindAll(GetAll(), delegate(ConfigSite s) { return s.ServerID==serverID; });
		}

		/// <summary>
		/// Null when no site has the ID; throws when AppConfig.xml cannot be read.
		/// </summary>
		public static ConfigSite GetOne(int siteID) {
			return Array.Find(GetAll(), delegate(ConfigSite s) { return s.ID==siteID; });
		}

		/// <summary>
		/// As GetOne, but null also when the config cannot be read.
		/// </summary>
		public static ConfigSite GetOneNoException(int siteID) {
			try {
				return GetOne(siteID);
			} catch {
				return null;
			}
		}

		/// <summary>
		/// Matches the site name without regard to case; null when none matches.
		/// </summary>
		public static ConfigSite GetOneByName(string name) {
			return Array.Find(GetAll(), delegate(ConfigSite s) { return string.Compare(s.Name, (name ?? "").Trim(), true)==0; });
		}

		public static int GetFreeSiteID() {
			return AppConfigFile.GetFreeSiteID();
		}

		/// <summary>
		/// Removes the site from the list and deletes its settings and users.
		/// </summary>
		public static void Delete(int siteID) {
			AppConfigFile.DeleteSite(siteID);
			SiteConfigFile.Delete(siteID);
		}

		public static void Disable(int siteID) {
			SetAction(siteID, "disabled");
		}

		public static void Pause(int siteID) {
			SetAction(siteID, "paused");
		}

		public static void Run(int siteID) {
			SetAction(siteID, "");
		}

		/// <summary>
		/// The site's action as the service reads it; the site list sent to the service carries it.
		/// </summary>
		protected static void SetAction(int siteID, string action) {
			ConfigSiteSettings settings=ConfigSiteSettings.GetOne(siteID);
			if(settings==null) {
				throw new ArgumentException("Site "+siteID+" does not exist.");
			}
			settings.CurrentAction=action;
			settings.Save();
		}

		/// <summary>
		/// Sites of one server (0: all servers) whose name or ID holds the text, at most 250 rows.
		/// </summary>
		public static DataTable Search(string virtualAppPath, int serverID, string text) {
			DataTable dt=new DataTable("Sites");
			dt.Columns.Add("SiteID", typeof(int));
			dt.Columns.Add("SiteName");
			dt.Columns.Add("ServerID", typeof(int));
			dt.Columns.Add("ServerName");
			dt.Columns.Add("ManageUrl");
			text=(text ?? "").Trim().ToLowerInvariant();
			foreach(ConfigSite site in GetAll()) {
				if(serverID!=0 && site.ServerID!=serverID) {
					continue;
				}
				if(text.Length>0 && site.Name.ToLowerInvariant().IndexOf(text)<0 && site.ID.ToString()!=text) {
					continue;
				}
				ConfigServer server=ConfigServer.GetOne(site.ServerID);
				dt.Rows.Add(site.ID, site.Name, site.ServerID, server==null ? "" : server.Name, virtualAppPath+"frmQuickManageSite.aspx?SiteID="+site.ID);
				if(dt.Rows.Count>=250) {
					break;
				}
			}
			return dt;
		}

		public void Save() {
			AppConfigFile.SaveSite(this);
		}

		public ConfigServer GetServer() {
			return ConfigServer.GetOne(ServerID);
		}

		public ConfigSiteSettings GetSiteSettings() {
			return ConfigSiteSettings.GetOne(ID);
		}

		public ConfigUser[] GetUsers() {
			return ConfigUser.GetAllForSite(ID);
		}
	}

	/// <summary>
	/// Orders sites by ID.
	/// </summary>
	public class SiteIDComparer : System.Collections.IComparer {
		public int Compare(object x, object y) {
			return ((ConfigSite)x).ID.CompareTo(((ConfigSite)y).ID);
		}
	}
	#endregion
}
