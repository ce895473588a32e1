/*
 * Static helpers used across the web application: joining and splitting strings, totalling
 * columns, checking input, sending problem emails with flood control, and loading a site's
 * statistics date range. The two SendErrorEmail overloads share FloodDetection_ShouldSend. Its
 * static table and lock hold back a repeat of an identical message for an hour, for as long as the
 * process runs. GetStatsDates and GetStatsDatesCached both query valid_dates for a site and write
 * the same four session keys; the cached version also keeps its result in the ASP.NET cache for
 * thirty seconds.
 */
namespace SSWeb.HelperClasses.Utility
{
    using System;
    using System.Data;
    using System.Web;
    using System.Text;
    using System.Security;
    using Abderaware.Net.Mime;

    using RalveLia.Config;
    using System.Text.RegularExpressions;
    using System.Collections;
    using System.Diagnostics;
    using EvbeDex.Common;
    using System.Linq;

    public class GEN_Functions {
        /// <summary>
        /// Guards lazy creation of floodHT and every read and write of it, since concurrent
        /// requests can call FloodDetection_ShouldSend at once.
        /// </summary>
        private static object floodHTLock = new object();
        /// <summary>
        /// Maps subject-plus-body-hash keys to the earliest time the same message may be sent
        /// again; nothing here removes entries.
        /// </summary>
        private static Hashtable floodHT;

        public GEN_Functions() {
        }

        /// <summary>
        /// Joins the items' string forms with chr between them and adds no quoting. For example,
        /// {1, "a", null} with "," gives "1,a,", because a null item adds nothing. An empty array
        /// returns an empty string.
        /// </summary>
        public static string CsvMaker(object[] arr, string chr) {
            StringBuilder rtn = new StringBuilder();
            bool first = true;
            foreach( object item in arr ) {
                if ( first ) {
                    rtn.Append(item);
                    first = false;

                } else {

                    rtn.Append(chr + item);
                }
            }
            return rtn.ToString();
        }
        /// <summary>
        /// Returns true if a site alert should be sent to the server 
        /// or false if it is a flooding site alert issue.
        /// 
        /// This checks to see if the Subject+Body of the email message was
        /// already sent. If it was then make sure to wait
        /// a minimum of 60 minutes before sending again.
        /// </summary>
        /// <param name="subject"></param>
        /// <param name="body"></param>
        /// <returns></returns>
        public static bool FloodDetection_ShouldSend(string subject, string body) {
            try {
                lock (floodHTLock) {
                    // The key is the subject followed by the body's hash code; for example,
                    // subject "Disk" with a body hashing to 123 gives "Disk123".
                    string key = subject + body.GetHashCode();
                    if (floodHT == null) {
                        floodHT = new Hashtable();
                    }
                    if (floodHT[key] == null) {
                        // First sighting: allow the send and block repeats for the next 60
                        // minutes.
                        floodHT[key] = DateTime.Now.AddMinutes(60); //1hour
                        return true;
                    } else {
                        DateTime threshold = (DateTime)floodHT[key];
                        if (threshold < DateTime.Now) {
                            // If the forbidden time has passed, allow sending
                            // again and restart the waiting period
                            floodHT[key] = DateTime.Now.AddMinutes(60); //1hour
                            return true;
                        }
                        return false;
                    }
                }
            } catch {
                // Any failure inside the check falls back to sending, so an error here never
                // suppresses an alert.
                return true;
            }
        }

