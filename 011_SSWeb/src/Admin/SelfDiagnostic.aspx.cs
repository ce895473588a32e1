/*
 * Builds an HTML self-diagnostic report for an admin page by running a fixed sequence of
 * environment checks on every load and writing the result into a label. CheckAll appends to one
 * StringBuilder, in order, four tables: runtime and product versions, locale settings, folder
 * permissions, and internet connectivity. Each check sits in its own try/catch, so a failure
 * becomes a Failed or Skipped row and the remaining checks still run. GetTableStart, GetRow and
 * GetTableEnd produce the HTML fragments, and TestSiteConnection takes the shared builder by
 * reference to add its rows.
 */
using System;
using System.Data;
using System.IO;
using System.Net;
using System.Text;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Security.Principal;
using System.Reflection;
using System.Net.Sockets;
using Microsoft.Win32;
using System.Globalization;
using System.Runtime.InteropServices;

using SSWeb.HelperClasses;
using EvbeDex.Common.Licensing;
using EvbeDex.MasterPages.V5;
using EvbeDex.Web;

namespace SSWeb.Admin {
    public class frmSelfDiagnostic : CustomPage {

        /// <summary>
        /// Receives the complete report markup as its Text at the end of CheckAll.
        /// </summary>
        protected Label Results;
        /// <summary>
        /// Hidden only after the whole report has been assigned, so an exception escaping CheckAll
        /// leaves it as the markup set it.
        /// </summary>
        protected Panel NoFrameworkPanel;

        protected override void OnInit(EventArgs e) {
            // Hooks Page_Load here, so the diagnostics run on every request, postbacks included.
            Load += new EventHandler(Page_Load);
        }

        private void Page_Load(object sender, System.EventArgs e) {
			((Inner) Master).HideTitleBar = true;
			// Runs all checks synchronously in the request; the network checks below can make the
			// page slow when hosts are unreachable.
			CheckAll();
		}

