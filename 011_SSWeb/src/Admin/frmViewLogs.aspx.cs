/*
 * Shows and downloads log files either for the web interface, chosen by the server entry "0", or
 * for one of the configured servers. The server drop-down decides the log type list: local types
 * name files under App_Data/Logs, remote types are fixed names plus one per SEO search engine
 * found on an active server. Search filters lines by the chosen date and search string, shows them
 * in a read-only box and stores them in session; Download fetches the log without date filtering,
 * writes it to the temporary folder, zips it and sends it as an attachment. Both actions first
 * check that a chosen remote server answers.
 */
namespace SSWeb.Admin
{
    using ICSharpCode.SharpZipLib.Zip;
    using RalveLia.Config.ConfigFiles;
    using RalveLia.Config.Remoting.Interfaces;
    using RalveLia.Config.SEO;
    using EvbeDex.Common.IO.Logging;
    using SSWeb.HelperClasses;
    using static SSWeb.HelperClasses.Strings.Admin;
    using System;
    using System.IO;
    using System.Linq;
    using System.Net.Sockets;
    using System.Text;
    using System.Web;
    using System.Web.UI;

    /// <summary>
    /// Web page to display log files
    /// </summary>
    public class frmViewLogs : CustomPage
    {
        /// <summary>
        /// Cache filled by the SeoSearchEngines getter; it lives on the page instance, so it is
        /// rebuilt on each request that needs it.
        /// </summary>
        private SeoSearchEngine[] _seoSearchEngines;
        protected EvbeDex.Web.WebControls.MenuBar menuItems;
        protected EvbeDex.Web.WebControls.MenuItem btnSearch;
        protected EvbeDex.Web.WebControls.MenuItem btnDownload;
        protected UpdatePanel UpdatePanel1;
        protected EvbeDex.HyperControls.SettingsContainer tblSelect;
        protected EvbeDex.HyperControls.DropDownSetting ddlServer;
        protected EvbeDex.HyperControls.DropDownSetting ddType;
        protected EvbeDex.Web.WebControls.DateSetting DatePicker;
        protected EvbeDex.HyperControls.TextSetting txtSearchString;
        protected EvbeDex.HyperControls.SettingsContainer tblResults;
        protected EvbeDex.HyperControls.MultiLineTextSetting txtResults;

        private ConfigServer SelectedServer
        {
            // Reloads all servers on every access and matches the ID text against the drop-down
            // value; when no server matches, the result is null.
            get { return ConfigServer.GetAll().FirstOrDefault(p => p.ID.ToString() == this.ddlServer.SelectedValue); }
        }

        private string ServerIP
        {
            // A null server falls back to "localhost", which SearchRemoteLogFile then queries.
            get { return (this.SelectedServer == null) ? "localhost" : this.SelectedServer.IP; }
        }

        private int? ServerID
        {
            // Null stands for the web interface logs, which CheckServerStatus accepts without any
            // server check.
            get { return (this.SelectedServer == null) ? (int?)null : this.SelectedServer.ID; }
        }

        private SeoSearchEngine[] SeoSearchEngines
        {
            get
            {
                // A null cache is queried again on every access; a non-null result, even an empty
                // array, is returned from then on.
                if (this._seoSearchEngines != null)
                    return this._seoSearchEngines;

                foreach (ConfigServer theServer in ConfigServer.GetAll())
                {
                    // Servers are tried in order; inactive ones are skipped, exceptions are
                    // ignored, and the first non-empty list ends the loop, e.g. if the first
                    // active server throws and the second returns two engines, those two are
                    // cached.
                    try
                    {
                        if (!ServiceCheck.IsServerActive(theServer.ID))
                            continue;

                        this._seoSearchEngines = ServiceCommunication.GetSeoSearchEngines(theServer.ID);
                    }
                    catch { }

                    if (this._seoSearchEngines != null && this._seoSearchEngines.Length > 0)
                        break;
                }

                return this._seoSearchEngines;
            }
        }

