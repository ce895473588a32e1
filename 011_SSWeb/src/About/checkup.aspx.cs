/*
 * Builds an HTML diagnostics report for the hosting server and writes it into the Results label
 * each time the page loads. CheckAll runs its checks in a fixed series of sections: versions,
 * locale, folder permissions, internet connectivity and product checks. It opens each section with
 * GetTableStart and closes it with GetTableEnd before starting the next. Each check appends one or
 * two rows built by GetRow, and many checks catch their own exceptions so that a failure becomes a
 * Failed row instead of ending the report. The assembled markup is assigned to Results once, after
 * all sections finish.
 */
using System;
using System.Globalization;
using System.Data.SqlClient;
using System.Linq;
using System.Net;
using System.Security.Principal;
using System.Text;
using System.IO;
using System.Web;
using System.Web.Profile;
using System.Web.Services;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.Util;
using EvbeDex.Web;
using SSWeb.HelperClasses.Licensing;
using RalveLia.Config;
using RalveLia.Config.ConfigFiles;
using EvbeDex.Common;
using EvbeDex.Common.Licensing;

namespace SSWeb.About
{
	public class Checkup : Page
	{
		protected HtmlForm Form1;
		/// <summary>
		/// Receives the complete report as its Text. The string holds raw HTML tables built by
		/// GetRow.
		/// </summary>
		protected Label Results;

