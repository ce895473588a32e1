/*
 * Builds a diagnostic page that runs a fixed series of environment checks and reports each as a
 * pass, fail or skip row in HTML tables. CheckAll runs at page load and groups its results into
 * four sections: runtime and component versions, locale, folder permissions, and network and
 * activation-service reachability. Each check catches its own exceptions and turns them into a
 * failed row, so one failing check does not stop the ones after it. All markup goes into a single
 * StringBuilder through the GetTableStart, GetRow and GetTableEnd helpers, and it is assigned to
 * the Results label only once, at the end.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.IO;
using System.Security;
using System.Security.Principal;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.Win32;
using System.Reflection;
using System.Globalization;
using EvbeDex.Web;
using System.Net;
using SSWeb.com.evbedex.activation;

namespace SSWeb.About
{
	public class CheckUp : System.Web.UI.Page
	{
		/// <summary>
		/// Label that receives the whole report as raw HTML. It is bound to the control of the same
		/// ID in the page markup.
		/// </summary>
		protected System.Web.UI.WebControls.Label Results;

		private void Page_Load(object sender, System.EventArgs e)
		{
			CheckAll();
		}

		/// <summary>
		/// Sections must be wrapped in GetTableStart/GetTableEnd pairs because GetRow emits bare
		/// table rows that only render correctly inside the nested table those helpers open and
		/// close.
		/// </summary>
		public void CheckAll()
		{
            // These flags are reassigned for every folder tested below. Each path through each
            // folder block assigns all of them before they are read.
            string filename;
			bool read;
			bool write;
			bool delete;
            bool createDir;
            			
			StringBuilder sb = new StringBuilder();

			#region Version Checks
			sb.Append(GetTableStart("Version Checks"));

			// This row is written unconditionally as OK. It only confirms that the page itself
			// executed under the runtime.
			sb.Append(GetRow("OK", "Microsoft .Net Framework Mapping Test", "", false));

            string strVersion;
            Version version;
            Version oneDotOne;
			try
			{
                strVersion = RuntimeEnvironment.GetSystemVersion();
                // GetSystemVersion returns a string with a leading 'v', which is stripped here
                // before parsing. For example, "v1.1.4322" becomes Version 1.1.4322. That value is
                // greater than 1.1 because an unset build component compares lower than 4322. A
                // plain "v1.1" would therefore compare equal and fail.
                version = new Version(strVersion.Substring(1));
                oneDotOne = new Version(1, 1);
                if (version > oneDotOne)
                    sb.Append(GetRow("OK", "Microsoft .Net Framework Version - " + strVersion, "", false));
                else
                    sb.Append(GetRow("Failed", "Microsoft.Net Framework Version", "This product requires Microsoft.Net 1.1 in order to run.  This site, however is mapped to version " + strVersion + ".  You need to update the Framework version before this product will run correctly.", true));
			}
			catch (Exception ex)
			{
                sb.Append(GetRow("Failed", "Microsoft.Net Framework Version", "The Microsoft.Net Framework version could not be obtained.  The reason for this is " + ex.Message, true));
			}

            RegistryKey key;
            string strDirectXVersion;
            Version dxVersion;
            try
            {
                // Opened read-only. A missing key returns null rather than throwing, so that case
                // is handled explicitly instead of by the catch below.
                key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\DirectX", false);
                if (key == null)
                    sb.Append(GetRow("Failed", "DirectX Version - Undetected", "RalveLia requires at least DirectX 8.0 in order to properly render charts.  You may update your version of DirectX by using Windows Update.", true));
                else
                {
                    // GetValue returns the supplied sentinel when the value is absent, so the
                    // comparison below detects a key that exists but has no Version entry.
                    strDirectXVersion = (string)key.GetValue("Version", "Not Installed");
                    if (strDirectXVersion == "Not Installed")
                        sb.AppendFormat("<li>DirectX UNDETECTED: <font color=red>**FAIL**</font></li>");
                    else
                    {
                        try
                        {
                            // A string that Version cannot parse throws here, and the inner catch
                            // reports it as unrecognised rather than as a detection error.
                            dxVersion = new Version(strDirectXVersion);
                            if (dxVersion >= new Version(4, 8))
                                sb.Append(GetRow("OK", string.Format("DirectX Version - {1}.{2} - v{0}", strDirectXVersion, dxVersion.Minor, dxVersion.Build), "", false));
                            else
                                sb.Append(GetRow("Failed", string.Format("DirectX Version - {1}.{2} - v{0}", strDirectXVersion, dxVersion.Minor, dxVersion.Build), "RalveLia requires at least DirectX 8.0 in order to properly render charts.  You may update your version of DirectX by using Windows Update.", true));
                        }
                        catch
                        {
                            sb.Append(GetRow("Failed", string.Format("DirectX Version - v{0}", strDirectXVersion), "The version of DirectX that you have installed was not recognized by RalveLia.  RalveLia requires at least DirectX 8.0 in order to properly render charts.  You may update your version of DirectX by using Windows Update.", true));
                        }
                    }
                    key.Close();
                }
            }
            catch (Exception ex)
            {
               // Reached when registry access itself fails, for example because permission is
               // denied. It is reported as Skipped, which GetRow prints verbatim instead of as
               // Passed or Failed.
               sb.Append(GetRow("Skipped", "DirectX Version - Not detectable", "RalveLia could not detect DirectX on your system because of an error.  The error is " + ex.Message + ".  Ensure that you have installed DirectX 8.0 or higher.  If you have, please ignore this message.", true));
            }

            string ralveLia;
            try
            {
                // ToString(3) keeps major.minor.build of the running assembly's version and drops
                // the revision.
                ralveLia = Assembly.GetExecutingAssembly().GetName(false).Version.ToString(3);
                sb.Append(GetRow("OK", "RalveLia Product Version - v" + ralveLia, "", false));
            }
            catch (Exception ex)
            {
                sb.Append(GetRow("Failed", "RalveLia Product Version", "The RalveLia version could not be obtained.  The reason for this is " + ex.Message, true));
            }

			sb.Append(GetTableEnd());
			#endregion

			#region Locale Settings
			sb.Append(GetTableStart("Locale Settings"));

            string osLocale;
            string curLocale;
            string curUILocale;
            try
            {
                // InstalledUICulture reflects the OS installation, while the next two lines show
                // the culture of the current request thread. These can differ when the site or
                // request overrides culture.
                osLocale = CultureInfo.InstalledUICulture.Name + " - " + CultureInfo.InstalledUICulture.EnglishName;
                curLocale = CultureInfo.CurrentCulture.Name + " - " + CultureInfo.CurrentCulture.EnglishName;
                curUILocale = CultureInfo.CurrentUICulture.Name + " - " + CultureInfo.CurrentUICulture.EnglishName;

                sb.Append(GetRow("OK", "OS Locale - " + osLocale, "", false));
                sb.Append(GetRow("OK", "Current Locale - " + curLocale, "", false));
                sb.Append(GetRow("OK", "CurrentUI Locale - " + curUILocale, "", false));
                // The current date and time are formatted with the current culture's short
                // patterns, so the row shows the effective format rather than a pattern string.
                sb.Append(GetRow("OK", "Date Format - " + DateTime.Now.ToShortDateString(), "", false));
                sb.Append(GetRow("OK", "Time Format - " + DateTime.Now.ToShortTimeString(), "", false));
            }
            catch (Exception ex)
            {
                sb.Append(GetRow("Failed", "Locale Settings", "The locale settings could not be obtained.  The reason for this is " + ex.Message, true));
            }

            sb.Append(GetTableEnd());
			#endregion

			#region Folder Permissions
			sb.Append(GetTableStart("Folder Permissions"));

            WindowsPrincipal principal;
            string[] usernameParts;
            try
            {
                principal = new WindowsPrincipal(WindowsIdentity.GetCurrent());
                // Only the last segment after a backslash or slash is shown. For example,
                // "MACHINE\\account" is displayed as "account".
                usernameParts = principal.Identity.Name.Split('\\', '/');
                sb.Append(GetRow("OK", "NT Username - " + usernameParts[usernameParts.Length - 1], "", false));
            }
            catch (Exception ex)
            {
                sb.Append(GetRow("Failed", "NT Username", "The NT Username could not be obtained automatically.  The reason for this is " + ex.Message, true));
            }
			
            StreamReader reader;
            StreamWriter writer;
            StreamReader readAgain;
            string failedReason;

			#region /Temp/
			try
			{
				// Read access is tested by opening a file expected to already exist in the folder.
				// If that file is absent, the read check fails even when permissions are fine.
				filename = WebPath.PhysicalAppPath + "Temp\\AboutThisFolder.txt";
				reader = new StreamReader(filename);
				reader.Close();
				read = true;
			}
			catch
			{
				read = false;
			}
		
			try
			{
				filename = WebPath.PhysicalAppPath + "Temp\\TestFile-DeleteMe.txt";
				// The false argument overwrites any existing test file, so repeated runs do not
				// accumulate content.
				writer = new StreamWriter(filename, false);
				writer.WriteLine("This is a test file.  Feel free to delete it.");
                writer.Close();
				write = true;
				// Only the Temp folder gets this fallback. A failed read of the marker file is
				// retried on the file just written, so a missing marker alone does not fail the
				// read check here.
				if(!read)
				{
					try
					{
						filename = WebPath.PhysicalAppPath + "Temp\\TestFile-DeleteMe.txt";
						readAgain = new StreamReader(filename);
						readAgain.Close();
						read = true;
					}
					catch
					{
					}
				}
                
				try
				{
					filename = WebPath.PhysicalAppPath + "Temp\\TestFile-DeleteMe.txt";
					File.Delete(filename);
					delete = true;
				}
				catch
				{
					delete = false;
				}
			}
			catch
			{
				// A write failure also marks delete as failed, because there is no test file left
				// to delete.
				write = false;
				delete = false;
			}

            // "write != false" is equivalent to "write". All three flags must be true for a pass.
            if (read && write != false && delete != false)
                sb.Append(GetRow("OK", "/Temp/ Folder Permissions Test", "", false));
            else
            {
                // Reasons are concatenated in read, write, delete order. For example, a folder
                // that can be read but not written reports both the WRITE and DELETE reasons,
                // since delete is forced false on write failure.
                failedReason = "";
                if (!read)
                    failedReason += "Cannot READ from the directory.  ";
                if (!write)
                    failedReason += "Cannot WRITE to the directory.  ";
                if (!delete)
                    failedReason += "Cannot DELETE from the directory.  ";
                failedReason += "Please modify the permissions using NTFS.";
                sb.Append(GetRow("Failed", "/Temp/ Folder Permissions Test", failedReason, true));
            }
			#endregion
			#region /Config/
            try
            {
                // Same read, write and delete sequence as the Temp folder, but without the read
                // fallback. A missing marker file in Config therefore always reports a READ
                // failure.
                filename = WebPath.PhysicalAppPath + "Config\\AboutThisFolder.txt";
                reader = new StreamReader(filename);
                reader.Close();
                read = true;
            }
            catch
            {
                read = false;
            }

            try
            {
                filename = WebPath.PhysicalAppPath + "Config\\TestFile-DeleteMe.txt";
                writer = new StreamWriter(filename, false);
                writer.WriteLine("This is a test file.  Feel free to delete it.");
                writer.Close();
                write = true;

                try
                {
                    filename = WebPath.PhysicalAppPath + "Config\\TestFile-DeleteMe.txt";
                    File.Delete(filename);
                    delete = true;
                }
                catch
                {
                    delete = false;
                }
            }
            catch
            {
                write = false;
                delete = false;
            }

            if (read && write != false && delete != false)
                sb.Append(GetRow("OK", "/Config/ Folder Permissions Test", "", false));
            else
            {
                failedReason = "";
                if (!read)
                    failedReason += "Cannot READ from the directory.  ";
                if (!write)
                    failedReason += "Cannot WRITE to the directory.  ";
                if (!delete)
                    failedReason += "Cannot DELETE from the directory.  ";
                failedReason += "Please modify the permissions using NTFS.";
                sb.Append(GetRow("Failed", "/Config/ Folder Permissions Test", failedReason, true));
            }
			#endregion
            #region /Skins/
            try
            {
                filename = WebPath.PhysicalAppPath + "Skins\\AboutThisFolder.txt";
                reader = new StreamReader(filename);
                reader.Close();
                read = true;
            }
            catch
            {
                read = false;
            }

            try
            {
                filename = WebPath.PhysicalAppPath + "Skins\\TestFile-DeleteMe.txt";
                writer = new StreamWriter(filename, false);
                writer.WriteLine("This is a test file.  Feel free to delete it.");
                writer.Close();
                write = true;

                try
                {
                    filename = WebPath.PhysicalAppPath + "Skins\\TestFile-DeleteMe.txt";
                    File.Delete(filename);
                    delete = true;
                }
                catch
                {
                    delete = false;
                }
            }
            catch
            {
                write = false;
                delete = false;
            }

            try
            {
                // Skins additionally needs the right to create subdirectories. The test directory
                // is created and then removed recursively, so any leftover contents are deleted
                // too.
                DirectoryInfo testDir = new DirectoryInfo(WebPath.PhysicalAppPath + "Skins");
                testDir.CreateSubdirectory("_TESTDIR_DELETEME");
                DirectoryInfo testDeleteDir = new DirectoryInfo(WebPath.PhysicalAppPath + "Skins\\_TESTDIR_DELETEME");
                testDeleteDir.Delete(true);
                createDir = true;
            }
            catch
            {
                createDir = false;
            }

            // Unlike the other two folders, Skins also needs createDir for a pass, and it adds a
            // fourth possible reason.
            if (read && write != false && delete != false && createDir != false)
                sb.Append(GetRow("OK", "/Skins/ Folder Permissions Test", "", false));
            else
            {
                failedReason = "";
                if (!read)
                    failedReason += "Cannot READ from the directory.  ";
                if (!write)
                    failedReason += "Cannot WRITE to the directory.  ";
                if (!delete)
                    failedReason += "Cannot DELETE from the directory.  ";
                if (!createDir)
                    failedReason += "Cannot CREATE SUBDIRECTORIES.  ";
                failedReason += "Please modify the permissions using NTFS.";
                sb.Append(GetRow("Failed", "/Skins/ Folder Permissions Test", failedReason, true));
            }
			#endregion

			sb.Append(GetTableEnd());
			#endregion

			#region Internet Connectivity
			sb.Append(GetTableStart("Internet Connectivity"));

            WebRequest connectionCheck;
            WebResponse connectionCheckResponse;
			try
			{
				// GetResponse throws on connection errors and on non-success HTTP status. Reaching
				// Close therefore means the site answered successfully, and closing releases the
				// connection.
				connectionCheck = WebRequest.Create("http://www.yahoo.com");
                connectionCheckResponse = connectionCheck.GetResponse();
                connectionCheckResponse.Close();
                sb.Append(GetRow("OK", "Connect to yahoo.com", "", false));
			}
			catch(Exception ex)
			{
				sb.Append(GetRow("Failed", "Connect to yahoo.com", ex.Message, true));
			}

            WebRequest connectionCheck2;
            WebResponse connectionCheck2Response;
			try
			{
				connectionCheck2 = WebRequest.Create("http://www.google.com");
                connectionCheck2Response = connectionCheck2.GetResponse();
                connectionCheck2Response.Close();
                sb.Append(GetRow("OK", "Connect to google.com", "", false));
			}
			catch(Exception ex)
			{
				sb.Append(GetRow("Failed", "Connect to google.com", ex.Message, true));
			}

            WebRequest connectionCheck3;
            WebResponse connectionCheck3Response;
			try
			{
                // Any exception here produces a Failed row with ShowNotes false, so no reason is
                // displayed for this check.
                connectionCheck3 = WebRequest.Create("http://www.activation-server.example/Billing/Services/Activation.asmx");
                connectionCheck3Response = connectionCheck3.GetResponse();
                connectionCheck3Response.Close();
                sb.Append(GetRow("OK", "Connect to activation page", "", false));
			}
			catch
			{
                sb.Append(GetRow("Failed", "Connect to activation page", "", false));
			}

            Activation test;
            string parameter;
			try
			{
                // Activation is the web service proxy type from the imported namespace. Echo sends
                // the string and returns the service's reply.
                test = new Activation();
                // The test string includes quotes and symbols so the check covers round-tripping
                // of special characters, not just connectivity.
                parameter = "This is a test.  This should return properly - wawawa '#$@^@";
                if (parameter == test.Echo(parameter))
				    sb.Append(GetRow("OK", "Activation parameter passing", "", false));
                else
                    sb.Append(GetRow("Failed", "Activation parameter passing", "Return value did not match", false));
			}
			catch(Exception ex)
			{
				sb.Append(GetRow("Failed", "Activation parameter passing", ex.Message, true));
			}

			sb.Append(GetTableEnd());
			#endregion
			
			// The report is assigned in a single step, so the label stays at its markup value
			// until every check has finished.
			Results.Text = sb.ToString();
		}
		#region Helper Methods
		/// <summary>
		/// Opens an outer bordered table and an inner table with a navy header row spanning two
		/// columns. The two columns match the status and description cells that GetRow writes. The
		/// category name is inserted into the markup unchanged.
		/// </summary>
		public string GetTableStart(string categoryName)
		{
			return "<table cellpadding=\"0\" cellspacing=\"0\" border=\"1\" width=\"90%\" align=\"center\" bgcolor=\"white\"><tr><td><table cellpadding=\"5\" cellspacing=\"0\" border=\"0\" width=\"100%\" bgcolor=\"white\"><tr bgcolor=\"navy\"><td colspan=\"2\" bgcolor=\"navy\"><font color=\"white\"><b>" + categoryName + "</b></font></td></tr>\r\n";
		}
		/// <summary>
		/// Closes exactly what GetTableStart opened: the inner table, then the outer cell, row and
		/// table. A line break follows it.
		/// </summary>
		public string GetTableEnd()
		{
			return "</table></td></tr></table><br>\r\n";
		}
		
		/// <summary>
		/// Compares the status case-insensitively with the invariant culture, so "FAILED" or "Ok"
		/// still map to the coloured labels. Any other status, such as "Skipped", is printed as
		/// given. When ShowNotes is true, a second row puts the notes under the description column,
		/// with an empty status cell.
		/// </summary>
		public string GetRow(string successOrFail, string Test, string Notes, bool ShowNotes)
		{
			StringBuilder sb = new StringBuilder();
			sb.Append("<tr><td width=2% nowrap>");
			if(successOrFail.ToLower(CultureInfo.InvariantCulture) == "failed")
				sb.Append("<font color=\"red\">Failed&nbsp;</font>");
			else if(successOrFail.ToLower(CultureInfo.InvariantCulture) == "ok")
				sb.Append("<font color=\"green\">Passed&nbsp;</font>");
            else
                sb.AppendFormat("{0}&nbsp;", successOrFail);
			sb.AppendFormat("</td><td>{0}</td></tr>", Test);
			if(ShowNotes)
				sb.AppendFormat("<tr><td></td><td>Notes: {0}</td></tr>", Notes);
			return sb.ToString();
		}
		/// <summary>
		/// Returns true without testing anything when the file does not exist. For an existing
		/// file, it opens the file in append mode and closes it at once, which checks write access
		/// without changing the contents. Any exception yields false.
		/// </summary>
		public bool CheckWrite(string filename)
		{
			try
			{
				if(File.Exists(filename))
				{
					StreamWriter s = new StreamWriter(filename, true);
					s.Close();
				}
				return true;
			}
			catch
			{
				return false;
			}
		}
		#endregion

		#region Web Form Designer generated code
		/// <summary>
		/// InitializeComponent runs before base.OnInit so that Page_Load is subscribed to Load
		/// before the page lifecycle reaches that event.
		/// </summary>
		override protected void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			// The base call must stay, because the page's own initialisation runs there.
			base.OnInit(e);
		}
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion
	}
}
