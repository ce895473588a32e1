/*
 * Builds a diagnostic report as HTML table markup and puts it into the results label. RenderItems
 * runs five groups of checks in a fixed order: runtime versions, locale, folder permissions,
 * outbound web access, and activation and licensing. Each group is wrapped by GetTableStart and
 * GetTableEnd, and each result is added through GetRow into one shared StringBuilder. Most checks
 * catch their own exceptions and turn them into a Failed row, so one failing check does not stop
 * the rest. An error escaping those handlers lets the outer handler end the report with a heading
 * instead of the finish time.
 */
using System;
using System.Net;
using System.Web;
using System.Runtime.InteropServices;
using System.IO;
using System.Security.Principal;
using System.Diagnostics;
using System.Globalization;
using System.Text;
using EvbeDex.Common.Licensing;

using SSWeb.HelperClasses.Licensing;
using Environment = System.Environment;

namespace SSWeb
{
    public partial class frmCheckUp : System.Web.UI.Page
    {
        /// <summary>
        /// Runs on every request, postbacks included, so every check, including the outbound web
        /// requests, is repeated each time the page loads.
        /// </summary>
        protected void Page_Load(object sender, System.EventArgs e)
        {
            NoFrameworkPanel.Visible = false;
            // The report is raw HTML assigned to a Label, which renders Text without encoding, so
            // the table markup displays as tables.
            txtResults.Text = RenderItems();
        }

