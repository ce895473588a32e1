/*
 * Starts a log export for the active account's site on its server, tracks the export through a
 * ticket kept in session, and lets the user download the finished file. The export button checks
 * the date range, maps the chosen format, and stores the ticket and the chosen dates and type in
 * session. Every later postback, including those from the refresh timer, runs Page_Load. Its
 * SetVisibility call queries the export status once through CheckStatus and lays out the controls
 * for the running or idle state. When the server reports the export done, the ticket is cleared
 * and the file name is captured for that request, so the download button can stream the file to
 * the browser.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using RalveLia.Config;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.FileManagement;
using RalveLia.Config.Remoting;
using RalveLia.Config.Remoting.POCO;
using RalveLia.Config.Utility.Logging;
using EvbeDex.Common;
using EvbeDex.Common.IO.Logging;
using SSWeb.HelperClasses;
using static SSWeb.HelperClasses.Authentication;
using SSWeb.HelperClasses.Files;
using Convert = System.Convert;
using Page = System.Web.UI.Page;

namespace SSWeb.Client
{
    public class frmExportLogs : CustomPage
    {
        /// <summary>
        /// Ticket of the export in progress; an empty or missing value means nothing is running.
        /// CheckStatus clears it once the server reports completion, while LastTicket keeps the
        /// value.
        /// </summary>
        public string Ticket
        {
            get { return (string)Session["ExportTicket"]; }
            set { Session["ExportTicket"] = value; }
        }
        /// <summary>
        /// Cleared only by the stop button, so after completion CheckStatus keeps querying this
        /// ticket on every postback.
        /// </summary>
        private string LastTicket
        {
            get { return (string)Session["ExportLastTicket"]; }
            set { Session["ExportLastTicket"] = value; }
        }
        /// <summary>
        /// Defaults to midnight seven days before now when no export has stored a start date;
        /// ExportEndDate defaults to today at midnight. Both are read back only while an export
        /// runs.
        /// </summary>
        private DateTime ExportStartDate
        {
            get
            {
                var dt = Session["ExportStartDate"];
                if (null == dt)
                {
                    var tmp = DateTime.Now;
                    tmp = tmp.AddDays(-7);
                    return tmp.Date;
                }
                return (DateTime)dt;
            }
            set { Session["ExportStartDate"] = value; }
        }
        private DateTime ExportEndDate
        {
            get
            {
                var dt = Session["ExportEndDate"];
                if (null == dt)
                    return DateTime.Now.Date;
                return (DateTime)dt;
            }
            set { Session["ExportEndDate"] = value; }
        }
        /// <summary>
        /// Holds the list value, such as "IIS", not the friendly text; a missing session entry
        /// reads as an empty string.
        /// </summary>
        private string ExportLogType
        {
            get
            {
                var s = Session["ExportLogType"];
                if (null == s)
                    return "";
                return (string)s ?? "";
            }
            set { Session["ExportLogType"] = value; }
        }
        private bool IsRunning
        {
            get { return Ticket.HasValue(); }
        }

        /// <summary>
        /// These two flags live for one request only, since a page instance serves one request;
        /// reading IsCompleted triggers the status query if it has not happened yet.
        /// </summary>
        private bool _isCompleted;
        private bool _statusChecked;
        private bool IsCompleted
        {
            get
            {
                if (!_statusChecked)
                    CheckStatus();
                return _isCompleted;
            }
        }

        /// <summary>
        /// Set only by CheckStatus when the export is done. The download click handler runs after
        /// Page_Load, whose SetVisibility has already called CheckStatus, so the name is filled in
        /// by then on the same request.
        /// </summary>
        private string _fileNameToDownload;

        #region Event Handling
        #region Control Events
        /// <summary>
        /// Control references bound from the page markup by matching IDs.
        /// </summary>
        protected EvbeDex.Web.WebControls.MenuBar menuItems;
        protected EvbeDex.Web.WebControls.MenuItem btnExport;
        protected EvbeDex.Web.WebControls.MenuItem btnStopExport;
        protected UpdatePanel pnlUpdate;
        protected EvbeDex.Web.WebControls.DateSetting startDateRange;
        protected EvbeDex.Web.WebControls.DateSetting endDateRange;
        protected EvbeDex.HyperControls.TextSetting txtStartDate;
        protected EvbeDex.HyperControls.TextSetting txtEndDate;
        protected EvbeDex.HyperControls.DropDownSetting lstLogType;
        protected EvbeDex.HyperControls.TextSetting lblLogType;
        protected EvbeDex.HyperControls.TextSetting lblStatus;
        protected EvbeDex.HyperControls.ExtensibleSetting ESdownloadPanel;
        protected Button BtnDownloadExport;
        protected Label lblDownloadFileName;
        protected Timer tmrRefreshPage;

        /// <summary>
        /// Handlers are attached before base.OnInit, so they are in place when postback events are
        /// raised later in the page life cycle.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            BtnDownloadExport.Click += BtnDownloadExport_Click;
            btnStopExport.Click += btnStopExport_Click;
            btnExport.Click += btnExport_Click;
            Load += Page_Load;
            base.OnInit(e);
        }
        #endregion
        protected void Page_Load(object sender, EventArgs e)
        {
            Title = Strings.MENU.ExportLogs;
            BtnDownloadExport.Text = Strings.Client.frmExportLogs.DownloadLink;
            AllPostbackInitialization();
            // First visits fill the list and values before laying out the controls; postbacks only
            // lay them out again, which also polls the export status.
            if (!IsPostBack)
                InitializeControls();
            else
                SetVisibility();
        }
        private void SetVisibility()
        {
            // Starts with everything hidden and no success text, then each branch turns on what
            // its state needs.
            HideStatusControls();
            ResultSuccess = "";

            // Must run before IsRunning is read, because a completed export clears Ticket inside
            // CheckStatus; the page then shows the idle layout with the download panel.
            CheckStatus();
            // While running, the editable pickers and list are swapped for read-only text and
            // labels, and only the stop button is offered.
            if (IsRunning)
            {
                ResultSuccess = Strings.Client.frmExportLogs.ProgressExporting;
                btnExport.Visible = false;
                btnStopExport.Visible = true;
                startDateRange.Visible = endDateRange.Visible = false;
                txtStartDate.Visible = txtEndDate.Visible = true;
                txtStartDate.Text = startDateRange.Date.Value.ToShortDateString();
                txtEndDate.Text = endDateRange.Date.Value.ToShortDateString();
                lstLogType.Visible = false;
                lblLogType.Visible = true;
                lblStatus.Visible = true;
                ESdownloadPanel.Visible = false;
                btnExport.Visible = false;
            }
            else
            {
                btnExport.Visible = true;
                btnStopExport.Visible = false;
                startDateRange.Visible = endDateRange.Visible = true;
                txtStartDate.Visible = txtEndDate.Visible = false;
                lstLogType.Visible = true;
                lblLogType.Visible = false;
                lblStatus.Visible = false;

                // True only when the server reported Done with a status that does not start with
                // "error:".
                if (IsCompleted)
                {
                    ResultSuccess = Strings.Client.frmExportLogs.ProgressCompleted;
                    ESdownloadPanel.Visible = true;
                }
                else
                    ESdownloadPanel.Visible = false;

                btnExport.Visible = true;
            }
        }
        /// <summary>
        /// Runs on every request and turns the timer off whenever no ticket is stored, so polling
        /// stops on the request after the one in which CheckStatus cleared the ticket.
        /// </summary>
        private void AllPostbackInitialization()
        {
            if (!IsRunning)
                tmrRefreshPage.Enabled = false;
        }
        private void InitializeControls()
        {
            // The list must be filled first, because SetValues selects the site's configured
            // format among its items.
            FillLists();
            // SetValues fills the date pickers that SetVisibility reads while an export runs.
            SetValues();
            SetVisibility();
        }
	    #region Visibility
        private void HideStatusControls()
        {
            btnExport.Visible = false;
            btnStopExport.Visible = false;
            lblStatus.Visible = false;
            ESdownloadPanel.Visible = false;
        }
	    #endregion
        #region Fill Controls
        /// <summary>
        /// Item values are what btnExport_Click maps to an export format and what SetValues matches
        /// against the site's configured format; the visible text comes from localized strings.
        /// </summary>
        private void FillLists()
        {
            lstLogType.Items.Clear();
            lstLogType.Items.Add(new ListItem(GlobalStrings.LogType_Friendly_W3Cex, "W3Cex"));
            lstLogType.Items.Add(new ListItem(GlobalStrings.LogType_Friendly_IIS, "IIS"));
            lstLogType.Items.Add(new ListItem(GlobalStrings.LogType_Friendly_NCSA, "NCSA"));
            lstLogType.Items.Add(new ListItem(GlobalStrings.LogType_Friendly_ApacheCLF, "ApacheCLF"));
            lstLogType.Items.Add(new ListItem(GlobalStrings.LogType_Friendly_ApacheNCSAEx, "ApacheNCSAEx"));
            lstLogType.Items.Add(new ListItem(GlobalStrings.LogType_Friendly_IPlanetCLF, "IPlanetCLF"));
            lstLogType.Items.Add(new ListItem(GlobalStrings.LogType_Friendly_CLF, "CLF"));
        }
	    #endregion
        #region Set Values
        private void SetValues()
        {
            try
            {
                // Preselects the site's configured log format; a value not in the list leaves the
                // default selection, and any failure is only logged so the page still loads.
                var cfgsite = ConfigSite.GetOne(Convert.ToInt32(ActiveAccount.SiteID));
                var sts = cfgsite.GetSiteSettings();
                var item = lstLogType.Items.FindByValue(sts.LogFileFormat);
                if (null != item)
                    item.Selected = true;
            }
            catch (Exception ex)
            {
                Log.SSWeb.AddException(ex);
            }
            // Dates and type are restored from session only while an export runs, so reopening the
            // page mid-export shows its parameters. SetVisibility, which runs after this, rewrites
            // the two date texts from the pickers as short dates.
            if (!IsRunning)
                return;

            startDateRange.Date = ExportStartDate;
            endDateRange.Date = ExportEndDate;
            txtStartDate.Text = ExportStartDate.ToShortDateAndTimeString();
            txtEndDate.Text = ExportEndDate.ToShortDateAndTimeString();
            lblLogType.Text = ExportLogType;
        }
        #endregion
        #region Control Events
        private void btnExport_Click(object sender, EventArgs e)
        {
            Log.SSWeb.Add("EXPORT LOGS: btnExport_Click");

            // A missing date, or a start after the end, rejects the request; equal dates pass.
            ResultFailure = "";
            if (null == startDateRange.Date || null == endDateRange.Date)
                ResultFailure = Strings.Client.frmExportLogs.ErrorDatesInvalid;
            else if (startDateRange.Date > endDateRange.Date)
                ResultFailure = Strings.Client.frmExportLogs.ErrorDatesInvalid;
            else
            {
                try
                {
                    var cfgsite = ConfigSite.GetOne(Convert.ToInt32(ActiveAccount.SiteID));
                    // The server is checked by its ID before any remote call; if it is offline the
                    // handler stops with a message.
                    if (!ServiceCheck.IsServerActive(cfgsite.GetServer().ID))
                    {
                        ResultFailure = GlobalStrings.ServerNotOnline;
                        return;
                    }

                    // Mapping: "IIS" gives IIS, the five CLF and NCSA variants give
                    // CommonLogCombined, and "W3Cex" or any other value keeps AccelerateLog.
                    var fmt = LogFileExportFormat.AccelerateLog;
                    if (lstLogType.SelectedValue.EqualsInvariant("iis"))
                        fmt = LogFileExportFormat.IIS;
                    else if (lstLogType.SelectedValue.EqualsInvariant("ncsa") ||
                             lstLogType.SelectedValue.EqualsInvariant("apachencsaex") ||
                             lstLogType.SelectedValue.EqualsInvariant("apacheclf") ||
                             lstLogType.SelectedValue.EqualsInvariant("iplanetclf") ||
                             lstLogType.SelectedValue.EqualsInvariant("clf"))
                        fmt = LogFileExportFormat.CommonLogCombined;

                    // The ticket returned by the server goes straight into session, which makes
                    // IsRunning true from here on.
                    var ops = QueryHelperFunctions.GetServerOperationsObject(cfgsite.GetServer().IP);
                    using (new RemotingTracker("btnExport_Click"))
                        Ticket = ops.StartExportingLogs(cfgsite.ID, startDateRange.Date.Value, endDateRange.Date.Value, fmt);

                    // These session copies feed SetValues on later first-visit loads while the
                    // export runs.
                    LastTicket = Ticket;
                    ExportStartDate = startDateRange.Date.Value;
                    ExportEndDate = endDateRange.Date.Value;
                    ExportLogType = lstLogType.SelectedValue;
                    lblLogType.Text = lstLogType.SelectedValue;
                    ResultSuccess = Strings.Client.frmExportLogs.ProgressExporting;
                    lblStatus.Text = Strings.Client.frmExportLogs.StartingExport;
                    // CheckStatus already ran during Page_Load and is not repeated, so this call
                    // only switches the controls to the running layout now that Ticket is set. The
                    // timer then keeps polling through postbacks.
                    SetVisibility();
                    tmrRefreshPage.Enabled = true;
                }
                catch (Exception ex)
                {
                    Log.SSWeb.AddException(ex);
                    ResultFailure = Strings.Client.frmExportLogs.ErrorUnknown;
                }
            }
        }
        private void btnStopExport_Click(object sender, EventArgs e)
        {
            Log.SSWeb.Add("EXPORT LOGS: btnStopExport_Click");

            var cfgsite = ConfigSite.GetOne(Convert.ToInt32(ActiveAccount.SiteID));
            try
            {
                // The abort is sent only when the server answers as active; failures are only
                // logged, and the local state is reset in either case.
                if (ServiceCheck.IsServerActive(cfgsite.GetServer().IP))
                {
                    var ops = QueryHelperFunctions.GetServerOperationsObject(cfgsite.GetServer().IP);
                    using (new RemotingTracker("btnStopExport_Click"))
                        ops.AbortLogExport(Ticket);
                }
            }
            catch (Exception ex)
            {
                Log.SSWeb.AddException(ex);
            }
            ResultFailure = "";
            // With both tickets cleared, later status checks send an empty ticket.
            Ticket = "";
            LastTicket = "";
            // Uses the status already fetched during Page_Load, now with Ticket empty, so the idle
            // layout is shown.
            SetVisibility();
            tmrRefreshPage.Enabled = false;
        }
        private void BtnDownloadExport_Click(object sender, EventArgs e)
        {
            try
            {
                Log.SSWeb.Add("EXPORT LOGS: BtnDownloadExport_Click: Download button clicked");
                var server = CurrentSite.GetServer();
                var opsObject = QueryHelperFunctions.GetServerOperationsObject(server.IP);
                Log.SSWeb.Add($"EXPORT LOGS: BtnDownloadExport_Click: Server IP = {server.IP}");
                // The name comes from the status check earlier in this request; the returned
                // sender supplies the file name and size used for the response.
                var fileSender = opsObject.GetExportedLogsForSite(_fileNameToDownload);
                var browserDownload = new BrowserDownload(Context);
                Log.SSWeb.Add($"EXPORT LOGS: BtnDownloadExport_Click: User Agent = {Request.UserAgent}");
                Log.SSWeb.Add($"EXPORT LOGS: BtnDownloadExport_Click: Sending file: {fileSender.FileName} ({fileSender.TotalSize} bytes)");
                // The file is read from the server through a stream sized by TotalSize; for user
                // agents containing "msie" the file name is URL-encoded.
                using (var remote = new RemoteStream(fileSender, fileSender.TotalSize, 65536))
                    browserDownload.DownloadFile(remote, Request.UserAgent.ContainsInvariant("msie") ? HttpUtility.UrlEncode(fileSender.FileName) : fileSender.FileName, fileSender.TotalSize);
                // Stops the normal page render after the file body, so no HTML is appended to the
                // download: the render goes to the buffer again, which SuppressContent empties
                // (unbuffered, Mono sends each write of it).
                Context.Response.BufferOutput = true;
                Context.Response.SuppressContent = true;
                Context.ApplicationInstance.CompleteRequest();
                Log.SSWeb.Add("EXPORT LOGS: BtnDownloadExport_Click: Done sending file");
            }
            catch (Exception ex)
            {
                Log.SSWeb.AddException(ex);
            }
            finally
            {
                // The log is flushed even when sending fails or the request is ended early.
                Log.SSWeb.Flush();
            }
        }
        #endregion
        #endregion

        /// <summary>
        /// Queries the server at most once per request; whatever happens, the finally block marks
        /// the status as checked.
        /// </summary>
        private void CheckStatus()
        {
            if (_statusChecked)
                return;
            try
            {
                _isCompleted = false;
                var cfgsite = ConfigSite.GetOne(Convert.ToInt32(ActiveAccount.SiteID));
                // Falls back to LastTicket after completion, and to an empty string when neither
                // ticket is set.
                string ticket = Ticket;
                if (!ticket.HasValue())
                    ticket = LastTicket;
                if (!ticket.HasValue())
                    ticket = "";
                // An offline server only sets the message; the status query is still attempted.
                if (!ServiceCheck.IsServerActive(cfgsite.GetServer().ID))
                    ResultFailure = GlobalStrings.ServerNotOnline;

                var ops = QueryHelperFunctions.GetServerOperationsObject(cfgsite.GetServer().IP);
                ExportActivityStatus status;
                using (new RemotingTracker("CheckStatus"))
                    status = ops.GetExportStatus(ticket);
                lblStatus.Text = status.Status;
                if (status.Done)
                {
                    _isCompleted = true;
                    // Clearing Ticket here makes IsRunning false for the caller, and the timer is
                    // switched off on the next request.
                    Ticket = "";
                    _fileNameToDownload = status.File ?? "";
                    lblDownloadFileName.Text = _fileNameToDownload;
                    Log.SSWeb.Add($"EXPORT LOGS: CheckStatus: Export Ready: {_fileNameToDownload}");

                    var tmpStatus = status.Status;
                    // Example: the status "  Error: Ticket not found" trims and lowercases to
                    // "error: ticket not found", so nothing is offered for download and no message
                    // is shown; "Error: disk full" instead puts the original text into both the
                    // failure message and the status label.
                    var statusCheck = tmpStatus.Trim().ToLowerInvariant();
                    if (statusCheck.StartsWith("error:"))
                    {
                        // A failed export (or a ticket the server no longer knows) offers no
                        // download; the failure is shown.
                        _isCompleted = false;
                        if (statusCheck.IndexOf("ticket not found", StringComparison.OrdinalIgnoreCase) < 0)
                            ResultFailure = lblStatus.Text = tmpStatus;
                    }
                    else
                    {
                        ESdownloadPanel.Visible = true;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.SSWeb.AddException(ex);
                ResultFailure = Strings.Client.frmExportLogs.ErrorUnknown;
            }
            finally
            {
                _statusChecked = true;
            }
        }
    }
}