        protected override void OnInit(EventArgs e)
        {
            this.btnDownload.Click += btnDownload_Click;
            this.btnSearch.Click += btnSearch_Click;
            // The log type list is rebuilt on the postback after the server selection changes
            // (Mono's lists raise SelectedIndexChanged, not TextChanged).
            this.ddlServer.DropDownList.SelectedIndexChanged += ddlServer_SelectedIndexChanged;
            this.Load += Page_Load;

            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            this.Title = GlobalStrings.ViewLogs;
            // Set on every request, not only the first, so the results box stays read-only after
            // postbacks.
            this.txtResults.TextBox.ReadOnly = true;
            if (!this.IsPostBack)
            {
                this.DatePicker.Date = DateTime.Today;
                this.FillServerList();
                // The server list starts with the "0" entry, so the initial type list is the local
                // one.
                this.FillLocalList();
            }
        }

        private void FillServerList()
        {
            // Value "0" is the marker every handler checks to read local web log files instead of
            // a remote server.
            this.ddlServer.Items.Add(GlobalStrings.WebInterfaceLogs, "0");
            foreach (ConfigServer theServer in ConfigServer.GetAll())
            {
                this.ddlServer.Items.Add(theServer.Name, theServer.ID);
            }
        }

        private void FillLocalList()
        {
            this.ddType.Items.Clear();
            // These values become file names under App_Data/Logs, e.g. "sslog" reads "sslog.log".
            this.ddType.Items.Add(GlobalStrings.General, "sslog");
            this.ddType.Items.Add(GlobalStrings.ScheduledEmailReports, "emailreports");
            this.ddType.Items.Add(GlobalStrings.Exceptions, "ssexceptions");
            this.ddType.Items.Add(GlobalStrings.ServiceCommunication, "servicecommunication");
        }

        private void FillRemoteList()
        {
            this.ddType.Items.Clear();
            this.ddType.Items.Add(GlobalStrings.SSSvc, "SSSvc");
            this.ddType.Items.Add(GlobalStrings.FTPLog, "FTPlog");
            this.ddType.Items.Add(GlobalStrings.SiteTuning, "Tuning");
            this.ddType.Items.Add(GlobalStrings.SeoProcessingLog_Main, "SeoProcessing");
            if (this.SeoSearchEngines != null)
            {
                foreach (SeoSearchEngine searchEngine in this.SeoSearchEngines)
                {
                    string searchEngineLine = string.Format(GlobalStrings.SeoProcessingLog_SearchEngine, searchEngine.name);
                    // Each engine adds "SeoProcessing_" plus its name, e.g. an engine named
                    // "Alpha" gives "SeoProcessing_Alpha", passed as the log type to the remote
                    // search.
                    string searchEngineValue = string.Format("SeoProcessing_{0}", searchEngine.name);
                    this.ddType.Items.Add(searchEngineLine, searchEngineValue);
                }
            }
        }

        private void ddlServer_SelectedIndexChanged(object sender, EventArgs e)
        {
            ScriptManager.RegisterClientScriptBlock(this, this.GetType(), "resize", "setLogViewHeight();", true);
            // Both fill methods clear the list first, so the previous type selection is discarded.
            if (this.ddlServer.SelectedValue == "0")
            {
                this.FillLocalList();
            }
            else
            {
                this.FillRemoteList();
            }
        }

        private void btnDownload_Click(object sender, EventArgs e)
        {
            // For a remote server that does not respond, CheckServerStatus has already set the
            // error, so nothing else happens.
            if (this.CheckServerStatus(ServerID))
            {
                string type = this.ddType.SelectedValue;
                byte[] data;
                string errorText;
                if (TryGetLogData(type, out data, out errorText))
                {
                    this.Context.Response.Clear();
                    this.Context.Response.ClearContent();
                    this.Context.Response.ClearHeaders();
                    this.Context.Response.ContentType = "application/octet-stream";
                    // The attachment is named after the log type, e.g. "sslog.zip", while the
                    // entry inside carries the temp file's name, e.g. "sslog.log".
                    this.Context.Response.AddHeader("content-disposition", string.Format("attachment; filename=\"{0}.zip\"", type));
                    this.Context.Response.BinaryWrite(data);
                    // The request ends here so no page markup follows the zip bytes.
                    this.Context.Response.End();
                }
                else
                {
                    // Old results are cleared so they are not shown next to the error.
                    this.txtResults.Text = "";
                    this.ResultFailure = errorText;
                }
            }
        }