        /// <summary>
        /// Returns the complete report markup; the order of the appends below is the order of the
        /// sections and rows on screen.
        /// </summary>
        protected string RenderItems()
        {
            StringBuilder sb = new StringBuilder();
            
            try
            {
                #region Version Checks
                sb.Append(GetTableStart("Version Checks"));

                // RalveLia version
                try
                {
                    string strVersion = EvbeDex.Web.Controls.ProductNameAndVersion.ProductVersion.ToString(3);
                    sb.Append(GetRow("Info", "RalveLia Version: " + strVersion, "", false));
                }
                catch (Exception ex)
                {
                    sb.Append(GetRow("Failed", "RalveLia Version: Could not obtain", HttpUtility.HtmlEncode(ex.ToString()), true));
                }

                // Hosting process
                sb.Append(GetRow("Info", "Hosting Process: " + Process.GetCurrentProcess().ProcessName, "", false));

                // Pipeline Mode
                sb.Append(GetRow("Info", "Pipeline Mode: " + (HttpRuntime.UsingIntegratedPipeline ? "Integrated" : "Classic"), "", false));

                // .NET framework checkup
                try
                {
                    // GetSystemVersion returns text such as v4.0.30319; Substring(1) drops the
                    // leading v so Version can parse 4.0.30319, which compares as at least 4.0 and
                    // yields an OK row.
                    Version installedVer = new Version(RuntimeEnvironment.GetSystemVersion().Substring(1));
                    Version minVer = new Version(4, 0);

                    if (installedVer >= minVer)
                    {
                        sb.Append(GetRow("OK", "Microsoft.Net Framework Version: " + installedVer, "", false));
                    }
                    else
                    {
                        sb.Append(GetRow("Failed", "Microsoft.Net Framework Version: " + installedVer, "Incorrect version of .Net", true));
                    }
                }
                catch (Exception ex)
                {
                    // Exception text is HTML-encoded because GetRow inserts it into raw markup
                    // unchanged.
                    sb.Append(GetRow("Failed", "Microsoft.Net Framework Version: Could not obtain", HttpUtility.HtmlEncode(ex.ToString()), true));
                }

                sb.Append(GetTableEnd());
                #endregion Version Checks
                
                #region Locale Settings
                sb.Append(GetTableStart("Locale Settings"));

                // Check out the locale settings
                try
                {
                    // The installed UI culture is that of the operating system install, while
                    // current culture and current UI culture belong to the request thread, so the
                    // three rows can differ.
                    string InstalledUILocale = CultureInfo.InstalledUICulture.Name + " - " + CultureInfo.InstalledUICulture.EnglishName;
                    string CurrentLocale = CultureInfo.CurrentCulture.Name + " - " + CultureInfo.CurrentCulture.EnglishName;
                    string CurrentUILocale = CultureInfo.CurrentUICulture.Name + " - " + CultureInfo.CurrentUICulture.EnglishName;
                    sb.Append(GetRow("Info", "OS Locale - " + InstalledUILocale, "", false));
                    sb.Append(GetRow("Info", "Current Locale - " + CurrentLocale, "", false));
                    sb.Append(GetRow("Info", "CurrentUI Locale - " + CurrentUILocale, "", false));

                    // Both are formatted with the current culture, so these rows show how dates
                    // and times render for this request.
                    sb.Append(GetRow("Info", "Date Format - " + DateTime.Now.ToShortDateString(), "", false));
                    sb.Append(GetRow("Info", "Time Format - " + DateTime.Now.ToShortTimeString(), "", false));
                }
                catch (Exception ex)
                {
                    // Only the exception message, not the full exception text, is shown for locale
                    // failures.
                    sb.Append(GetRow("Failed", "Locale Settings", "The locale settings could not be obtained.  The reason for this is " + ex.Message, true));
                }

                sb.Append(GetTableEnd());
                #endregion Locale Settings
                
                #region Folder Permissions
                sb.Append(GetTableStart("Folder Permissions"));

                // Check out the username to use for permissions
                try
                {
                    // Reports the Windows identity the code runs as; the file create and delete
                    // test below succeeds or fails for this account.
                    WindowsPrincipal user = new WindowsPrincipal(WindowsIdentity.GetCurrent());
                    string strUsername = user.Identity.Name;
                    sb.Append(GetRow("Info", "NT Username to use for permissions: " + strUsername, "", false));
                }
                catch (Exception)
                {
                    sb.Append(GetRow("Failed", "NT Username to use for permissions", "Unable to gather username information", true));
                }

                // Check out the ability to create and delete files in the directory.
                string strTemp = @"C:\Windows\Temp";
                // strTemp already holds a fallback path before this try, so the catch below can
                // still name a folder if resolving the Windows folder throws.
                try
                {
                    strTemp = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "Temp");
                    // A GUID in n format (32 hex digits, no dashes) gives a fresh file name, so
                    // concurrent runs do not collide with each other or with existing files.
                    string strTempFile = Path.Combine(strTemp, Guid.NewGuid().ToString("n") + ".tmp");
                    var sw = new StreamWriter(strTempFile, false);
                    sw.WriteLine("This is a test file.  Feel free to delete it.");
                    sw.Close();
                    // The delete has its own try, so a successful write is still reported as OK
                    // when only the delete fails.
                    try
                    {
                        File.Delete(strTempFile); 
                        sb.Append(GetRow("OK", strTemp, "", false));
                    }
                    catch (Exception ex)
                    {
                        sb.Append(GetRow("OK", strTemp + @" write test", "", false));
                        sb.Append(GetRow("Failed", strTemp + @" delete test", HttpUtility.HtmlEncode(ex.ToString()), true));
                    }
                }
                catch (Exception ex)
                {
                    // Reached when the path cannot be resolved or the file cannot be created or
                    // written; the delete test was not attempted, so it is marked Skipped.
                    sb.Append(GetRow("Failed", strTemp + @" write test", HttpUtility.HtmlEncode(ex.ToString()), true));
                    sb.Append(GetRow("Skipped", strTemp + @" delete test", "", false));
                }

                sb.Append(GetTableEnd());
                #endregion Folder Permissions

                #region Internet Connectivity
                sb.Append(GetTableStart("Internet Connectivity"));

                // Each call makes a real outbound request and waits for the response, so a slow or
                // blocked network lengthens the page load. The first two probe general internet
                // access, the last two the activation service over HTTPS and HTTP.
                TestWebPageLoad(sb, "http://www.yahoo.com", "Yahoo");
                TestWebPageLoad(sb, "http://www.google.com", "Google");

                TestWebPageLoad(sb, "https://activation.vendor.example/ActivationV2.asmx", "Vendor Activation HTTPS");
                TestWebPageLoad(sb, "http://activation.vendor.example/ActivationV2.asmx", "Vendor Activation HTTP");

                sb.Append(GetTableEnd());
                #endregion Internet Connectivity

                #region Activation
                sb.Append(GetTableStart("Activation Checks"));

                // Servers 0 and 1 appear as rows A0 and A1.
                VerifyActivationEcho(sb, 0);
                VerifyActivationEcho(sb, 1);
                CheckCryptography(sb);

                try
                {
                    // Passes when the license is activated or when no key is set at all. With no
                    // key the free version is reported. With a key, MaxSites of -1 is shown as
                    // Unlimited, while e.g. 5 gives Licensed for 5 Sites.
                    if (LicensingHelper.IsLicenseActivated || string.IsNullOrEmpty(LicensingHelper.CurrentLicenseKey))
                    {
                        if (string.IsNullOrEmpty(LicensingHelper.CurrentLicenseKey))
                        {
                            // Free version
                            sb.Append(GetRow("OK", "Product Activated Test (FREE version)", "", false));
                        }
                        else
                        {
                            sb.Append(GetRow("OK", "Product Activated Test (Licensed for  "
                                                   + (LicensingHelper.ProductLicense.MaxSites == -1
                                                          ? "Unlimited"
                                                          : LicensingHelper.ProductLicense.MaxSites.ToString())
                                                   + " Sites)", "", false));
                        }
                    }
                    else
                    {
                        // No notes are shown for this failure; the site limit row is marked
                        // Skipped because it is only reported for a passing license.
                        sb.Append(GetRow("Failed", "Product Activated Test", "", false));
                        sb.Append(GetRow("Skipped", "License Site Limit", "", false));
                    }
                }
                catch (Exception ex)
                {
                    sb.Append(GetRow("Failed", "Product Activated Test", HttpUtility.HtmlEncode(ex.ToString()), true));
                    sb.Append(GetRow("Skipped", "License Site Limit", "", false));
                }

                sb.Append(GetTableEnd());
                #endregion Activation

                // Only reached when no exception escaped the sections above.
                sb.AppendFormat("<h4>Test finished: {0}</h4>", DateTime.Now);
            }
            catch (Exception ex)
            {
                // Rows already appended stay in sb, so the report shows the sections that
                // completed followed by this heading.
                sb.AppendFormat("<h4>Could not run tests - " + HttpUtility.HtmlEncode(ex.ToString()) + "</h4>");
            }