		/// <summary>
		/// Runs on every request, including postbacks, so each visit repeats all the checks,
		/// including the file writes and the outbound network requests.
		/// </summary>
		protected void Page_Load(object sender, EventArgs e) {
			CheckAll();

		}
		private void CheckAll() {
			// The three flags record the read, write and delete results and are reused by each of
			// the four app_data folder checks. Every block assigns all three on every path, so no
			// result carries over from one folder to the next.
			bool passed;
			bool passed2;
			bool passed3;
			StringBuilder sb = new StringBuilder();

			sb.Append(GetTableStart("Version Checks"));

			try {
				string version = System.Reflection.Assembly.GetExecutingAssembly().GetName(false).Version.ToString(3);
				sb.Append(GetRow("Info", string.Format("RalveLia Version - {0}", version), "", false));
			} catch (Exception ex) {
				sb.Append(GetRow("Failed", "RalveLia Version", string.Format("The RalveLia version could not be obtained.  The reason for this is {0}", ex.Message), true));
			}

			sb.Append(GetRow("Info", string.Format("Hosting Process: {0}", System.Diagnostics.Process.GetCurrentProcess().ProcessName), "", false));
			sb.Append(GetRow("Info", string.Format("Pipeline Mode: {0}", HttpRuntime.UsingIntegratedPipeline ? "Integrated" : "Classic"), "", false));
			try {
				Version clrVersion = Environment.Version;
				// Version(4, 0) leaves build and revision undefined, and an undefined part
				// compares lower than any defined value. So runtime 4.0.30319 passes, while
				// 2.0.50727 fails.
				Version targetClrVersion = new Version(4, 0);
				if(clrVersion >= targetClrVersion) {
					sb.Append(GetRow("OK", string.Format("Microsoft.Net Framework Version: {0}", clrVersion), "", false));
				} else {
					sb.Append(GetRow("Failed", string.Format("Microsoft.Net Framework Version: {0}", clrVersion), "Incorrect version of .Net", true));
				}
			} catch (Exception ex) {
				sb.Append(GetRow("Failed", "Microsoft.Net Framework Version: Could not obtain", HttpUtility.HtmlEncode(ex.ToString()), true));
			}

			sb.Append(GetTableEnd());
			sb.Append(GetTableStart("Locale Settings"));

			try {
				sb.Append(GetRow("Info", string.Format("OS Locale - {0} - {1}", CultureInfo.InstalledUICulture.Name, CultureInfo.InstalledUICulture.EnglishName), "", false));
				sb.Append(GetRow("Info", string.Format("Current Locale - {0} - {1}", CultureInfo.CurrentCulture.Name, CultureInfo.CurrentCulture.EnglishName), "", false));
				sb.Append(GetRow("Info", string.Format("CurrentUI Locale - {0} - {1}", CultureInfo.CurrentUICulture.Name, CultureInfo.CurrentUICulture.EnglishName), "", false));
				// The d and t formats follow the current culture, so these rows show the short
				// date and time patterns the request thread will apply, for example month/day/year
				// under en-US.
				sb.Append(GetRow("Info", string.Format("Date Format - {0:d}", DateTime.Now), "", false));
				sb.Append(GetRow("Info", string.Format("Time Format - {0:t}", DateTime.Now), "", false));
			} catch (Exception ex) {
				sb.Append(GetRow("Failed", "Locale Settings", string.Format("The locale settings could not be obtained.  {0}", ex.Message), true));
			}

			sb.Append(GetTableEnd());
			sb.Append(GetTableStart("Folder Permissions"));

			try {
				string name = new WindowsPrincipal(WindowsIdentity.GetCurrent()).Identity.Name;
				//Strip the domain part
				if (name.Split(new char[] { '\\', '/' }, 2).Length == 2) {
					name = name.Split(new char[] { '\\', '/' }, 2)[1];
				}

				sb.Append(GetRow("Info", string.Format("NT Username to use for permissions: {0}", name), "", false));
			} catch (Exception ex) {
				sb.Append(GetRow("Failed", "NT Username to use for permissions", string.Format("Unable to gather username information.  {0}", ex.Message), true));
			}

			// Starts empty so the failure row can still name the folder. If building the path
			// itself throws, the brackets in the message are empty.
			string sysTemp = "";
			try {
				// Takes the parent of the system directory, so C:\Windows\System32 becomes
				// C:\Windows, then appends Temp. The GUID in n format gives a new 32-hex-digit
				// file name on each run, so no existing file is overwritten.
				sysTemp = Path.Combine(Path.GetDirectoryName(Environment.SystemDirectory), "Temp");
				File.WriteAllText(Path.Combine(sysTemp, Guid.NewGuid().ToString("n") + ".txt"), "test");
				sb.Append(GetRow("OK", "Windows Temp Folder Permissions Test", "", false));
			} catch (Exception ex) {
				string test = string.Format("Windows Temp Folder [{0}] Writable", sysTemp);
				sb.Append(GetRow("Failed", test, ex.Message, true));
			}

			try {
				// Any exception from opening this file clears the read flag, so a missing
				// AboutThisFolder.txt is reported as Cannot READ, the same as a denied read.
				StreamReader sr = new StreamReader(WebPath.PhysicalAppPath + "app_data\\temp\\AboutThisFolder.txt");
				sr.Close();
				passed = true;
			} catch {
				passed = false;
			}
			try {
				StreamWriter sw = new StreamWriter(WebPath.PhysicalAppPath + "app_data\\temp\\TestFile-DeleteMe.txt", false);
				sw.WriteLine("This is a test file.  Feel free to delete it.");
				sw.Close();
				passed2 = true;
				// Delete is tried only after the write succeeded. When the write throws, delete is
				// marked failed as well without being attempted.
				try {
					File.Delete(WebPath.PhysicalAppPath + "app_data\\temp\\TestFile-DeleteMe.txt");
					passed3 = true;
				} catch {
					passed3 = false;
				}
			} catch {
				passed2 = false;
				passed3 = false;
			}
			// All three flags must be true. For example, if only the write is denied, passed2 and
			// passed3 are both false, so the note reads Cannot WRITE, then Cannot DELETE, then the
			// NTFS advice.
			if (passed & passed2 & passed3) {
				sb.Append(GetRow("OK", "/app_data/temp/ Folder Permissions Test", "", false));
			} else {
				string reasonstring = "";
				if (!passed) reasonstring += "Cannot READ from the directory.  ";
				if (!passed2) reasonstring += "Cannot WRITE to the directory.  ";
				if (!passed3) reasonstring += "Cannot DELETE from the directory.  ";
				reasonstring += "Please modify the permissions using NTFS.";
				sb.Append(GetRow("Failed", "/app_data/temp/ Folder Permissions Test", reasonstring, true));
			}

			// Repeats the read, write and delete sequence used for app_data\temp, here for the
			// config folder. It is then repeated for config\sites and for logs.
			try {
				StreamReader sr = new StreamReader(WebPath.PhysicalAppPath + "app_data\\config\\AboutThisFolder.txt");
				sr.Close();
				passed = true;
			} catch {
				passed = false;
			}
			try {
				StreamWriter sw = new StreamWriter(WebPath.PhysicalAppPath + "app_data\\config\\TestFile-DeleteMe.txt", false);
				sw.WriteLine("This is a test file.  Feel free to delete it.");
				sw.Close();
				passed2 = true;
				try {
					File.Delete(WebPath.PhysicalAppPath + "app_data\\config\\TestFile-DeleteMe.txt");
					passed3 = true;
				} catch {
					passed3 = false;
				}
			} catch {
				passed2 = false;
				passed3 = false;
			}
			if (passed & passed2 & passed3) {
				sb.Append(GetRow("OK", "/app_data/config/ Folder Permissions Test", "", false));
			} else {
				string reasonstring = "";
				if (!passed) reasonstring += "Cannot READ from the directory.  ";
				if (!passed2) reasonstring += "Cannot WRITE to the directory.  ";
				if (!passed3) reasonstring += "Cannot DELETE from the directory.  ";
				reasonstring += "Please modify the permissions using NTFS.";
				sb.Append(GetRow("Failed", "/app_data/config/ Folder Permissions Test", reasonstring, true));
			}
			try {
				StreamReader sr = new StreamReader(WebPath.PhysicalAppPath + "app_data\\config\\sites\\AboutThisFolder.txt");
				sr.Close();
				passed = true;
			} catch {
				passed = false;
			}
			try {
				StreamWriter sw = new StreamWriter(WebPath.PhysicalAppPath + "app_data\\config\\sites\\TestFile-DeleteMe.txt", false);
				sw.WriteLine("This is a test file.  Feel free to delete it.");
				sw.Close();
				passed2 = true;
				try {
					File.Delete(WebPath.PhysicalAppPath + "app_data\\config\\sites\\TestFile-DeleteMe.txt");
					passed3 = true;
				} catch {
					passed3 = false;
				}
			} catch {
				passed2 = false;
				passed3 = false;
			}
			if (passed & passed2 & passed3) {
				sb.Append(GetRow("OK", "/app_data/config/sites/ Folder Permissions Test", "", false));
			} else {
				string reasonstring = "";
				if (!passed) reasonstring += "Cannot READ from the directory.  ";
				if (!passed2) reasonstring += "Cannot WRITE to the directory.  ";
				if (!passed3) reasonstring += "Cannot DELETE from the directory.  ";
				reasonstring += "Please modify the permissions using NTFS.";
				sb.Append(GetRow("Failed", "/app_data/config/sites/ Folder Permissions Test", reasonstring, true));
			}

			try {
				StreamReader sr = new StreamReader(WebPath.PhysicalAppPath + "app_data\\logs\\AboutThisFolder.txt");
				sr.Close();
				passed = true;
			} catch {
				passed = false;
			}
			try {
				StreamWriter sw = new StreamWriter(WebPath.PhysicalAppPath + "app_data\\logs\\TestFile-DeleteMe.txt", false);
				sw.WriteLine("This is a test file.  Feel free to delete it.");
				sw.Close();
				passed2 = true;
				try {
					File.Delete(WebPath.PhysicalAppPath + "app_data\\logs\\TestFile-DeleteMe.txt");
					passed3 = true;
				} catch {
					passed3 = false;
				}
			} catch {
				passed2 = false;
				passed3 = false;
			}
			if (passed & passed2 & passed3) {
				sb.Append(GetRow("OK", "/app_data/logs/ Folder Permissions Test", "", false));
			} else {
				string reasonstring = "";
				if (!passed) reasonstring += "Cannot READ from the directory.  ";
				if (!passed2) reasonstring += "Cannot WRITE to the directory.  ";
				if (!passed3) reasonstring += "Cannot DELETE from the directory.  ";
				reasonstring += "Please modify the permissions using NTFS.";
				sb.Append(GetRow("Failed", "/app_data/logs/ Folder Permissions Test", reasonstring, true));
			}

			sb.Append(GetTableEnd());
			sb.Append(GetTableStart("Internet Connectivity"));

			//Test to see if hostname can be resolved
			try {
				// GetHostEntry throws when the name cannot be resolved. That exception becomes a
				// Failed row carrying its message.
				System.Net.Dns.GetHostEntry("www.yahoo.com");
				sb.Append(GetRow("OK", "resolve yahoo.com", "", false));
			} catch (Exception ex) {
				sb.Append(GetRow("Failed", "resolve yahoo.com", ex.Message, true));
			}
			//Test to see if we can do http:// requests
			try {
				// GetResponse throws on connection failures and on HTTP error statuses, so only a
				// successful response produces a Passed row. The using block releases the response
				// after success.
				using(WebResponse response = WebRequest.Create("http://www.yahoo.com").GetResponse()) {
					response.Close();
				}
				sb.Append(GetRow("OK", "http to yahoo.com", "", false));
			} catch(Exception ex) {
				sb.Append(GetRow("Failed", "http to yahoo.com", ex.Message, true));
			}
			//Test to see if hostname can be resolved
			try {
				System.Net.Dns.GetHostEntry("www.google.com");
				sb.Append(GetRow("OK", "resolve google.com", "", false));
			} catch (Exception ex) {
				sb.Append(GetRow("Failed", "resolve google.com", ex.Message, true));
			}
			//Test to see if we can do http:// requests
			try {
				using(WebResponse response = WebRequest.Create("http://www.google.com").GetResponse()) {
					response.Close();
				}
				sb.Append(GetRow("OK", "http to google.com", "", false));
			} catch(Exception ex) {
				sb.Append(GetRow("Failed", "http to google.com", ex.Message, true));
			}
			sb.Append(GetTableEnd());
			
			sb.Append(GetTableStart("Product Checks"));
			// Server indexes 0 and 1 appear in the row labels as A0 and A1.
			VerifyActivationEcho(sb, 0);
			VerifyActivationEcho(sb, 1);
			CheckCryptography(sb);


            // The activation and site-limit checks have no try/catch of their own. An exception
            // here leaves Page_Load before Results is assigned.
            bool isActivated = LicensingHelper.IsLicenseActivated;
			sb.Append(GetRow(isActivated ? "OK" : "Failed", "Product Activated?", "", false));

			int maxSites = LicensingHelper.GetLicenseSiteLimit();
			int curSites = ConfigSite.GetAll().Length;
			// A count equal to the limit still passes. 5 of 5 gives an Info row, while 6 of 5
			// gives a Failed row with a note.
			if (curSites <= maxSites) {
				sb.Append(GetRow("Info", string.Format("{0} of {1} sites currently configured", curSites, maxSites), "", false));
			} else {
				sb.Append(GetRow("Failed", string.Format("{0} of {1} sites currently configured", curSites, maxSites), "There are currently more sites configured then the license allows for.  Reduce the number of sites or increase the license", true));
			}

			sb.Append(GetTableEnd());
			// Assigned once, after every section has appended its table.
			Results.Text = sb.ToString();
		}