		/// <summary>
		/// Every table opened with GetTableStart is closed with GetTableEnd before the next one
		/// opens, so the emitted HTML keeps four sibling tables.
		/// </summary>
		public void CheckAll()
		{
			// Reused path variable; each folder check reassigns it before use.
			string strlPath;
			// These flags are shared by all four folder checks and are reassigned in every branch
			// of each check before they are tested.
			bool bRead, bWrite, bDelete;

			StringBuilder sb = new StringBuilder();

			sb.Append(GetTableStart("Version Checks"));
			sb.Append(GetRow("OK", "Microsoft .Net Framework Mapping Test", "", false));
			// .Net Framework
			try
			{
				// GetSystemVersion returns a string such as "v4.0.30319"; a null falls back to
				// "0.0", whose substring ".0" cannot be parsed, so that case reaches the catch as
				// Failed.
				string testnetFramework = RuntimeEnvironment.GetSystemVersion() ?? "0.0";
			    // Substring(1) drops the leading "v", so "v4.0.30319" parses to 4.0.30319.
			    Version netFrameworkVer = new Version(testnetFramework.Substring(1));
			    Version minNetFrameworkVer = new Version(2,0);
				
				// Strictly greater than 2.0, so 4.0.30319 passes while exactly 2.0 fails.
				if ( netFrameworkVer > minNetFrameworkVer )
                    sb.Append(GetRow("OK", "Microsoft .Net Framework Version - " + testnetFramework, "", false));
				else
                    sb.Append(GetRow("Failed", "Microsoft.Net Framework Version", "This product requires Microsoft.Net 1.1 in order to run.  This site, however is mapped to version " + testnetFramework + ".  You need to update the Framework version before this product will run correctly.", true));
			}
			catch (Exception ex)
			{
                sb.Append(GetRow("Failed", "Microsoft.Net Framework Version", "The Microsoft.Net Framework version could not be obtained.  The reason for this is " + ex.Message, true));
			}

			// Direct X Version
			try
			{
                // Opened read-only; a missing key returns null rather than throwing, which the
                // next test handles.
                RegistryKey DirectXRegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\DirectX",false);
				if (DirectXRegKey == null) 
				{
                    sb.Append(GetRow("Failed", "DirectX Version - Undetected", "RalveLia requires at least DirectX 8.0 in order to properly render charts.  You may update your version of DirectX by using Windows Update.", true));
				} 
				else
				{
					// The default "Not Installed" is returned when the key has no Version value,
					// which is tested just below.
					string DirectXVersion = (string) DirectXRegKey.GetValue("Version", "Not Installed");
					if ( DirectXVersion == "Not Installed" ) 
					{
						// Unlike the other results, this emits a list item rather than a table
						// row.
						sb.AppendFormat("<li>DirectX UNDETECTED: <font color=red>**FAIL**</font></li>");
					}
					else
					{
						try
						{
							Version DirectXMinVersion = new Version(DirectXVersion);
							if (DirectXMinVersion >= new Version(4,08)) 
							{
                                // Displays Minor and Build, so "4.09.00.0904" appears as "DirectX
                                // Version - 9.0 - v4.09.00.0904".
                                sb.Append(GetRow("OK", string.Format("DirectX Version - {1}.{2} - v{0}", DirectXVersion, DirectXMinVersion.Minor, DirectXMinVersion.Build), "", false));
							} 
							else 
							{
                                sb.Append(GetRow("Failed", string.Format("DirectX Version - {1}.{2} - v{0}", DirectXVersion, DirectXMinVersion.Minor, DirectXMinVersion.Build), "RalveLia requires at least DirectX 8.0 in order to properly render charts.  You may update your version of DirectX by using Windows Update.", true));
							}
						}
						catch
						{
                            sb.Append(GetRow("Failed", string.Format("DirectX Version - v{0}", DirectXVersion), "The version of DirectX that you have installed was not recognized by RalveLia.  RalveLia requires at least DirectX 8.0 in order to properly render charts.  You may update your version of DirectX by using Windows Update.", true));
						}
					}
					// Reached only when the key was opened; an exception thrown earlier in this
					// block skips the Close and goes to the Skipped row.
					DirectXRegKey.Close();
				}
			}
			catch (Exception ex)
			{
                // Reported as Skipped rather than Failed, because an error while reading the
                // registry is not proof that DirectX is absent.
                sb.Append(GetRow("Skipped", "DirectX Version - Not detectable", "RalveLia could not detect DirectX on your system because of an error.  The error is " + ex.Message + ".  Ensure that you have installed DirectX 8.0 or higher.  If you have, please ignore this message.", true));
			}

			// Product Version
			try
			{
                string currentVersion = Assembly.GetExecutingAssembly().GetName(false).Version.ToString(3);
                sb.Append(GetRow("OK", "RalveLia Product Version - v" + currentVersion, "", false));
            }
			catch (Exception ex)
			{
                sb.Append(GetRow("Failed", "RalveLia Product Version", "The RalveLia version could not be obtained.  The reason for this is " + ex.Message, true));
			}
			
			sb.Append(GetTableEnd());

			sb.Append(GetTableStart("Locale Settings"));

			// Locale
			try
			{
                // InstalledUICulture is the OS install language, while the two below are the
                // request thread's cultures, so differences between them show here.
                string OSLocale = CultureInfo.InstalledUICulture.Name + " - " + CultureInfo.InstalledUICulture.EnglishName;
                string CLocale = CultureInfo.CurrentCulture.Name + " - " + CultureInfo.CurrentCulture.EnglishName;
                string UILocale = CultureInfo.CurrentUICulture.Name + " - " + CultureInfo.CurrentUICulture.EnglishName;
                
				sb.Append(GetRow("OK", "OS Locale - " + OSLocale, "", false));
				sb.Append(GetRow("OK", "Current Locale - " + CLocale, "", false));
				sb.Append(GetRow("OK", "CurrentUI Locale - " + UILocale, "", false));
				// Today's date and time are rendered with the current culture's short patterns so
				// the admin can see the actual formats in use.
				sb.Append(GetRow("OK", "Date Format - " + DateTime.Now.ToShortDateString(), "", false));
				sb.Append(GetRow("OK", "Time Format - " + DateTime.Now.ToShortTimeString(), "", false));
			}
			catch (Exception ex)
			{
                sb.Append(GetRow("Failed", "Locale Settings", "The locale settings could not be obtained.  The reason for this is " + ex.Message, true));
			}

			sb.Append(GetTableEnd());

			sb.Append(GetTableStart("Folder Permissions"));

			// NT Username
			try
			{
				WindowsPrincipal prin = new WindowsPrincipal(WindowsIdentity.GetCurrent());
				// Keeps only the part after the last backslash or slash, so "DOMAIN\svc" is shown
				// as "svc"; a name with no separator is shown whole.
				string[] usrName = prin.Identity.Name.Split('\\','/');
				sb.Append(GetRow("OK", "NT Username - " + usrName[usrName.Length-1], "", false));
			}
			catch (Exception ex)
			{
                sb.Append(GetRow("Failed", "NT Username", "The NT Username could not be obtained automatically.  The reason for this is " + ex.Message, true));
			}

			// READ
			StreamReader objReader;
			try
			{
                // Reading a file that is expected in the folder tests read access; if it is
                // missing, the check reports READ failure too.
                strlPath = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Temp", "AboutThisFolder.txt");
				objReader = new StreamReader(strlPath);
				objReader.Close();
				bRead = true;
			}
			catch (Exception)
			{
				bRead = false;
			}

			// WRITE
			StreamWriter objWriter;
			try
			{
                strlPath = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Temp", "TestFile-DeleteMe.txt");
				// append false truncates or creates the file, so leftovers from an earlier run do
				// not cause a failure.
				objWriter = new StreamWriter(strlPath, false);
				objWriter.WriteLine("This is a test file.  Feel free to delete it.");
				objWriter.Close();
				bWrite = true;

				// DELETE - Only check if we can write.  the others will automatically cause failures so no reason to check.
				try
				{
                    strlPath = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Temp", "TestFile-DeleteMe.txt");
					// Deletes the file just written, so a successful run leaves the folder
					// unchanged.
					System.IO.File.Delete(strlPath);
					bDelete = true;
				}
				catch (Exception)
				{
					bDelete = false;
				}
			}
			catch (Exception)
			{
				// A failed write also marks delete as failed, so the message lists both.
				bWrite = false;
				bDelete = false;
			}

			if (bRead && bWrite && bDelete)
			{
                sb.Append(GetRow("OK", "/app_data/temp/ Folder Permissions Test", "", false));
			}
			else
			{
				// Messages accumulate; for example read ok and write failed yields "Cannot WRITE
				// to the directory.  Cannot DELETE from the directory.  Please modify the
				// permissions using NTFS."
				string strError = "";
				if (!bRead) strError += "Cannot READ from the directory.  ";
				if (!bWrite) strError += "Cannot WRITE to the directory.  ";
				if (!bDelete) strError +="Cannot DELETE from the directory.  ";
				strError += "Please modify the permissions using NTFS.";
                sb.Append(GetRow("Failed", "/app_data/temp/ Folder Permissions Test", strError, true));
			}

            // Verify permission to the windows folder
            string strWindowsTempPath = "";
            try
            {
                // The parent of the system directory, e.g. C:\Windows\System32 gives C:\Windows,
                // and Temp is appended to it.
                string strWindowsDirectory = Path.GetDirectoryName(Environment.SystemDirectory);
                strWindowsTempPath = Path.Combine(strWindowsDirectory, "Temp");
                // Format "n" gives 32 hex digits without hyphens, so each run writes a distinct
                // file name and never collides with an existing one.
                string strTempFilePath = Path.Combine(strWindowsTempPath, Guid.NewGuid().ToString("n") + ".txt");
                System.IO.File.WriteAllText(strTempFilePath, "test");
                sb.Append(GetRow("OK", "Windows Temp Folder Permissions Test", "", false));
            }
            catch (Exception ex)
            {
                string strTestName = string.Format("Windows Temp Folder [{0}] Writable", strWindowsTempPath);
                sb.Append(GetRow("Failed", strTestName, ex.Message, true));
            }

            // /app_data/config/
			// READ
			try
			{
                // Same read, write and delete sequence as the temp folder, applied to the config
                // folder with the same shared flags.
                strlPath = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Config", "AboutThisFolder.txt");
				objReader = new StreamReader(strlPath);
				objReader.Close();
				bRead = true;
			}
			catch (Exception)
			{
				bRead = false;
			}

			// WRITE
			try
			{
                strlPath = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Config", "TestFile-DeleteMe.txt");
				objWriter = new StreamWriter(strlPath, false);
				objWriter.WriteLine("This is a test file.  Feel free to delete it.");
				objWriter.Close();
				bWrite = true;

				// DELETE - Only check if we can write.  the others will automatically cause failures so no reason to check.
				try
				{
                    strlPath = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Config", "TestFile-DeleteMe.txt");
					System.IO.File.Delete(strlPath);
					bDelete = true;
				}
				catch (Exception)
				{
					bDelete = false;
				}
			}
			catch (Exception)
			{
				bWrite = false;
				bDelete = false;
			}

			if (bRead && bWrite && bDelete)
			{
                sb.Append(GetRow("OK", "/app_data/config/ Folder Permissions Test", "", false));
			}
			else
			{
				string strError = "";
                if (!bRead) strError += "Cannot READ from the directory.  ";
                if (!bWrite) strError += "Cannot WRITE to the directory.  ";
				if (!bDelete) strError +="Cannot DELETE from the directory.  ";
				strError += "Please modify the permissions using NTFS.";
                sb.Append(GetRow("Failed", "/app_data/config/ Folder Permissions Test", strError, true));
			}


            // /app_data/config/sites/
            // READ
            try
            {
                // Same sequence for the config sites subfolder; its result row is independent of
                // the parent config folder's result.
                strlPath = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Config", "Sites", "AboutThisFolder.txt");
                objReader = new StreamReader(strlPath);
                objReader.Close();
                bRead = true;
            }
            catch (Exception)
            {
                bRead = false;
            }

            // WRITE
            try
            {
                strlPath = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Config", "Sites", "TestFile-DeleteMe.txt");
                objWriter = new StreamWriter(strlPath, false);
                objWriter.WriteLine("This is a test file.  Feel free to delete it.");
                objWriter.Close();
                bWrite = true;

                // DELETE - Only check if we can write.  the others will automatically cause failures so no reason to check.
                try
                {
                    strlPath = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Config", "Sites", "TestFile-DeleteMe.txt");
                    File.Delete(strlPath);
                    bDelete = true;
                }
                catch (Exception)
                {
                    bDelete = false;
                }
            }
            catch (Exception)
            {
                bWrite = false;
                bDelete = false;
            }

            if (bRead && bWrite && bDelete)
            {
                sb.Append(GetRow("OK", "/app_data/config/sites/ Folder Permissions Test", "", false));
            }
            else
            {
                string strError = "";
                if (!bRead) strError += "Cannot READ from the directory.  ";
                if (!bWrite) strError += "Cannot WRITE to the directory.  ";
                if (!bDelete) strError += "Cannot DELETE from the directory.  ";
                strError += "Please modify the permissions using NTFS.";
                sb.Append(GetRow("Failed", "/app_data/config/sites/ Folder Permissions Test", strError, true));
            }


			// /app_data/logs/
			// READ
			try
			{
                // Same sequence for the logs folder, the last permission check before the table
                // closes.
                strlPath = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Logs", "AboutThisFolder.txt");
				objReader = new StreamReader(strlPath);
				objReader.Close();
				bRead = true;
			}
			catch (Exception)
			{
				bRead = false;
			}

			// WRITE
			try
			{
                strlPath = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Logs", "TestFile-DeleteMe.txt");
				objWriter = new StreamWriter(strlPath, false);
				objWriter.WriteLine("This is a test file.  Feel free to delete it.");
				objWriter.Close();
				bWrite = true;

				// DELETE - Only check if we can write.  the others will automatically cause failures so no reason to check.
				try
				{
                    strlPath = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Logs", "TestFile-DeleteMe.txt");
					System.IO.File.Delete(strlPath);
					bDelete = true;
				}
				catch (Exception)
				{
					bDelete = false;
				}
			}
			catch (Exception)
			{
				bWrite = false;
				bDelete = false;
			}

			if (bRead && bWrite && bDelete)
			{
                sb.Append(GetRow("OK", "/app_data/logs/ Folder Permissions Test", "", false));
			}
			else
			{
				string strError = "";
				if (!bRead) strError += "Cannot READ from the directory.  ";
                if (!bWrite) strError += "Cannot WRITE to the directory.  ";
				if (!bDelete) strError +="Cannot DELETE from the directory.  ";
				strError += "Please modify the permissions using NTFS.";
                sb.Append(GetRow("Failed", "/app_data/logs/ Folder Permissions Test", strError, true));
			}
			
			sb.Append(GetTableEnd());
			
			sb.Append(GetTableStart("Internet Connectivity"));
			// Each URL gets its own row; both https and http are tried for the same host so the
			// two protocols can be told apart.
			TestSiteConnection("https://www.evbedex.com", ref sb);
            TestSiteConnection("http://www.evbedex.com", ref sb);
            TestSiteConnection("http://www.yahoo.com", ref sb);
            TestSiteConnection("http://www.google.com", ref sb);

			// Activation page connection
			try
			{
                // The activation URL is built by the licensing library; only reaching it matters,
                // since the response is closed unread.
                WebRequest ssWeb = WebRequest.Create(License.GetActivationUrl(false, "evbedex.com"));
				WebResponse ssResp = ssWeb.GetResponse();
				ssResp.Close();
				sb.Append(GetRow("OK", "Connect to activation page", "", false));
			}
			catch (Exception)
			{
				// showNotes is false here, so unlike other failures no error text is shown.
				sb.Append(GetRow("Failed", "Connect to activation page", "", false));		
			}
			sb.Append(GetTableEnd());

			// Assigning once at the end means a partial report is never shown; all checks above
			// catch their own errors so this line is reached.
			Results.Text = sb.ToString();
			NoFrameworkPanel.Visible = false;
		}