        private bool TryGetLogData(string type, out byte[] data, out string errorText)
        {
            data = new byte[0];
            try
            {
                // DateTime.MinValue disables date filtering: for web logs every line is included
                // regardless of the search string, and for remote logs the service receives the
                // minimum date along with the search string.
                return this.ddlServer.SelectedValue == "0" ? this.GetWebLogFile(DateTime.MinValue, type,
                    this.txtSearchString.Text, out data, out errorText) : this.GetRemoteFile(DateTime.MinValue, type,
                        this.txtSearchString.Text, out data, out errorText);
            }
            catch (Exception ex)
            {
                // Any exception from reading, writing or zipping becomes its message in errorText.
                errorText = ex.Message;
                return false;
            }
        }

        private void btnSearch_Click(object sender, EventArgs e)
        {
            ScriptManager.RegisterClientScriptBlock(this, this.GetType(), "resize", "setLogViewHeight();", true);
            if (this.CheckServerStatus(ServerID))
            {
                // With no date picked, the search uses today.
                DateTime searchDate = this.DatePicker.Date ?? DateTime.Today;
                string logFileType = this.ddType.SelectedValue;
                string searchString = this.txtSearchString.Text;
                string textResults = this.ddlServer.SelectedValue == "0" ? this.SearchWebLogFile(logFileType, searchDate, searchString) : this.SearchRemoteLogFile(logFileType, searchDate, searchString);

                // Stored before the result is checked, so the session can also hold the
                // "filenotfound" marker or an empty string.
                this.Session["LogSearchResults"] = textResults;

                // An inactive remote server or a remote error yields an empty string, which shows
                // NoResults rather than NoFileFound.
                if (textResults == "filenotfound")
                {
                    this.txtResults.Text = "";
                    this.ResultFailure = HelperClasses.Strings.Admin.frmViewLogs.NoFileFound;
                }
                else if (string.IsNullOrEmpty(textResults))
                {
                    this.txtResults.Text = "";
                    this.ResultFailure = HelperClasses.Strings.Admin.frmViewLogs.NoResults;
                }
                else
                {
                    this.txtResults.Text = textResults;
                    this.tblResults.Visible = true;
                }
            }
        }

        private bool CheckServerStatus(int? serverId)
        {
            if (!serverId.HasValue)
                return true;

            try
            {
                var theServer = ConfigServer.GetOne(Convert.ToInt32(serverId));
                // The server counts as reachable only if it is active and its service returns
                // configuration info; an exception gives the same ServerNotOnline error.
                if (ServiceCheck.IsServerActive(serverId.Value))
                {
                    IServiceOperations svcOps = QueryHelperFunctions.GetServerOperationsObject(theServer.IP, -1);
                    using (new RemotingTracker())
                    {
                        return svcOps.GetServiceConfigurationInfo() != null;
                    }
                }
                else
                {
                    this.ResultFailure = GlobalStrings.ServerNotOnline;
                    return false;
                }
            }
            catch
            {
                this.ResultFailure = GlobalStrings.ServerNotOnline;
                return false;
            }
        }