            return sb.ToString();
        }

        /// <summary>
        /// Adds one OK or Failed row for siteUrl. GetResponse throws on connection errors and on
        /// HTTP error status codes, so either counts as Failed, with the encoded exception text as
        /// notes. The response body is never read.
        /// </summary>
        private void TestWebPageLoad(StringBuilder sb, string siteUrl, string siteName)
        {
            try
            {
                using (WebResponse resp = WebRequest.Create(siteUrl).GetResponse())
                {
                    resp.Close();
                }

                sb.Append(GetRow("OK", string.Format("Web test ({0})", siteName), "", false));
            }
            catch (Exception ex)
            {
                sb.Append(GetRow("Failed", string.Format("Web test ({0})", siteName), HttpUtility.HtmlEncode(ex.ToString()), true));
            }
        }

        /// <summary>
        /// ActivationApiClient returns whether the echo succeeded and fills notes; the notes are
        /// shown only on the Failed row.
        /// </summary>
        private void VerifyActivationEcho(StringBuilder sb, int server)
        {
            string notes;

            sb.Append(ActivationApiClient.VerifyActivationEcho(server, out notes) ?
                GetRow("OK", "Activation ECHO A" + server, "", false) :
                GetRow("Failed", "Activation ECHO A" + server, notes, true));
        }

        /// <summary>
        /// Asks the licensing library whether its encryption methods work in this process; the
        /// message it returns on failure is encoded and shown as notes.
        /// </summary>
        private void CheckCryptography(StringBuilder sb)
        {
            string exceptionMessage;

            sb.Append(License.AreEncryptionMethodsAvailable(out exceptionMessage) ?
                GetRow("OK", "Cryptography Tests", "", false) :
                GetRow("Failed", "Cryptography Tests", HttpUtility.HtmlEncode(exceptionMessage), true));
        }
        
        /// <summary>
        /// Opens a two-column table whose header cell spans both columns; categoryName is inserted
        /// unencoded, so callers pass plain text.
        /// </summary>
        public string GetTableStart(string categoryName)
        {
            return "<table><tr><th colspan=\"2\">" + categoryName + "</th></tr>";

        }
        
        /// <summary>
        /// Closes the table opened by GetTableStart; the line break only affects the raw markup.
        /// </summary>
        public string GetTableEnd()
        {
            return "</table>\r\n";

        }

        
        /// <summary>
        /// Builds one table row with the status in the first cell and Test in the second.
        /// successOrFail is compared case-insensitively, so OK and ok both render Passed, and any
        /// other value, such as Skipped, is shown verbatim with the success style. When ShowNotes
        /// is true, a second row carries Notes under the test. Test and Notes go in unencoded,
        /// which is why callers encode exception text first.
        /// </summary>
        public string GetRow(string successOrFail, string Test, string Notes, bool ShowNotes)
        {
            StringBuilder rowBuilder = new StringBuilder();

            rowBuilder.Append("<tr>");

            if (successOrFail.ToLower(CultureInfo.InvariantCulture) == "failed")
            {
                rowBuilder.Append("<td class=\"failed\">Failed</td>");
            }
            else if (successOrFail.ToLower(CultureInfo.InvariantCulture) == "ok")
            {
                rowBuilder.Append("<td class=\"success\">Passed</td>");
            }
            else if (successOrFail.ToLower(CultureInfo.InvariantCulture) == "info")
            {
                rowBuilder.Append("<td class=\"info\">Info</td>");
            }
            else
            {
                rowBuilder.AppendFormat("<td class=\"success\">{0}&nbsp;</td>", successOrFail);
            }

            rowBuilder.AppendFormat("</td><td>{0}</td></tr>", Test);

            if (ShowNotes)
            {
                rowBuilder.AppendFormat("<tr><td class=\"success\"></td><td>Notes: {0}</td></tr>", Notes);
            }

            return rowBuilder.ToString();
        }


        /// <summary>
        /// Returns false only when filename exists and cannot be opened for appending; opening in
        /// append mode leaves its contents unchanged. A missing file returns true without any open.
        /// </summary>
        public bool CheckWrite(string filename)
        {
            try
            {
                if (File.Exists(filename))
                {
                    var writer = new StreamWriter(filename, true);
                    writer.Close();
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
