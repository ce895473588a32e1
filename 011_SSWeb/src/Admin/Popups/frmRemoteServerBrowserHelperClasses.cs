/*
 * Lists the subfolders of one path on a configured remote server for the admin server browser
 * popup. GetDirectoryElements looks up the server's address and service key, sends a directory
 * query through the service communication helper and builds a RemoteServerDirectory for each new
 * folder row. Any failure after the server lookup yields null rather than an exception, while an
 * exception from the lookup itself reaches the caller.
 */
using System;
using System.IO;
using System.Web;
using System.Runtime.Remoting;
using System.Collections;
using System.Data;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Globalization;

namespace SSWeb.Admin.Popups {
	public class RemoteServerResource {
		public static RemoteServerResource[] GetDirectoryElements(int serverID, string parentPath) {
			RalveLia.Config.ConfigServer csvr = RalveLia.Config.ConfigServer.GetOne(serverID);
			System.Collections.ArrayList oURL = new System.Collections.ArrayList();
			//Determine duplicates...
			System.Collections.Hashtable oDuplicateHash = new Hashtable();
			try { 
				// Spaces in the path become '?' before it is embedded in the query text.
				string date = parentPath.Replace(" ","?");
				DataTable dt = SSWeb.HelperClasses.ServiceCommunication.ExecuteQuery(csvr.IP,
					"select * from get_directory_list_with_files('"+EscapeQueryValue(csvr.ServiceKey)+"', '"+EscapeQueryValue(date)+"')", 10000).TableData;
				foreach(DataRow dr in dt.Rows) {
					string path = (String)dr["path"];
					string folder = (String)dr["folder"];
					// The lower-cased name is recorded before the folder test, so a non-folder or
					// dot row blocks a later folder row of the same name in any letter case.
					if(oDuplicateHash[folder.ToLower(CultureInfo.InvariantCulture)] == null) {
						RemoteServerResource oURLResource = null;
						oDuplicateHash[folder.ToLower(CultureInfo.InvariantCulture)] = 1;
						// Only folder rows other than ".", ".." and "..." become results, so this
						// method never yields RemoteServerFile objects.
						if(folder != "." && folder != ".." && folder != "..." && (bool)dr["isFolder"]) {
							oURLResource = new RemoteServerDirectory();
							oURLResource.Name = folder;
							oURLResource.FullPath = path;
							oURL.Add(oURLResource);
						}
					}
				}
				return (RemoteServerResource[]) oURL.ToArray(typeof(RemoteServerResource));
			} catch {
				return null;
			}
		}

		/// <summary>
		/// Doubles each single quote so the value stays one quoted SQL literal, e.g. a'b becomes
		/// a''b; null is returned unchanged.
		/// </summary>
		private static string EscapeQueryValue(string value) {
			return value == null ? value : value.Replace("'", "''");
		}

		public RemoteServerResource() {
		}

		public string FullPath = "";
		public string Name = "";
		public virtual string GetImageFile() {
			return SSWeb.Global.SelectedSkinVPath + "Images/Tree/File.gif";
		}
	}

	public class RemoteServerDirectory : RemoteServerResource {
		public override string GetImageFile() {
			return "";
		}
	}

	public class RemoteServerFile : RemoteServerResource {
		/// <summary>
		/// Uses the same extension-to-icon mapping as FTPFile; any exception keeps the generic file
		/// icon.
		/// </summary>
		public override string GetImageFile() {
			string ret = SSWeb.Global.SelectedSkinVPath + "Images/Tree/file.gif";
			try {
				string sFileExtension = System.IO.Path.GetExtension(this.FullPath).ToLower(CultureInfo.InvariantCulture);
				switch(sFileExtension) {
					case ".dll": ret = SSWeb.Global.SelectedSkinVPath + "Images/Tree/dll.gif"; break;
					case ".aspx": ret = SSWeb.Global.SelectedSkinVPath + "Images/Tree/aspx.gif"; break;
					case ".ascx": ret = SSWeb.Global.SelectedSkinVPath + "Images/Tree/ascx.gif"; break;
					case ".cs": ret = SSWeb.Global.SelectedSkinVPath + "Images/Tree/cs.gif"; break;
					case ".vb": ret = SSWeb.Global.SelectedSkinVPath + "Images/Tree/vb.gif"; break;
					case ".config": ret = SSWeb.Global.SelectedSkinVPath + "Images/Tree/config.gif"; break;
					case ".gif": ret = SSWeb.Global.SelectedSkinVPath + "Images/Tree/gif.gif"; break;
					case ".jpg": ret = SSWeb.Global.SelectedSkinVPath + "Images/Tree/jpg.gif"; break;
					case ".xml": ret = SSWeb.Global.SelectedSkinVPath + "Images/Tree/xml.gif"; break;
					case ".js": ret = SSWeb.Global.SelectedSkinVPath + "Images/Tree/js.gif"; break;
					case ".css": ret = SSWeb.Global.SelectedSkinVPath + "Images/Tree/css.gif"; break;
				}
			} catch {}
			return ret;
		}
	}
}
