/*
 * Lists one FTP directory for the admin file browser popup and turns each entry into an object
 * that knows its tree icon. GetDirectoryElements logs on with the given host, port and
 * credentials, optionally changes into the requested directory, and reports the directory actually
 * used back through its ref parameter. A private collector gathers the long-listing events, which
 * are then parsed, filtered and de-duplicated into FTPDirectory or FTPFile instances. The
 * connection is logged off and disposed in a finally block, so callers still receive any exception
 * thrown along the way.
 */
using System;
using System.IO;
using System.Web;
using System.Collections;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Globalization;

namespace SSWeb.Admin.Popups {
	/// <summary>
	/// Summary description for frmFTPDirectoryBrowserHelperClasses.
	/// </summary>
	public class FTPResource {
		/// <summary>
		/// Receives each directory-listing event raised by the client and keeps its arguments in
		/// arrival order; the entries are parsed only after ListDirectoryLong returns.
		/// </summary>
		private class FTPDirectoryGetter {
			public nsoftware.IPWorks.Ftp client;
			public System.Collections.ArrayList alFiles = new System.Collections.ArrayList();
			public void client_OnDirList(object sender, nsoftware.IPWorks.FtpDirListEventArgs e) {
				alFiles.Add(e);
			}
		}
		public static FTPResource[] GetDirectoryElements(string FtpServerIn, int FtpPortIn, string FtpUsernameIn, string FtpPasswordIn, ref string FtpDirectoryIn, string FtpFileMaskIn) {
			System.Collections.ArrayList oURL = new System.Collections.ArrayList();

			//Determine duplicates...
			System.Collections.Hashtable oDuplicateHash = new Hashtable();

			nsoftware.IPWorks.Ftp client = new nsoftware.IPWorks.Ftp();
			try { 
				client.RemoteHost = FtpServerIn;
				client.RemotePort = FtpPortIn;
				client.User = FtpUsernameIn;
				client.Password = FtpPasswordIn;
			
				client.Logon();

				// An empty directory leaves the client wherever it starts after logon; reading
				// RemotePath back writes the real path into the ref argument, which the caller
				// then shows as the root node.
				if(FtpDirectoryIn != "") client.RemotePath = FtpDirectoryIn;
				FtpDirectoryIn = client.RemotePath;

				FTPDirectoryGetter getter = new FTPDirectoryGetter();
				getter.client = client;
				getter.alFiles.Clear();
				//Get the list of fiels...
				getter.client.OnDirList += new nsoftware.IPWorks.Ftp.OnDirListHandler(getter.client_OnDirList);
				getter.client.ListDirectoryLong();

				EvbeDex.Common.FTP.FtpFileInfo oFtpFileInfo;
				FTPResource oURLResource;
				foreach(nsoftware.IPWorks.FtpDirListEventArgs arg in getter.alFiles) {
					oFtpFileInfo = new EvbeDex.Common.FTP.FtpFileInfo();
					oFtpFileInfo.Parse(arg.DirEntry);
					// Skips the ".", ".." and "..." entries.
					if(oFtpFileInfo.FileName == "." || oFtpFileInfo.FileName == ".." || oFtpFileInfo.FileName == "...") continue;//Do not go to the previous level nor the current level

					// Joins directory and name with a single slash, e.g. "/pub" gives "/pub/a.txt"
					// and "/" gives "/a.txt" rather than "//a.txt"; after the leading separator is
					// stripped, the remainder is normally the bare file name.
					string path = (FtpDirectoryIn + "/").Replace("//", "/") + oFtpFileInfo.FileName;
					if(path.StartsWith(FtpDirectoryIn) && path.Length > FtpDirectoryIn.Length) {
						string tmp = path.Substring(FtpDirectoryIn.Length);
						if(tmp.StartsWith("/") || tmp.StartsWith("\\")) if(tmp.Length == 1) tmp = ""; else tmp = tmp.Substring(1);
						string[] parts = tmp.Split(new char[]{'/', '\\'}, 2);
						// Names are compared case-insensitively, so of "Readme" and "README" only
						// the first one listed is kept.
						if(oDuplicateHash[parts[0].ToLower(CultureInfo.InvariantCulture)] == null) {
							//It's a first item, ok to put in list
							oURLResource = null;
							oDuplicateHash[oFtpFileInfo.FileName.ToLower(CultureInfo.InvariantCulture)] = 1;

							//Pass along to "item"....
							if(oFtpFileInfo.IsDirectory) oURLResource = new FTPDirectory();
							else oURLResource = new FTPFile();
							oURLResource.Name = oFtpFileInfo.FileName;
							oURLResource.FullPath = (FtpDirectoryIn + "/").Replace("//", "/") + oFtpFileInfo.FileName;
							oURL.Add(oURLResource);
						}
					}
				}

				return (FTPResource[]) oURL.ToArray(typeof(FTPResource));
			} finally {
			// Runs on success and on failure, so the session is closed before the result or the
			// exception leaves this method.
			client.Logoff();
			client.Dispose();
		}
	}

	public FTPResource() {
	}

	public string FullPath = "";
	public string Name = "";
	/// <summary>
	/// Generic icon; FTPDirectory overrides it with an empty string and FTPFile chooses an icon by
	/// extension.
	/// </summary>
	public virtual string GetImageFile() {
		return SSWeb.Global.SelectedSkinVPath + "Images/Tree/File.gif";
	}
}

	public class FTPDirectory : FTPResource {
		public override string GetImageFile() {
			return "";
		}
	}

	public class FTPFile : FTPResource {
		public override string GetImageFile() {
			string ret = SSWeb.Global.SelectedSkinVPath + "Images/Tree/file.gif";
			// Any exception while reading the extension keeps the generic icon; extensions are
			// lower-cased, so "A.JPG" maps to jpg.gif and unlisted extensions stay on file.gif.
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