        /// <summary>
        /// Any response counts as success; GetResponse throwing, including for HTTP error statuses,
        /// produces a Failed row with the exception message as notes.
        /// </summary>
        private void TestSiteConnection(String siteUrl, ref StringBuilder sb)
        {
            try
            {
                WebRequest ssWeb = WebRequest.Create(siteUrl);
                WebResponse ssResp = ssWeb.GetResponse();
                ssResp.Close();
                sb.Append(GetRow("OK", "Connect to " + siteUrl.Replace("http://www.", ""), "", false));
            }
            catch (Exception ex)
            {
                sb.Append(GetRow("Failed", "Connect to " + siteUrl.Replace("http://www.", ""), ex.Message, true));
            }
        }
		
        public string GetTableStart(String categoryName)
		{
			// Inserts categoryName without encoding, and the header spans the two columns that
			// GetRow emits.
			return "<table><tr><th colspan=\"2\">" + categoryName + "</th></tr>";
		}

		public string GetTableEnd()
		{
			// Ends with CRLF so consecutive tables sit on separate lines in the page source.
			return "</table>\r\n";
		}

		public string GetRow(String successOrFail, String test, String notes, bool showNotes)
		{
			StringBuilder sb = new StringBuilder();
			sb.Append("<tr>");
			// The status match ignores case and uses the invariant culture, so "FAILED" and
			// "Failed" behave the same under any locale.
			if (successOrFail.ToLower(CultureInfo.InvariantCulture) == "failed")
			{
				sb.Append("<td class=\"failed\">Failed</td>");
			}
			else if (successOrFail.ToLower(CultureInfo.InvariantCulture) == "ok")
			{
				sb.Append("<td class=\"success\">Passed</td>");
			}
			else
			{
				// Any other status, such as "Skipped", is printed as given with the success style
				// and a trailing non-breaking space.
				sb.AppendFormat("<td class=\"success\">{0}&nbsp;</td>", successOrFail);
			}
			sb.AppendFormat("<td>{0}</td></tr>", test);
			if (showNotes)
			{
				// The notes row has an empty first cell so its text lines up under the test name
				// column.
				sb.AppendFormat("<tr><td class=\"success\"></td><td>Notes: {0}</td></tr>", notes);	
			}
			return sb.ToString();
		}

		/// <summary>
		/// Returns true when the file does not exist, since nothing is opened; an existing file is
		/// opened for append and closed without writing, so its content is unchanged and only write
		/// access is tested.
		/// </summary>
		public bool CheckWrite(string filename)
		{
            try
            {
				if(File.Exists(filename))
				{
					StreamWriter w = new StreamWriter(filename, true);
					w.Close();
				}
				return true;
			}
			catch
			{
				return false;
			}
		}
    }

}