        private bool GetWebLogFile(DateTime searchDate, string type, string searchString, out byte[] data, out string errorText)
        {
            data = new byte[0];
            errorText = "";
            // The log is read first, so a missing file is reported before anything is written to
            // the temporary folder.
            string retval = this.SearchWebLogFile(type, searchDate, searchString);
            if (retval == "filenotfound")
            {
                errorText = HelperClasses.Strings.Admin.frmViewLogs.NoFileFound;
                return false;
            }
            string tdir = Constants.PhysicalTempPathNS;
            // With DateTime.MinValue, as download always passes, there is no prefix and the file
            // is "<type>.log"; otherwise the date text with '/' and ':' replaced by '_' and a
            // trailing '_' is prefixed.
            string datesubstring = (searchDate == DateTime.MinValue) ? "" : searchDate.ToString().Replace('/', '_').Replace(':', '_') + "_";
            string tname = string.Format("{0}{1}.log", datesubstring, type);
            string tpath = Path.Combine(tdir, tname);
            // A type that would resolve outside the temporary folder, e.g. one containing "..\",
            // is reported as not found and nothing is written.
            if (!IsWithinFolder(tdir, tpath))
            {
                errorText = HelperClasses.Strings.Admin.frmViewLogs.NoFileFound;
                return false;
            }
            // StreamWriter replaces any file already at this path, so a repeated download
            // overwrites the earlier copy.
            using (var writer = new StreamWriter(tpath))
            {
                writer.Write(retval);
            }

            data = this.ZipFile(tpath);

            return true;
        }

        /// <summary>
        /// Same steps as GetWebLogFile, but the text comes from the selected server's log search.
        /// </summary>
        private bool GetRemoteFile(DateTime searchDate, string type, string searchString, out byte[] data, out string errorText)
        {
            data = new byte[0];
            errorText = "";
            string retval = this.SearchRemoteLogFile(type, searchDate, searchString);
            if (retval == "filenotfound")
            {
                errorText = HelperClasses.Strings.Admin.frmViewLogs.NoFileFound;
                return false;
            }
            string tdir = Constants.PhysicalTempPathNS;
            string datesubstring = (searchDate == DateTime.MinValue) ? "" : searchDate.ToString().Replace('/', '_').Replace(':', '_') + "_";
            string tname = string.Format("{0}{1}.log", datesubstring, type);
            string tpath = Path.Combine(tdir, tname);
            if (!IsWithinFolder(tdir, tpath))
            {
                errorText = HelperClasses.Strings.Admin.frmViewLogs.NoFileFound;
                return false;
            }
            using (var writer = new StreamWriter(tpath))
            {
                writer.Write(retval);
            }

            data = this.ZipFile(tpath);

            return true;
        }