		/// <summary>
		/// Passes the server index to ActivationApiClient.VerifyActivationEcho. On success only the
		/// label is shown; on failure the out message becomes the row's note.
		/// </summary>
		private void VerifyActivationEcho(StringBuilder sb, int server) {
			string n2;
			sb.Append(ActivationApiClient.VerifyActivationEcho(server, out n2) ? GetRow("OK", string.Format("Activation ECHO A{0}", server), "", false) : GetRow("Failed", string.Format("Activation ECHO A{0}", server), n2, true));
		}
		/// <summary>
		/// The out message from License.AreEncryptionMethodsAvailable is HTML-encoded before it
		/// becomes the note, so any markup characters in it display as text.
		/// </summary>
		private void CheckCryptography(StringBuilder sb) {
			string err;
			if (License.AreEncryptionMethodsAvailable(out err)) {
				sb.Append(GetRow("OK", "Cryptography Tests", "", false));
			} else {
				sb.Append(GetRow("Failed", "Cryptography Tests", HttpUtility.HtmlEncode(err), true));
			}
		}

		/// <summary>
		/// The header cell spans two columns so it sits over the status and test columns that
		/// GetRow emits.
		/// </summary>
		private string GetTableStart(string categoryName) {
			return string.Format("<table><tr><th colspan='2'>{0}</th></tr>", categoryName);
		}
		/// <summary>
		/// The trailing CRLF only separates the tables in the page source.
		/// </summary>
		private string GetTableEnd() {
			return "</table>\r\n";
		}
		/// <summary>
		/// Matches the status word case-insensitively through an invariant lower-case comparison,
		/// so OK, ok and Ok all render as Passed. Any other word is shown as given, with the
		/// success style and a trailing non-breaking space. The test text and notes go into the
		/// markup as given. Notes get a second row only when showNotes is true, so the empty notes
		/// passed with OK and Info rows never render.
		/// </summary>
		private string GetRow(string successOrFail, string test, string notes, bool showNotes) {
			StringBuilder sb = new StringBuilder();
			sb.Append("<tr>");
			if (successOrFail.ToLower(CultureInfo.InvariantCulture) == "failed") {
				sb.Append("<td class='failed'>Failed</td>");
			} else if (successOrFail.ToLower(CultureInfo.InvariantCulture) == "ok") {
				sb.Append("<td class='success'>Passed</td>");
			} else if (successOrFail.ToLower(CultureInfo.InvariantCulture) == "info") {
				sb.Append("<td class='info'>Info</td>");
			} else {
				sb.AppendFormat("<td class='success'>{0}&nbsp;</td>", successOrFail);
			}
			sb.AppendFormat("</td><td>{0}</td></tr>", test);
			if (showNotes) {
				sb.AppendFormat("<tr><td class='success'></td><td>Notes: {0}</td></tr>", notes);
			}

			return sb.ToString();
		}


	}
}