        /// <summary>
        /// Sends one alert to the configured problem address, which serves as both recipient and
        /// sender. Nothing is sent when that address is empty or when an identical subject and body
        /// went out within the hour. The body is the user info, a space, then the message, and it
        /// is passed as both HtmlMessage arguments. All failures are logged or swallowed, never
        /// thrown.
        /// </summary>
        public static void SendErrorEmail(string subject, string errorMessage, string errorUserInfo) {
            try {
                ConfigSettings settings = AppConfigFile.Settings;
                string body = errorUserInfo + " " + errorMessage;

                if (settings.ProblemEmailAddress != "" && FloodDetection_ShouldSend(subject, body)) {
                    HtmlMessage message = new HtmlMessage(body, body);
                    MessageBase.LicenseKey = "YOUR-LICENSE-KEY";

                    Abderaware.Net.Smtp smtp = new Abderaware.Net.Smtp();
                    Abderaware.Net.Smtp.LicenseKey = "YOUR-LICENSE-KEY";
                    message.To = settings.ProblemEmailAddress;
                    message.Subject = subject;
                    message.From = settings.ProblemEmailAddress;
                    try {
                        // DefaultSMTPServer may be "host:port"; for example, "mailhost:2525"
                        // connects to mailhost on port 2525. Any other shape, including a bare
                        // host, connects to the whole value on port 25. A non-numeric port makes
                        // int.Parse throw, and the catch below logs it.
                        string[] smptServerInfo = settings.DefaultSMTPServer.Split(':');
                        if (smptServerInfo.Length == 2)
                            smtp.Connect(smptServerInfo[0], int.Parse(smptServerInfo[1]), 5);
                        else
                            smtp.Connect(settings.DefaultSMTPServer, 25, 5);
                        smtp.SendMessage(message, 10);
                    } catch (Exception ex) {
                        Log.Trace("Email failed to send to " + message.To + ": " + subject + ": " + ex.ToString());
                    } finally {
                        // Disconnect even if sending connection fails
                        smtp.Disconnect();
                    }
                }
            } catch {
            }
        }

        /// <summary>
        /// Differs from the three-argument overload in two ways. It is gated by SendProblemEmails
        /// rather than by the address being non-empty, and the message pairs a fixed notice asking
        /// for HTML mail with the HTML body. The flood check and SMTP handling are the same.
        /// </summary>
        public static void SendErrorEmail(string subject, string errorBody) {
            try {
                ConfigSettings settings = AppConfigFile.Settings;
                string body = errorBody;

                if (settings.SendProblemEmails && FloodDetection_ShouldSend(subject, body)) {
                    HtmlMessage message = new HtmlMessage("You must enable html emails to see the email properly", body);
                    MessageBase.LicenseKey = "YOUR-LICENSE-KEY";
                    Abderaware.Net.Smtp smtp = new Abderaware.Net.Smtp();
                    Abderaware.Net.Smtp.LicenseKey = "YOUR-LICENSE-KEY";
                    message.To = settings.ProblemEmailAddress;
                    message.Subject = subject;
                    message.From = settings.ProblemEmailAddress;
                    try {
                        string[] smptServerInfo = settings.DefaultSMTPServer.Split(':');
                        if (smptServerInfo.Length == 2)
                            smtp.Connect(smptServerInfo[0], int.Parse(smptServerInfo[1]), 5);
                        else
                            smtp.Connect(settings.DefaultSMTPServer, 25, 5);
                        smtp.SendMessage(message, 10);
                    } catch (Exception ex) {
                        Log.Trace("Email failed to send to " + message.To + ": " + subject + ": " + ex.ToString());
                    } finally {
                        // Disconnect even if sending connection fails
                        smtp.Disconnect();
                    }
                }
            } catch {
            }
        }




