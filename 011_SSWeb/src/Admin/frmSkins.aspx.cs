/*
 * An admin page that manages site skins stored as folders under WebPath.PhysicalSkinPath. It lists
 * every folder that holds a Skin.xml, uses the ?edit= and ?del= links in that list to choose the
 * active skin or remove one, and installs new skins from an uploaded zip. An upload is saved under
 * Uploads/<package id>, extracted, cut down to allowed file types, and checked for the required
 * templates and for server markup. Each template is then split at [BODY] into four .ascx controls
 * and each CSS file is rewritten, before the extracted folder is moved into the skin path. The
 * view-state package id ties every step of one upload, including the path rewriting in HtmlToAscx,
 * to the same temporary folder.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using EvbeDex.Web;
using EvbeDex.Web.Controls;
using System.Text;
using System.Threading;
using System.IO;
using System.Text.RegularExpressions;
using ICSharpCode.SharpZipLib.Zip;
using RalveLia.Config;

namespace SSWeb.Admin
{
	/// <summary>
	/// PageString, GlobalString, ResultFailure, ResultSuccess and SkinPart are inherited from
	/// CustomPage.
	/// </summary>
	public class frmSkins : SSWeb.HelperClasses.CustomPage
	{
		#region Controls
		protected EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel1;
		protected SSWeb.Skins._controls.SkinTextImageButton UploadSkinButton;
		protected SSWeb.Skins._controls.IconBarSeparator IconBarSeparator1;
		protected SSWeb.Skins._controls.SkinTextImageButton SkinOptions;
		protected EvbeDex.Web.Controls.HoverGrid HoverGridSkins;
		protected EvbeDex.Web.Controls.CustomPageTitle Custompagetitle1; 
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel2;
		protected SSWeb.Skins._controls.SkinTextImageButton Skintextimagebutton1;
		protected SSWeb.Skins._controls.SkinTextImageButton Skintextimagebutton2;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel6;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel8;
		/// <summary>
		/// UploadSkinButton_Click toggles ListTable and UploadSkinTable: it shows the upload form
		/// and hides the list.
		/// </summary>
		protected System.Web.UI.HtmlControls.HtmlTable ListTable;
		protected System.Web.UI.HtmlControls.HtmlTable UploadSkinTable;
		/// <summary>
		/// File1 is the file input whose zip the Skintextimagebutton1 click handler saves and
		/// installs.
		/// </summary>
		protected System.Web.UI.HtmlControls.HtmlInputFile File1;
		#endregion
	
		public frmSkins()
		{
			SkinPart = "SystemAdmin";
		}

		/// <summary>
		/// The delete and edit actions come from plain links with query strings, so they run only
		/// on a first load. The list is rebuilt on every load, including the postback that follows
		/// an upload.
		/// </summary>
		private void Page_Load(object sender, EventArgs e)
		{
			SetLinks();
			if (!this.IsPostBack)
			{
				DeleteIfRequested();
				EditIfRequested();
			}
			UpdateSkinList();
		}

		private void SetLinks()
		{
			// The column indexes assume the grid shows the skin name in column 1 and the
			// description in column 2.
			HoverGridSkins.Columns[1].HeaderText = PageString("SkinName");
			HoverGridSkins.Columns[2].HeaderText = PageString("Description");
		}

		private void UpdateSkinList()
		{
			DataTable dt = GetSkinList();
			// Binding a DataTable uses its DefaultView, so this sort order is what the grid shows.
			dt.DefaultView.Sort = "SkinName";
			HoverGridSkins.DataSource = dt;
			HoverGridSkins.DataBind();
		}

		private DataTable GetSkinList()
		{
			DataTable dt = new DataTable();
			dt.Columns.Add("deleteLink");
			dt.Columns.Add("editURL");
			dt.Columns.Add("SkinName");
			dt.Columns.Add("SkinDescription");
			try
			{
				
				DirectoryInfo di = new DirectoryInfo(WebPath.PhysicalSkinPath);
				foreach (DirectoryInfo d in di.GetDirectories())
				{
					// GetFiles with an exact name returns at most one match, so a length of 1
					// means the folder has a Skin.xml. Folders without one are not listed.
					FileInfo[] f = d.GetFiles("Skin.xml");
					if (f.Length==1)
					{
						string skinName = d.Name;
						SkinXml xml = SkinXml.GetSkinXml(f[0].FullName);
						DataRow dr = dt.NewRow();
						string editURL = skinName;
						// The local editURL holds display text that goes into the SkinName column;
						// the real link goes into the editURL column. The comparison is
						// case-sensitive. Example: if SelectedSkin is "Blue", the folder "Blue"
						// shows as "Blue" followed by the localized default marker.
						if (skinName == Global.SelectedSkin)
							editURL += string.Format("&nbsp;&nbsp;<font class=\"defaultText\">{0}</font>", PageString("default"));
						// UrlEncode keeps names with spaces or symbols intact in the link; for
						// example, "My Skin" becomes "My+Skin".
						dr["deleteLink"] = "<a href=\"frmSkins.aspx?del=" + HttpUtility.UrlEncode(skinName) + "\">" + GlobalString(GLOBAL_DeleteLower) + "</a>";
						dr["editURL"] = "frmSkins.aspx?edit=" + HttpUtility.UrlEncode(skinName);
						dr["SkinName"] = editURL;
						dr["SkinDescription"] = xml.Title;
						dt.Rows.Add(dr);
					}
				}
			}
			catch (Exception ex)
			{
				// Rows added before the failure stay in the returned table, so the grid can show a
				// partial list next to the error.
				ResultFailure = ex.Message;
			}
			return dt;
		}

		private void EditIfRequested()
		{
			string skinName = Request.QueryString["edit"];
			if ((skinName == null) || skinName.Length == 0)
				return;

			try
			{
				// The settings object is read, changed and assigned back as a whole.
				// Global.SelectedSkin is then set as well, and the redirect drops the query string
				// so that a browser refresh does not repeat the change.
				ConfigSettings sets = AppConfigFile.Settings;
				sets.Skin = skinName;
				AppConfigFile.Settings = sets;
				Global.SelectedSkin = skinName;
				Response.Redirect("frmSkins.aspx");					
			}
			catch
			{
				// Any exception from saving or redirecting replaces the message with the localized
				// save failure.
				ResultFailure = GlobalString("@FailedToSaveSettings");
			}
		}

		private void DeleteIfRequested()
		{
			string skinName = Request.QueryString["del"];
			if (skinName == null || skinName.Length == 0)
				return;

			string envType = skinName;
			switch (envType)
			{
				case "":
					ResultFailure = PageString("ErrorPleaseMakeSelection");
					break;
				default:
					// The "_default" skin cannot be deleted, whatever its letter case.
					if (envType.ToLower() == "_default")
					{
						ResultFailure = PageString("ErrorItemProtected");
					}
					else if (envType.IndexOfAny(Path.GetInvalidFileNameChars()) != -1 ||
						envType.IndexOf(Path.DirectorySeparatorChar) != -1 ||
						envType.IndexOf(Path.AltDirectorySeparatorChar) != -1 ||
						envType.IndexOf(Path.VolumeSeparatorChar) != -1 ||
						envType.Trim('.', ' ').Length == 0)
					{
						// The name is refused if it holds invalid file-name characters, any
						// separator or the volume character, or if it is only dots and spaces. For
						// example, "a/b" and ".." are refused, so the combined path names one
						// entry directly under the skin path.
						ResultFailure = PageString("ErrorPleaseMakeSelection");
					}
					else
					{
						try
						{
							// Recursive Directory.Delete fails on read-only files, so those flags
							// are cleared first. Errors here are ignored, and the delete below
							// then reports its own failure.
							RecursiveUnsetReadOnly(new DirectoryInfo(WebPath.PhysicalSkinPath + envType));
						}
						catch {}
						try
						{
							Thread.Sleep(300);
							Directory.Delete(WebPath.PhysicalSkinPath + envType, true);
							Thread.Sleep(300);
							ResultSuccess = PageString("SkinDeleted");
							Response.Redirect("frmSkins.aspx");
						}
						catch(Exception ex)
						{
							// The full exception text, including the stack trace, is shown in the
							// failure message.
							ResultFailure = ex.ToString();
						}
					}
					break;
			}
		}

		/// <summary>
		/// Walks the tree depth first and clears the read-only flag on every file. The attributes
		/// of the directories themselves are left unchanged.
		/// </summary>
		public void RecursiveUnsetReadOnly(DirectoryInfo di)
		{
			FileInfo[] fis = di.GetFiles();
			foreach (FileInfo fi in fis)
			{
				// The flag is subtracted only after the check confirms it is set. Subtracting a
				// flag that is not set would change other attribute bits.
				if ((fi.Attributes & FileAttributes.ReadOnly) != 0)
					fi.Attributes -= FileAttributes.ReadOnly;
			}
			DirectoryInfo[] dis  = di.GetDirectories();
			foreach (DirectoryInfo d in dis)
			{
				RecursiveUnsetReadOnly(d);
			}
		}

		private void UploadSkinButton_Click(object sender, EventArgs e)
		{
			UploadSkinTable.Visible = true;
			ListTable.Visible = false;
		}
		
		/// <summary>
		/// GetFileName strips any client-side folder path the browser sends with the file name.
		/// savePath is built before the checks below but is used only once they pass.
		/// </summary>
		private void Skintextimagebutton1_Click(object sender, System.EventArgs e)
		{
			string fileName = System.IO.Path.GetFileName(File1.Value);
			
			string savePath = Path.Combine(WebPath.PhysicalSkinPath, "Uploads", vsPackageID, fileName);
			
			if (fileName == "")
				ResultFailure = PageString("ErrorPleaseLocateFile");
			else if (System.IO.Path.GetExtension(fileName.ToLower()) != ".zip")
				ResultFailure = PageString("ErrorMustBeZip");
			else
			{
				DirectoryInfo di;
				//create directories
				di = new DirectoryInfo(WebPath.PhysicalSkinPath);
				// CreateSubdirectory creates each level if it is absent and does not fail if it
				// already exists, so a repeated upload in the same package reuses the folder.
				di.CreateSubdirectory("Uploads").CreateSubdirectory(vsPackageID);
				//save file
				File1.PostedFile.SaveAs(savePath);
				//extract files
				di = new DirectoryInfo(Path.Combine(WebPath.PhysicalSkinPath, "Uploads", vsPackageID));
				string extractPath = di.CreateSubdirectory("Extracted").FullName;
				// Every zip in the package folder is extracted into the same Extracted folder. An
				// entry that UnZipFile rejects throws out of this handler.
				foreach (FileInfo fi in di.GetFiles())
				{
					if (fi.Extension.ToLower()==".zip")
						UnZipFile(fi.FullName, extractPath);
				}

				// Files are filtered to the allowed extensions before the required-file check, so
				// a required file only counts if its type is allowed.
				DeleteInvalidFiles(extractPath);

				//check for presence of required files, if not, display error and clean up
				if (	
					!System.IO.File.Exists(Path.Combine(extractPath, "Login.htm"))||
					!System.IO.File.Exists(Path.Combine(extractPath, "Plain.htm"))||
					!System.IO.File.Exists(Path.Combine(extractPath, "Standard.htm"))||
					!System.IO.File.Exists(Path.Combine(extractPath, "SysAdmin.htm")) ||
					!System.IO.File.Exists(Path.Combine(extractPath, "Skin.xml"))
					)
				{
					//delete temp file
					try
					{
						System.IO.File.Delete(savePath);
						System.IO.Directory.Delete(extractPath, true);
						System.IO.Directory.Delete(Path.Combine(WebPath.PhysicalSkinPath, "Uploads", vsPackageID), true);
					}
					catch {}
					ResultFailure = PageString("RequiredFileNotFound");
					// Assigning "new" makes the setter create a fresh temp_ id, so the next upload
					// starts in a new package folder.
					vsPackageID = "new";
					return;
				}

				//screen all html files for prohibited elements
				DirectoryInfo di2 = new DirectoryInfo(extractPath);
				// Only files at the top of the extracted folder are screened. A file fails if it
				// contains "<%" or "<#", or if it matches runat followed by "=" with any spacing
				// and any case; for example, RunAt = "server" matches.
				foreach (FileInfo fi in di2.GetFiles())
				{
					if (fi.Extension.ToLower() == ".htm" || fi.Extension.ToLower() == ".html")
					{
						StreamReader sr = null;
						try
						{
							sr = new StreamReader(fi.FullName);
							string fileData = sr.ReadToEnd();
							if (fileData.IndexOf("<%")!=-1 || fileData.IndexOf("<#")!=-1 || Regex.IsMatch(fileData, @"\brunat\s*=", RegexOptions.IgnoreCase))
							{
								//delete temp file
								try
								{
									System.IO.File.Delete(savePath);
									System.IO.Directory.Delete(extractPath, true);
									System.IO.Directory.Delete(Path.Combine(WebPath.PhysicalSkinPath, "Uploads", vsPackageID), true);
								}
								catch {}
								ResultFailure = PageString("RestrictedElementsInHTML");
								// This return runs inside the try block, but the finally block
								// still closes the reader.
								vsPackageID = "new";
								return;
							}
						}
						catch {}
						finally {if (sr!=null) sr.Close();}
					}
				}

				// The skin folder name comes from the zip name. Its extension is stripped, and
				// invalid path characters, separators, dots and spaces become "_". Example: "My
				// Blue.v2.zip" becomes "My Blue.v2" and then "My_Blue_v2".
				string finalPathName = fileName.Substring(0, fileName.LastIndexOf(".")); //strip .zip ext
				foreach (char c in System.IO.Path.InvalidPathChars)
					finalPathName = finalPathName.Replace(c, '_');
				finalPathName = finalPathName.Replace(System.IO.Path.AltDirectorySeparatorChar,'_');
				finalPathName = finalPathName.Replace(System.IO.Path.DirectorySeparatorChar,'_');
				finalPathName = finalPathName.Replace(System.IO.Path.PathSeparator,'_');
				finalPathName = finalPathName.Replace(System.IO.Path.VolumeSeparatorChar,'_');
				finalPathName = finalPathName.Replace('.','_');
				finalPathName = finalPathName.Replace(' ','_');

				di = new DirectoryInfo(extractPath);
				foreach (FileInfo fi in di.GetFiles())
				{
					if (fi.Extension.ToLower()==".htm" || fi.Extension.ToLower()==".html")
					{
						StreamReader sr = new StreamReader(fi.FullName);
						string fileData = sr.ReadToEnd();
						sr.Close();

						// Templates without a [BODY] marker produce no controls. The 6 skipped
						// characters are the marker itself.
						int pgg = fileData.IndexOf("[BODY]");
						if (pgg != -1)
						{
							string[] tArr = new string[2];
							tArr[0] = fileData.Substring(0, pgg);
							tArr[1] = fileData.Substring(pgg+6, fileData.Length-(pgg+6));

							// Parse Header
							//parse into two parts PlaceHolder1 &PlcHldrHeader
							int head = tArr[0].ToLower().IndexOf("<body");
							int end = 0;
							if (head == -1)
								head = 0;
							else
								end = tArr[0].ToLower().IndexOf(">", head) - head + 1;
							string[] tArr2 = new string[2];
							tArr2[0] = tArr[0].Substring(0, head+end);
							tArr2[1] = tArr[0].Substring(head+end, tArr[0].Length-(head+end));
							// Each template produces four sibling files. For example, Standard.htm
							// gives Standard-OuterHeader.ascx, Standard-InnerHeader.ascx,
							// Standard-InnerFooter.ascx and Standard-OuterFooter.ascx, all written
							// in the extracted folder.
							StreamWriter sw = new StreamWriter(Path.Combine(extractPath, Path.GetFileNameWithoutExtension(fi.Name)+"-OuterHeader.ascx"));
							sw.Write(HtmlToAscx(tArr2[0], "ContentControl.ascx.cs", "SkinComponent._controls.ContentControl", finalPathName));
							sw.Close();
							sw = new StreamWriter(Path.Combine(extractPath, Path.GetFileNameWithoutExtension(fi.Name)+"-InnerHeader.ascx"));
							sw.Write(HtmlToAscx(tArr2[1], "ContentControl.ascx.cs", "SkinComponent._controls.ContentControl", finalPathName));
							sw.Close();

							// Parse Footer
							end = tArr[1].ToLower().IndexOf("</body>");
							string[] tArr3 = new string[2];
							// InnerFooter ends with the 7 characters of "</body>", and OuterFooter
							// gets whatever follows.
							tArr3[0] = tArr[1].Substring(0, end+7); 
							tArr3[1] = tArr[1].Substring(end+7, tArr[1].Length - (end+7));
							sw = new StreamWriter(Path.Combine(extractPath, Path.GetFileNameWithoutExtension(fi.Name)+"-InnerFooter.ascx"));
							sw.Write(HtmlToAscx(tArr3[0], "ContentControl.ascx.cs", "SkinComponent._controls.ContentControl", finalPathName));
							sw.Close();
							sw = new StreamWriter(Path.Combine(extractPath, Path.GetFileNameWithoutExtension(fi.Name)+"-OuterFooter.ascx"));
							sw.Write(HtmlToAscx(tArr3[1], "ContentControl.ascx.cs", "SkinComponent._controls.ContentControl", finalPathName));
							sw.Close();
						}
					}
					// The CSS file is read in full and closed before the same path is reopened for
					// writing.
					if (fi.Extension.ToLower()==".css")
					{
						StreamReader sr = new StreamReader(fi.FullName);
						string fileData = sr.ReadToEnd();
						sr.Close();
						Thread.Sleep(100);

						StreamWriter sw = new StreamWriter(fi.FullName);
						sw.Write(ConvertCss(fileData, finalPathName));
						sw.Close();
					}
				}

				// Any existing skin folder with the same name is removed first, because MoveTo
				// fails if the destination exists. The delete is allowed to fail, for example when
				// no such folder exists.
				string destPath = System.IO.Path.Combine(WebPath.PhysicalSkinPath, finalPathName);
				try
				{
					System.IO.Directory.Delete(destPath, true);
				}
				catch {}
				Thread.Sleep(1500);
				di = new DirectoryInfo(extractPath);
					
				// Moving the Extracted folder makes it the installed skin, including the generated
				// .ascx files and the rewritten CSS.
				di.MoveTo(destPath);

				//delete extra files
				try
				{
					// Removing the package folder also removes the saved zip. Uploads is removed
					// only when it is empty, so other packages' folders remain. The string
					// concatenation here and in DeleteIfRequested requires PhysicalSkinPath to end
					// with a separator.
					DirectoryInfo di4 = new DirectoryInfo(Path.Combine(WebPath.PhysicalSkinPath, "Uploads", vsPackageID));
					di4.Delete(true);
					Thread.Sleep(500);

					DirectoryInfo di5 = new DirectoryInfo(WebPath.PhysicalSkinPath+"Uploads");
					if (di5.GetDirectories().Length==0 && di5.GetFiles().Length==0)
						di5.Delete(true);
				}
				catch {}
				Thread.Sleep(500);
				Response.Redirect("frmSkins.aspx");
			}
		}

		#region MISC FUNCTIONS
		/// <summary>
		/// The getter creates and stores "temp_" plus a hyphenated GUID the first time it is read,
		/// and whenever the stored value lacks that prefix. The id is kept in ViewState, so it
		/// stays the same across postbacks of this page. The setter acts only on "new" and ignores
		/// any other value.
		/// </summary>
		public string vsPackageID
		{
			get
			{
				object os = ViewState["PackageID"];
				if (os == null || os.ToString() == "" || !os.ToString().StartsWith("temp_"))
				{
					os = "temp_" + Guid.NewGuid().ToString("");
					ViewState["PackageID"] = os;

				}
				return os.ToString();
			}
			set
			{
				if (value == "new")
					ViewState["PackageID"] = "temp_" + Guid.NewGuid().ToString("");
			}
		}

		private void DeleteInvalidFiles(string path)
		{
			//delete invalid files
			DirectoryInfo di = new DirectoryInfo(path);
			foreach (FileInfo fi in di.GetFiles())
			{
				// The comparison uses lowercase, so ".PNG" is kept. A file with no extension has
				// "" as its extension and is deleted.
				string ext = fi.Extension.ToLower();
				if ( ext != ".gif" && 
					ext != ".jpg" && 
					ext != ".bmp" && 
					ext != ".png" && 
					ext != ".htm" &&
					ext != ".html" &&
					ext != ".css" &&
					ext != ".txt" &&
					ext != ".pdf" &&
					ext != ".js" &&
					ext != ".vb" &&
					ext != ".xml"
					)
					fi.Delete();
			}
			foreach (DirectoryInfo subdi in di.GetDirectories())
			{
				DeleteInvalidFiles(subdi.FullName);
			}
		}

		/// <summary>
		/// Streams each entry and recreates its folder under OutputPath. An entry is refused if its
		/// folder falls outside OutputPath (case-insensitive), if either name contains ":" or "..",
		/// if the file name contains a backslash, or if the folder starts with one. Files already
		/// written before a refusal stay on disk.
		/// </summary>
		private void UnZipFile(string PathAndFile, string OutputPath)
		{
			//PathAndFile = Path and Zip file name
			//OutputPath = Path to unzip to
			ZipInputStream s = new ZipInputStream(File.OpenRead(PathAndFile));
			ZipEntry theEntry;
			while ((theEntry = s.GetNextEntry()) != null)
			{
				string directoryName = Path.GetDirectoryName(theEntry.Name);
				string fileName = Path.GetFileName(theEntry.Name);

				// Path.Combine returns directoryName unchanged when it is rooted, and the
				// StartsWith check then refuses it. Example: "img/logo.gif" maps to
				// Extracted\img\logo.gif.
				string outPath = Path.Combine(OutputPath, directoryName);
				string outFileFullName = Path.Combine(outPath, fileName);

				//file validation strict to prevent writing to top-level or different directories
				if (
					!outPath.ToLower().StartsWith(OutputPath.ToLower()) ||
					fileName.IndexOf(":") != -1 ||
					directoryName.IndexOf(":") != -1 ||
					fileName.IndexOf("..") != -1 ||
					directoryName.IndexOf("..") != -1 ||
					fileName.IndexOf("\\") != -1 ||
					directoryName.StartsWith("\\")
					)
					throw new Exception(PageString("ErrorFileInArchiveNotPermitted"));

				// create directory
				Directory.CreateDirectory(outPath);

				// A folder-only entry has an empty file name, so only its directory is created.
				if (fileName != string.Empty)
				{
					FileStream streamWriter = File.Create(outFileFullName);
			
					int size = 2048;
					byte[] data = new byte[2048];
					while (true)
					{
						// Read on the zip stream returns 0 at the end of the current entry, which
						// ends the 2048-byte copy loop.
						size = s.Read(data, 0, data.Length);
						if (size > 0)
							streamWriter.Write(data, 0, size);
						else
							break;
					}
					streamWriter.Close();
				}
			}
			s.Close();
		}

		/// <summary>
		/// Writes every entry straight into OutputPath and drops its folder, so entries with the
		/// same name overwrite one another through File.Create.
		/// </summary>
		private void UnZipFileFlat(string PathAndFile, string OutputPath)
		{
			//PathAndFile = Path and Zip file name
			//OutputPath = Path to unzip to
			ZipInputStream s = new ZipInputStream(File.OpenRead(PathAndFile));
			ZipEntry theEntry;
			while ((theEntry = s.GetNextEntry()) != null)
			{
				string fileName = Path.GetFileName(theEntry.Name);
				string outFileFullName = Path.Combine(OutputPath, fileName);

				//file validation strict to prevent writing to top-level or different directories
				if (fileName.IndexOf(":") != -1 ||
					fileName.IndexOf("..") != -1 ||
					fileName.IndexOf("\\") != -1
					)
					throw new Exception(PageString("ErrorFileInArchiveNotPermitted"));

				if (fileName != string.Empty)
				{
					FileStream streamWriter = File.Create(outFileFullName);
			
					int size = 2048;
					byte[] data = new byte[2048];
					while (true)
					{
						size = s.Read(data, 0, data.Length);
						if (size > 0)
							streamWriter.Write(data, 0, size);
						else
							break;
					}
					streamWriter.Close();
				}
			}
			s.Close();
		}

		private string HtmlToAscx(string content, string codebehind, string classname, string skinname)
		{
			StringBuilder sb = new StringBuilder();
			//generate header for ascx
			sb.AppendFormat("<%@ Control Language=\"c#\" AutoEventWireup=\"false\"  Inherits=\"{1}\" TargetSchema=\"http://schemas.microsoft.com/intellisense/ie5\" enableViewState=\"False\" %>\r\n", codebehind, classname);

			sb.Append(content);

			// Each token becomes an inline expression that the inherited control class must
			// supply.
			sb.Replace("[PAGETITLE]", "<%=PageTitle%>");
			sb.Replace("[HEADITEMS]", "<%=HeadItems%>");
			sb.Replace("[FOOTERCONTENT]", "<%=FooterContent%>");
			sb.Replace("[PRODUCTNAMEANDVERSION]", "<%=ProductTitle%>");
			sb.Replace("[SERVERTIME]", "<%=ServerTime%>");
			sb.Replace("[TIPTEXT]", "<%=TipText%>");
			sb.Replace("[COPYRIGHT]", "<%=Copyright%>");

			// Each Insert at 0 puts its directive above the ones inserted earlier, so directives
			// added later end up first.
			sb.Insert(0, "<%@ Register TagPrefix=\"SMWC\" Namespace=\"SSWeb.Skins._controls\" Assembly=\"SSWeb\" %>\r\n");

			if (sb.ToString().IndexOf("[MENU]") !=-1)
			{
				sb.Replace("[MENU]", "<stskin:PullDownMenu id=\"pulldownmenu1\" runat=\"server\" enableViewState=\"False\"></stskin:PullDownMenu>");
				sb.Insert(0, "<%@ Register TagPrefix=\"stskin\" TagName=\"PullDownMenu\" Src=\"../_controls/PullDownMenu.ascx\" %>\r\n");
			}
			// [SIDEBAR] expands to the full sidebar set. When it is present, the individual tokens
			// [LOGGEDINAS], [FOLDERLIST], [SEARCHBAR], [RSS] and [SIDEBARHELP] are left
			// unreplaced.
			if (sb.ToString().IndexOf("[SIDEBAR]") !=-1)
			{
				sb.Insert(0, "<%@ Register TagPrefix=\"stskin\" TagName=\"ReportList\" Src=\"../_controls/ReportList.ascx\" %>\r\n");
				sb.Replace("[SIDEBAR]", "<SMWC:SidebarLoggedInAs id=\"loggedinas1\" runat=\"server\"></SMWC:SidebarLoggedInAs>\r\n<STSKIN:ReportList id=\"ReportList\" type=\"Report\" runat=\"server\"></STSKIN:ReportList>\r\n<STSKIN:REPORTLIST id=\"ReportItemList\" type=\"ReportItem\" runat=\"server\"></STSKIN:REPORTLIST>\r\n<SMWC:SidebarSearch id=\"searchbar1\" runat=\"server\"></SMWC:SidebarSearch>\r\n<SMWC:SidebarRss id=\"sidebarrss1\" runat=\"server\"></SMWC:SidebarRss>\r\n<SMWC:SidebarHelp id=\"sidebarhelp1\" runat=\"server\"></SMWC:SidebarHelp>\r\n<SMWC:SIDEBARNOTIFICATION id=\"SidebarNotification1\" runat=\"server\"></SMWC:SIDEBARNOTIFICATION>\r\n<SMWC:SIDEBARFREEVERSION id=\"SidebarFreeVersion1\" runat=\"server\"></SMWC:SIDEBARFREEVERSION>\r\n");
			}
			else
			{
				if (sb.ToString().IndexOf("[LOGGEDINAS]") !=-1)
					sb.Replace("[LOGGEDINAS]", "<SMWC:SidebarLoggedInAs id=\"loggedinas1\" runat=\"server\"></SMWC:SidebarLoggedInAs>");
				if (sb.ToString().IndexOf("[FOLDERLIST]") !=-1)
				{
					sb.Insert(0, "<%@ Register TagPrefix=\"stskin\" TagName=\"ReportList\" Src=\"../_controls/ReportList.ascx\" %>\r\n");
					sb.Replace("[FOLDERLIST]", "<STSKIN:ReportList id=\"ReportList\" type=\"Report\" runat=\"server\"></STSKIN:ReportList>\r\n<STSKIN:REPORTLIST id=\"ReportItemList\" type=\"ReportItem\" runat=\"server\"></STSKIN:REPORTLIST>\r\n");
				}
				if (sb.ToString().IndexOf("[SEARCHBAR]") !=-1)
					sb.Replace("[SEARCHBAR]", "<SMWC:SidebarSearch id=\"searchbar1\" runat=\"server\"></SMWC:SidebarSearch>");
				if (sb.ToString().IndexOf("[RSS]") !=-1)
					sb.Replace("[RSS]", "<SMWC:SidebarRss id=\"sidebarrss1\" runat=\"server\"></SMWC:SidebarRss>\r\n<SMWC:SIDEBARFREEVERSION id=\"SidebarFreeVersion1\" runat=\"server\"></SMWC:SIDEBARFREEVERSION>");
				if (sb.ToString().IndexOf("[SIDEBARHELP]") !=-1)
					sb.Replace("[SIDEBARHELP]", "<SMWC:SidebarHelp id=\"sidebarhelp1\" runat=\"server\"></SMWC:SidebarHelp>");
			}

			sb.Replace("[PAGEHELP]","<%=PageHelpLink%>");
			sb.Replace("[CONTEXTHELP]","<%=PageHelpLink%>");
			sb.Replace("[LOGOUT]","<%=LogoutLink%>");
			sb.Replace("[DOMAINTITLE]","<%=DomainTitle%>");
			sb.Replace("[SECTIONTITLE]","<%=SectionTitle%>");
			
			// This path must point to the same Extracted folder the click handler is filling,
			// which is why vsPackageID must not change between those steps.
			string extractPath = Path.Combine(WebPath.PhysicalSkinPath, "Uploads", vsPackageID, "Extracted");
			DirectoryInfo di = new DirectoryInfo(extractPath);
			FixPaths(di, ref sb, skinname, "");
			sb.Replace("~/","<%=VR%>");

			return sb.ToString();
		}

		private string ConvertCss(string content, string skinname)
		{
			StringBuilder sb = new StringBuilder();

			sb.Append(content);

			string extractPath = Path.Combine(WebPath.PhysicalSkinPath, "Uploads", vsPackageID, "Extracted");

			// The CSS is served as a plain file, so "~/" is replaced with the literal application
			// path instead of an inline expression.
			sb.Replace("~/",WebPath.VirtualAppPath);

			return sb.ToString();
		}

		/// <summary>
		/// Visits each file in the tree and rewrites every double-quoted reference that begins with
		/// its relative path, matching any letter case. Example: for skin "My_Blue" and
		/// images/logo.gif, the pattern \"images/logo\.gif turns src="images/logo.gif" into
		/// src="&lt;%=VR%&gt;Skins/My_Blue/images/logo.gif". sb is passed by ref because each step
		/// assigns a new builder.
		/// </summary>
		public void FixPaths(DirectoryInfo di, ref StringBuilder sb, string skinname, string subdirname)
		{
			foreach (FileInfo fi in di.GetFiles())
			{
				string localVir = subdirname;
				if (localVir.Length > 0)
					localVir += "/";
				string finalVir = string.Format(@"\""{0}", localVir + fi.Name.Replace(".", @"\."));
				string finalAsc = string.Format(@"""{0}{1}", "<%=VR%>Skins/" + skinname + "/" + localVir, fi.Name);
				Regex rx = new Regex(finalVir, RegexOptions.IgnoreCase );
				sb = new StringBuilder(rx.Replace(sb.ToString(), finalAsc));
			}
			foreach (DirectoryInfo subdi in di.GetDirectories())
			{
				FixPaths(
					subdi, 
					ref sb, 
					skinname, 
					subdirname.Length == 0 
						? subdi.Name 
						: subdirname + "/" + subdi.Name
					);
			}
		}
		#endregion

		#region Web Form Designer generated code
		override protected void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			// InitializeComponent runs before base.OnInit, so Page_Load is attached before the
			// Load event fires.
			base.OnInit(e);
		}
		
		/// <summary>
		///		Required method for Designer support - do not modify
		///		the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.UploadSkinButton.Click += new System.EventHandler(this.UploadSkinButton_Click);
			this.Skintextimagebutton1.Click += new System.EventHandler(this.Skintextimagebutton1_Click);
			Load += new EventHandler(Page_Load);
		}
		#endregion
	}
}