        /// <summary>
        /// Resolves both paths and compares against the folder with one trailing separator, so a
        /// sibling such as "Logs2" does not count as inside "Logs"; case is ignored and an empty
        /// folder means the current directory.
        /// </summary>
        private static bool IsWithinFolder(string folder, string path)
        {
            string baseFull = Path.GetFullPath(string.IsNullOrEmpty(folder) ? "." : folder)
                .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string full = Path.GetFullPath(path);
            return full.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Takes the text before the first ']', splits on spaces and parses the last three pieces,
        /// minus any '[', as a date and time, e.g. "[LEVEL D T AM] text" tries "D T AM"; fewer
        /// pieces or unparseable text give DateTime.MinValue, which matches no picked date.
        /// </summary>
        private DateTime GetLogLineDate(string logLine)
        {
            DateTime result = DateTime.MinValue;
            try
            {
                string line = logLine.Trim();
                int ind = line.IndexOf(']');
                if (ind > 0)
                    line = line.Substring(0, ind);
                string[] columns = line.Split(' ');
                int totalColumns = columns.Length;
                if (totalColumns >= 3)
                {
                    if (!DateTime.TryParse(string.Format("{0} {1} {2}", columns[totalColumns - 3].Replace("[", ""), columns[totalColumns - 2], columns[totalColumns - 1]), out result))
                        result = DateTime.MinValue;
                }
            }
            catch
            {
            }

            return result;
        }

        private string SearchWebLogFile(string type, DateTime searchDate, string searchString)
        {
            string logsDir = System.IO.Path.Combine(EvbeDex.Web.WebPath.PhysicalAppPath, "App_Data", "Logs");
            string filename = string.Format("{0}.log", type);
            // Log file names are matched without regard to case, e.g. "servicecommunication" reads ServiceCommunication.log.
            string fullpath = (Directory.Exists(logsDir) ? Directory.GetFiles(logsDir).FirstOrDefault(f => Path.GetFileName(f).EqualsInvariant(filename)) : null) ?? System.IO.Path.Combine(logsDir, filename);

            StringBuilder sb = new StringBuilder();
            // Lowercased once, so every line is tested against the same form.
            string theSearchString = searchString.ToLowerInvariant();

            // A path outside the logs folder or a missing file both give the "filenotfound"
            // marker.
            if (!IsWithinFolder(logsDir, fullpath) || !File.Exists(fullpath))
                return "filenotfound";

            bool isDefaultSearchDate = (searchDate == DateTime.MinValue);

            try
            {
                using (StreamReader reader = new StreamReader(fullpath))
                {
                    string line = reader.ReadLine();
                    while (line != null)
                    {
                        bool match = false;
                        if (isDefaultSearchDate)
                        {
                            // With the default date every line is kept and the search string is
                            // not applied.
                            match = true;
                        }
                        else
                        {
                            DateTime logLineDate = GetLogLineDate(line);
                            // Otherwise a line must fall on the picked calendar day and contain
                            // the search string.
                            match = (logLineDate.Date == searchDate.Date && line.ContainsInvariant(theSearchString));
                        }

                        if (match)
                        {
                            sb.AppendLine(line);
                        }

                        line = reader.ReadLine();
                    }
                }
            }
            catch { }

            // A read error ends the loop, so the lines gathered up to that point are returned.
            return sb.ToString();
        }

        private string SearchRemoteLogFile(string type, DateTime searchDate, string searchString)
        {
            try
            {
                // Uses ServerIP, so with no selected server "localhost" is queried; an inactive
                // server or any exception gives an empty string.
                if (ServiceCheck.IsServerActive(this.ServerIP))
                {
                    IServiceOperations svcOps = QueryHelperFunctions.GetServerOperationsObject(this.ServerIP, -1);
                    using (new RemotingTracker())
                    {
                        return svcOps.ServerLogSearch(searchDate, searchString, type);    
                    }
                }
                else
                    return "";
            }
            catch
            {
                return "";
            }
        }

        private byte[] ZipFile(string path)
        {
            try
            {
                if (File.Exists(path))
                {
                    MemoryStream memoryStream = new MemoryStream();
                    using (ZipOutputStream zipOutputStream = new ZipOutputStream(memoryStream))
                    {
                        // Level 9 is the strongest compression; the archive holds a single entry
                        // named after the file.
                        zipOutputStream.SetLevel(9);
                        zipOutputStream.PutNextEntry(new ZipEntry(Path.GetFileName(path)));

                        using (BinaryReader reader = new BinaryReader(new FileStream(path, FileMode.Open)))
                        {
                            byte[] bytes;
                            do
                            {
                                // Stream into the ZIP output stream
                                bytes = reader.ReadBytes(65536);
                                // Reads 64 KiB chunks until one comes back short, e.g. 150,000
                                // bytes gives 65,536, 65,536 and 18,928; an exact multiple ends
                                // with an empty read that writes nothing.
                                zipOutputStream.Write(bytes, 0, bytes.Length);
                            } while (bytes.Length >= 65536);
                        }

                        // Finish writes the archive's closing records, so the buffer holds a
                        // complete zip before it is copied into the returned array.
                        zipOutputStream.Finish();
                        zipOutputStream.Flush();
                        memoryStream.Seek(0, SeekOrigin.Begin);

                        byte[] output = new byte[memoryStream.Length];
                        memoryStream.Read(output, 0, (int)memoryStream.Length);
                        return output;
                    }
                }
                // A missing file or any exception gives an empty array.
                return new byte[0];
            }
            catch
            {
                return new byte[0];
            }
        }
    }
}