        /// <summary>
        /// Sums one column over every row with Convert.ToInt64, so numeric cells and numeric-string
        /// cells both work. An empty table gives 0. A DBNull cell makes Convert throw
        /// InvalidCastException, which is not caught here.
        /// </summary>
        public static long TotalColumns(DataTable dt, string colName) {
            long rtn = 0;
            foreach( DataRow turd in dt.Rows ) {
                rtn += Convert.ToInt64(turd[colName]);
            }

            return rtn;
        }
        /// <summary>
        /// Computes the same total over an explicit row array, such as the result of
        /// DataTable.Select.
        /// </summary>
        public static long TotalColumns(DataRow[] drRow, string colName) {
            long rtn = 0;
            foreach( DataRow turd in drRow ) {
                rtn += Convert.ToInt64(turd[colName]);
            }

            return rtn;
        }
        /// <summary>
        /// The pattern needs word characters, an @, and a domain with at least one dot. Because the
        /// pattern has no ^ or $ anchors, IsMatch succeeds when such a run appears anywhere in the
        /// input.
        /// </summary>
        public static bool ValidateEmail(string email) {
            Regex tempReg = new Regex(
                    "\\w+([-+.]\\w+)*@\\w+([-.]\\w+)*\\.\\w+([-.]\\w+)*",
                    RegexOptions.None);


            return tempReg.IsMatch(email);
        }
        /// <summary>
        /// This function is used for validation of report options
        /// </summary>
        /// <param name="tmpStr"></param>
        /// <param name="retError"></param>
        /// <returns></returns>
        public static bool Parse_ValidateChar(string tmpStr, ref string retError) {
            // retError is written only when a listed character is found; on success the caller's
            // value is left as it was. The set includes both quote characters and both slashes.
            if( tmpStr.IndexOfAny("~`!@#$%^&*()+={[}]:;\"'<>?/\\|".ToCharArray()) > -1 ) {
                retError = "invalid characters";
                return false;
            }
            return true;
        }
        /// <summary>
        /// This function is used for validationg of group names
        /// </summary>
        /// <param name="tmpStr"></param>
        /// <returns></returns>
        public static bool Parse_ValidateName(string tmpStr) {
            // Uses the same character set as Parse_ValidateChar minus the single quote, so names
            // containing an apostrophe pass here.
            if( tmpStr.IndexOfAny("~`!@#$%^&*()+={[}]:;\"<>?/\\|".ToCharArray()) > -1 ) {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Makes string SQL safe from ' (single quote) and
        /// " (double quote).
        /// </summary>
        /// <param name="tmpStr"></param>
        /// <returns></returns>
        public static string SqlSafe(string tmpStr) {
            if( tmpStr.IndexOf("'") > -1 ) {
                tmpStr = tmpStr.Replace("'", "''");
            } else if( tmpStr.IndexOf("\"") > -1 ) {
                tmpStr = tmpStr.Replace("\"", "''");
            }
            return tmpStr;
        }

        /// <summary>
        /// Stores the site's raw DateStart and DateStop values from valid_dates in session. If the
        /// query throws, both dates are set to 0, so callers still find the keys set for this site.
        /// The load time and site id are written in both cases.
        /// </summary>
        public static void GetStatsDates(int siteID) {
            DataTable results = null;
            string statSql = "Select * from valid_dates(" + siteID + ")";
            ConfigSite currSite = ConfigSite.GetOne(siteID);
            try {
                results = ServiceCommunication.ExecuteQuery(currSite.GetServer().IP, statSql, XmlAppSettings.QueryTimeoutSeconds * 1000).TableData;
            } catch( Exception ex ) {
                Log.Trace(ex);

                HttpContext.Current.Session["statsDatesLoaded"] = DateTime.Now;
                HttpContext.Current.Session["statsDatesSiteID"] = siteID;
                HttpContext.Current.Session["statsStartDate"] = 0;
                HttpContext.Current.Session["statsEndDate"] = 0;
            }

            if( results != null ) {
                HttpContext.Current.Session["statsDatesLoaded"] = DateTime.Now;
                HttpContext.Current.Session["statsDatesSiteID"] = siteID;
                HttpContext.Current.Session["statsStartDate"] = results.Rows[0]["DateStart"];
                HttpContext.Current.Session["statsEndDate"] = results.Rows[0]["DateStop"];
            }
        }

        /// <summary>
        /// Returned by GetStatsDatesCached. The dates stay null when the query failed or returned
        /// nothing; MinValue and MaxValue stand for stored values of 0 and long.MaxValue.
        /// </summary>
        public class SiteDateInfo {
            /// <summary>
            /// Gets or Sets the date & time when the info was last loaded from the service.
            /// </summary>
            public DateTime LastUpdated { get; set; }

            /// <summary>
            /// Gets or Sets the starting date of the statistics for the specific site.
            /// </summary>
            public DateTime? StartDate { get; set; }

            /// <summary>
            /// Gets or Sets the ending date of the statistics for the specific site.
            /// </summary>
            public DateTime? EndDate { get; set; }
        }

        /// <summary>
        /// Returns the site's statistics date range, reusing a cached copy for up to thirty
        /// seconds; a cached entry missing either date counts as a miss. Raw values are file times:
        /// 0 maps to DateTime.MinValue, long.MaxValue to DateTime.MaxValue, and anything else goes
        /// through FromFileTimeUtc. On failure, the info comes back with null dates and is not
        /// cached, so the next call queries again. Session keys are refreshed on every call, with 0
        /// written for a missing or MinValue date.
        /// </summary>
        public static SiteDateInfo GetStatsDatesCached(int siteID) {
            // Return blank data if we're not in a context.
            if (HttpContext.Current == null)
                return new SiteDateInfo();

            // Try to get statistics info from cache.
            var info = HttpContext.Current.Cache["GEN_FUNCTIONS.GetStatsDatesCached." + siteID] as SiteDateInfo;

            // If nothing usable is cached, get latest stats from service.
            if (info == null || info.StartDate == null || info.EndDate == null) {
                info = new SiteDateInfo {
                    LastUpdated = DateTime.Now
                };
                try {
                    string statSql = "Select * from valid_dates(" + siteID + ")";
                    ConfigSite currSite = ConfigSite.GetOne(siteID);
                    DataTable results = ServiceCommunication.ExecuteQuery(currSite.GetServer().IP, statSql, XmlAppSettings.QueryTimeoutSeconds * 1000).TableData;
                    if (results != null) {
                        // These casts require both columns to come back as Int64; any other type
                        // throws and is logged by the catch below.
                        long dataStart = (long)results.Rows[0]["DateStart"];
                        long dataEnd = (long)results.Rows[0]["DateStop"];
                        info.StartDate = dataStart == 0 ? DateTime.MinValue :  (dataStart == long.MaxValue ? DateTime.MaxValue : DateTime.FromFileTimeUtc(dataStart));
                        info.EndDate = dataEnd == 0 ? DateTime.MinValue : (dataEnd == long.MaxValue ? DateTime.MaxValue : DateTime.FromFileTimeUtc(dataEnd));
                        // The entry expires thirty seconds ahead with no sliding window, so even
                        // frequent callers re-read the dates every half minute.
                        HttpContext.Current.Cache.Insert("GEN_FUNCTIONS.GetStatsDatesCached." + siteID, info, null, DateTime.UtcNow.AddSeconds(30), System.Web.Caching.Cache.NoSlidingExpiration);
                    }
                } catch (Exception ex) {
                    Log.Trace(ex);
                }
            }

            HttpContext.Current.Session["statsDatesLoaded"] = info.LastUpdated;
            HttpContext.Current.Session["statsDatesSiteID"] = siteID;
            HttpContext.Current.Session["statsStartDate"] = info.StartDate.HasValue && info.StartDate.Value != DateTime.MinValue ? info.StartDate.Value.ToFileTimeUtc() : 0;
            HttpContext.Current.Session["statsEndDate"] = info.EndDate.HasValue && info.EndDate.Value != DateTime.MinValue ? info.EndDate.Value.ToFileTimeUtc() : 0;
            return info;
        }

        public static string SplitString(string s, int len, bool encode) {
            try {

                if (encode) {
                    s = s.Replace("/", "<wbr /><span class='slash'>/</span>")
                         .Replace("<wbr /><span class='slash'>/</span><wbr /><span class='slash'>/</span>", "//<wbr />")
                         .Replace("+", "<wbr />+")
                         .Replace("_", "<wbr />_").Trim();
                }

                // Drops one leading "&nbsp;" (matched without regard to case) only when text
                // follows it, so a bare "&nbsp;" is kept.
                if (s.ToLower().StartsWith("&nbsp;") && s.Length > 6)
                    s = s.Substring(6);

                return s;
            } catch {
                return s;
            }
        }

        /// <summary>
        /// Returns the largest entry in the comma-separated RowOptionsList; for example, "10,50,25"
        /// gives 50. int.Parse accepts whitespace around each number, but an empty or non-numeric
        /// entry throws FormatException to the caller.
        /// </summary>
        public static int GetMaxRowOption() {
            ConfigSettings settings = AppConfigFile.Settings;
            string[] strMaxRows = settings.RowOptionsList.Split(',');

            int maxRows = 0;
            bool setFirst = true;
            foreach (string s in strMaxRows) {
                if (setFirst) {
                    maxRows = int.Parse(s);
                    setFirst = false;
                } else if (int.Parse(s) > maxRows) {
                    maxRows = int.Parse(s);
                }
            }

            return maxRows;
        }
    }
}
