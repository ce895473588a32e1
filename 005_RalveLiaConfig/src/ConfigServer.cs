using System;
using System.Collections;

namespace RalveLia.Config {
	#region ConfigServer Class
	/// <summary>
	/// A statistics service that the web interface talks to, kept in AppConfig.xml.
	/// </summary>
	[Serializable]
	public class ConfigServer {
		public int ID;
		public string Name="";
		public string IP="";
		public string ServiceKey="";

		public ConfigServer() {
		}

		public ConfigServer Clone() {
			return (ConfigServer)MemberwiseClone();
		}

		public static ConfigServer[] GetAll() {
			return AppConfigFile.GetAllServers();
		}

		/// <summary>
		/// Null when no server has the ID.
		/// </summary>
		public static ConfigServer GetOne(int serverID) {
			foreach(ConfigServer server in GetAll()) {
				if(server.ID==serverID) {
					return server;
				}
			}
			return null;
		}

		public static ConfigServer GetOneByIP(string ip) {
			foreach(ConfigServer server in GetAll()) {
				if(string.Compare(server.IP.Trim(), (ip ?? "").Trim(), true)==0) {
					return server;
				}
			}
			return null;
		}

		public static int GetFreeServerID() {
			return AppConfigFile.GetFreeServerID();
		}

		public static bool ServerIDExists(int serverID) {
			return GetOne(serverID)!=null;
		}

		public static bool ServerIPExists(string ip) {
			return GetOneByIP(ip)!=null;
		}

		/// <summary>
		/// A new random key that the service checks on every remote call.
		/// </summary>
		public static string CreateKey() {
			return Guid.NewGuid().ToString("N").ToUpperInvariant();
		}

		/// <summary>
		/// Adds the service on this machine (127.0.0.1) when no server has that address yet.
		/// </summary>
		public static void AddLocalHost() {
			if(ServerIPExists("127.0.0.1")) {
				return;
			}
			ConfigServer server=new ConfigServer();
			server.ID=GetFreeServerID();
			server.Name="localhost";
			server.IP="127.0.0.1";
			server.Save();
		}

		/// <summary>
		/// Removes the server; its sites stay in the list.
		/// </summary>
		public static void Delete(int serverID) {
			AppConfigFile.DeleteServer(serverID);
		}

		public void Save() {
			AppConfigFile.SaveServer(this);
		}

		public ConfigSite[] GetSites() {
			return ConfigSite.GetAllForServer(ID);
		}
	}

	/// <summary>
	/// Orders servers by ID.
	/// </summary>
	public class ServerIDComparer : IComparer {
		public int Compare(object x, object y) {
			return ((ConfigServer)x).ID.CompareTo(((ConfigServer)y).ID);
		}
	}
	#endregion
}
