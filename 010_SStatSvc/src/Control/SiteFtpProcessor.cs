/*
 * Drives one FTP session for a site as a chain of event callbacks. The chain runs connect, login,
 * optional directory change, listing, then sequential downloads of files that match the site's log
 * wildcard and are new or changed. The caller starts it with ProcessSite and polls IsFinished,
 * CheckTimeOut and Close; the session's events advance the state. FtpHistory records each file's
 * last size and date, so unchanged files are skipped and each download is saved at once.
 * Data-connection failures are retried on the same session once, then by reconnecting, and the run
 * gives up after five attempts on one file. In test mode it only confirms that a matching file
 * exists.
 */
namespace SStatSvc.Control
{
  #region Using Directives
  using System;
  using System.Collections.Generic;
  using System.Text.RegularExpressions;
  using System.IO;
  using EvbeDex.Ftp;
  using EvbeDex.Common.FTP;
  using SStatSvc.Config;
  using SStatSvc.Utility;
  using RalveLia.Config;
  #endregion

  public enum SiteFtpProcessFailureTypes
  {
    OK,
    NoFiles,
    LoginFailed,
    DirectoryDoesNotExist,
    ConnectionFailed
  }

  public class SiteFtpProcessor
  {
    #region Private Variables
    private EvbeDex.Ftp.FtpControlSession ftpClient;
    private bool isFinished;
    /// <summary>
    /// Index of the file whose download last failed; downloadRetryAttempt counts consecutive
    /// failures on that file.
    /// </summary>
    private int lastDownloadFailureIndex;
    private int downloadRetryAttempt;
    private DateTime timeStart = DateTime.Now;
    /// <summary>
    /// Set by Quit(true) so that the session-closed event opens a new session instead of finishing.
    /// </summary>
    private bool reconnect;

    public bool isTestMode;
    public bool testSucceeded;
    private bool abort;
    private bool downloadedFiles;
    /// <summary>
    /// True only after the interval check passed in non-test mode; UpdateLastDownloadTime does
    /// nothing otherwise.
    /// </summary>
    private bool updateLastDownloadTime = false;

    private int fileDownloadIndex;

    private List<FtpFileInfo> fileDownloadList = new List<FtpFileInfo>();
    private List<string> directoryList = new List<string>();
    private string lastLocalFilePath = "";
    private FtpHistory ftpHistory;
    public bool connectionFailed;
    private int siteId;
    #endregion


    #region Public Properties
    public bool usePassiveMode = true;
    public bool IsFinished
    {
      get
      {
        return isFinished;
      }
    }
    private string domainName = "";
    private string ftpDirectory = "";
    private string logFileWildCard = "";
    private RalveLia.Config.FtpSettingsClass ftpSettings;
    public SiteFtpProcessFailureTypes failureType;
    public bool DownloadedFiles
    {
      get
      {
        return this.downloadedFiles;
      }
    }
    #endregion


    #region Constructors
    public SiteFtpProcessor(SStatSvc.Config.SiteSettings siteSettings)
    {
      this.ftpSettings = siteSettings.FtpSettings;
      this.ftpDirectory = siteSettings.GetFtpDirectory();
      this.siteId = siteSettings.SiteID;
      this.domainName = siteSettings.DomainName;
      this.logFileWildCard = siteSettings.LogFileWildcard;
    }
    /// <summary>
    /// Test-mode constructor. No site id or history is loaded, so isTestMode must be set before
    /// ProcessSite, because the non-test listing path reads ftpHistory.
    /// </summary>
    public SiteFtpProcessor(FtpSettingsClass ftpSettings, string logFileWildCard)
    {
      this.ftpSettings = ftpSettings;
      this.ftpDirectory = ftpSettings.Directory;
      this.domainName = "_test";
      this.logFileWildCard = logFileWildCard;
    }
    #endregion


    #region Public Methods
    /// <summary>
    /// Only sets the flag; the next event handler sees it through CheckAbort and sends QUIT.
    /// </summary>
    public void Abort()
    {
      abort = true;
    }

    /// <summary>
    /// When an abort is pending, sends QUIT if the session is still open and returns true so the
    /// calling handler stops.
    /// </summary>
    private bool CheckAbort()
    {
      if (abort)
      {
        if ((ftpClient != null) && !ftpClient.IsClosed)
        {
          ftpClient.Quit();
        }
      }
      return abort;
    }

    /// <summary>
    /// False while no session exists, for example when the interval check ended the run early.
    /// </summary>
    public bool CheckTimeOut()
    {
      return ((ftpClient != null) && ftpClient.CheckTimeOut());
    }

    public void Close()
    {
      try
      {
        if (ftpClient != null)
        {
          ftpClient.KillSession();
        }
      }
      catch
      {
      }
    }

    /// <summary>
    /// Ends at once with isFinished when fewer than Interval hours have passed since the last
    /// recorded download. Otherwise it builds the session, hooks the events, and connects; the rest
    /// of the run continues in the event handlers.
    /// </summary>
    public void ProcessSite()
    {
      //---------------------------------------
      //setup the site's FTP downloader
      timeStart = DateTime.Now;

      //do the ftp interval check.
      if (!isTestMode)
      {
        ftpHistory = new FtpHistory(siteId, ftpDirectory);
        ftpHistory.Load();
        // Example: a last download 3.5 hours ago with an Interval of 4 gives 3.5 < 4, so nothing
        // is done this time.
        double timeLapse = DateTime.Now.Subtract(ftpHistory.TimeLastFtpDownload).TotalHours;
        if (timeLapse < ftpSettings.Interval)
        {
          this.isFinished = true;
          return;
        }
        //wait until end of task for this
        updateLastDownloadTime = true;
      }

      FtpSessionSettings settings = new FtpSessionSettings();
      settings.serverAddress = ftpSettings.Server;
      settings.port = ftpSettings.Port;
      settings.username = ftpSettings.Username;
      settings.password = ftpSettings.Password;
      settings.usePassiveMode = usePassiveMode;
      ftpClient = new EvbeDex.Ftp.FtpControlSession(settings);
      AttachHandlers();
      
      // Any single command that takes longer than two minutes makes CheckTimeOut report true to
      // the polling caller.
      ftpClient.CommandTimeOut = new TimeSpan(0, 2, 0);
      
      Log.Trace("------------------------------------------------", 100, "", 0, "FTPlog.log");
      Log.Trace(domainName + " - Starting FTP Process", 100, "", 0, "FTPlog.log");
      
      TaskManager.CurrentOperation[siteId] = "FTP_CONNECT";
      TaskManager.CurrentOperationData[siteId] = ftpSettings.Server;

      ftpClient.Connect();
    }

    /// <summary>
    /// Must be called for every new session, including the one created on reconnect, or the chain
    /// of callbacks stops.
    /// </summary>
    private void AttachHandlers()
    {
      ftpClient.evtCommandSent += new dlgFtpClientCommandSent(ftp_evtCommandSent);
      ftpClient.evtLog += new dlgFtpLog(ftp_evtLog);
      ftpClient.evtReplyReceived += new dlgFtpClientReplyReceived(ftp_evtReplyReceived);
      ftpClient.evtSessionClosed += new dlgFtpClientSessionClosed(ftp_evtSessionClosed);
      ftpClient.evtConnected += new dlgFtpClientConnectionCompleted(ftp_evtConnected);
      ftpClient.evtLoggedIn += new dlgFtpClientLoginCompleted(ftp_evtLoggedIn);
      ftpClient.evtListReceived += new dlgFtpClientListCompleted(ftp_evtListReceived);
      ftpClient.evtRetrCompleted += new dlgFtpClientRetrCompleted(ftp_evtRetrCompleted);
      ftpClient.evtDirectoryChanged += new dlgFtpClientChangeDirectoryCompleted(ftp_evtDirectoryChanged);
      ftpClient.evtCommandFailed += new dlgFtpClientCommandFailed(ftpClient_evtCommandFailed);
      ftpClient.evtConnectionFailed += new dlgFtpClientConnectionFailed(ftpClient_evtConnectionFailed);
    }

    public void UpdateLastDownloadTime()
    {
      if ((updateLastDownloadTime) && (ftpHistory != null))
      {
        ftpHistory.TimeLastFtpDownload = DateTime.Now;
        ftpHistory.Save();
      }
    }
    #endregion


    #region Private Event Implementations
    void ftp_evtConnected()
    {
      if (CheckAbort())
      {
        return;
      }

      TaskManager.CurrentOperation[siteId] = "FTP_LOGIN";
      TaskManager.CurrentOperationData[siteId] = ftpSettings.Server;
      ftpClient.Login();
    }

    void ftp_evtLoggedIn()
    {
      if (CheckAbort())
      {
        return;
      }

      // An empty or blank directory setting lists the login directory directly. Otherwise the
      // listing waits for the directory-changed event.
      string dir = ftpSettings.Directory.Trim();
      bool hasDirectory = dir.Length > 0;
      if (hasDirectory)
      {
        ftpClient.ChangeWorkingDirectory(dir);
      }
      else
      {
        ftpClient.List();
      }
    }

    void ftp_evtDirectoryChanged()
    {
      TaskManager.CurrentOperation[siteId] = "FTP_FILELIST";
      TaskManager.CurrentOperationData[siteId] = ftpSettings.Server;
      ftpClient.List();
    }

    void ftp_evtListReceived(FtpClientListEventArgs args)
    {
      if (CheckAbort())
      {
        return;
      }

      // Turns the wildcard into an anchored, case-insensitive regex. "*.log" escapes to "\*\.log",
      // which becomes "^.*\.log$"; "ex??.log" becomes "^ex..\.log$".
      Regex m = new Regex("^" + Regex.Escape(logFileWildCard).Replace(@"\?", ".").Replace(@"\*", ".*") + "$", RegexOptions.Singleline | RegexOptions.IgnoreCase);

      foreach (string s in args.listLines)
      {
        try
        {
          FtpFileInfo ffile = new FtpFileInfo();
          // Lines that fail to parse are skipped by the empty catch below, so one odd listing line
          // does not stop the scan.
          ffile.Parse(s);
          // Directories, zero-byte files and names with path parts are ignored.
          if (!ffile.IsDirectory && IsPlainFileName(ffile.FileName))
          {
            if (ffile.FileSize > 0)
            {
              if (m.IsMatch(ffile.FileName))
              {
                if (isTestMode)
                {
                  testSucceeded = true;
                  ftpClient.Quit();
                  return;
                }
                else
                {
                  FtpHistoryEntry entry = (FtpHistoryEntry)ftpHistory.Entries[ffile.FileName];
                  // A file is queued when it has no history entry or when its size or its server
                  // date differs from the recorded one.
                  if ((entry == null) || (entry.LastSize != ffile.FileSize) || (entry.LastDateTime != ffile.FileDate))
                  {
                    fileDownloadList.Add(ffile);
                  }
                }
              }
            }
          }
        }
        catch
        {
        }
      }

      // Also reached when every matching file is unchanged; failureType is then NoFiles, and the
      // session closes normally.
      if (abort || (fileDownloadList.Count == 0))
      {
        failureType = SiteFtpProcessFailureTypes.NoFiles;
        ftpClient.Quit();
        return;
      }

      // Downloads follow FtpFileInfo's own ordering, one file at a time, each started by the
      // completion event of the one before.
      fileDownloadList.Sort();
      fileDownloadIndex = 0;
      DownloadFile(fileDownloadList[fileDownloadIndex]);
    }

    void DownloadFile(FtpFileInfo fileInfo)
    {
      // Each transfer writes to a new GUID-named .tmp file in the local directory. The file is
      // renamed only after the transfer completes.
      string dest = Path.Combine(ftpDirectory, Guid.NewGuid().ToString("N") + ".tmp");
      lastLocalFilePath = dest;

      // MakeSureDirectoryExists
      Directory.CreateDirectory(Path.GetDirectoryName(dest));

      TaskManager.CurrentOperation[siteId] = "FTP_DOWNLOAD";
      TaskManager.CurrentOperationData[siteId] = fileInfo.FileName;

      string localFullPath = Path.Combine(ftpDirectory, fileInfo.FileName);
      int index = 0;
      // Resume only when a local copy exists and the settings allow it. The local copy is copied
      // to the temp file, and the offset given to Retrieve drops its last 64 kB.
      if (File.Exists(localFullPath) && ftpSettings.SupportsResume)
      {
        try
        {
          //keep all but the last 64kB of the local copy, on a 1kB boundary.
          FileInfo info = new FileInfo(localFullPath);
          long betterLength = info.Length - 65536;
          if (betterLength < 0)
          {
            betterLength = 0;
          }
          else
          {
            info.CopyTo(dest, true);
            // Example: a 200,000-byte local file gives 200,000 − 65,536 = 134,464, which rounds
            // down to 131 × 1024 = 134,144. A file under 64 kB starts from 0 and is not copied.
            betterLength = (betterLength / 1024) * 1024;
          }
          index = (int)betterLength;
        }
        catch
        {
          index = 0;
        }
      }

      ftpClient.Retrieve(dest, fileInfo.FileName, index);
    }

    /// <summary>
    /// The file is stored and recorded before the abort check, so a completed transfer is kept even
    /// when an abort is pending.
    /// </summary>
    void ftp_evtRetrCompleted(FtpClientRetrEventArgs args)
    {
      ProcessDownloadedFile(args.destinationFilePath);
      if (CheckAbort())
      {
        return;
      }
      fileDownloadIndex++;
      DownloadFile(fileDownloadIndex);
    }

    /// <summary>
    /// Past the last index, or when aborting, sends QUIT; the session-closed event then ends the
    /// run.
    /// </summary>
    void DownloadFile(int fileIndex)
    {
      if (abort || (fileIndex >= fileDownloadList.Count))
      {
        ftpClient.Quit();
        return;
      }

      DownloadFile(fileDownloadList[fileIndex]);
    }

    /// <summary>
    /// On a pending reconnect, opens a fresh session with the same settings. The new session goes
    /// through login and listing again instead of finishing.
    /// </summary>
    void ftp_evtSessionClosed()
    {
      if (reconnect)
      {
        reconnect = false;
        FtpSessionSettings settings = new FtpSessionSettings();
        settings.serverAddress = ftpSettings.Server;
        settings.port = ftpSettings.Port;
        settings.username = ftpSettings.Username;
        settings.password = ftpSettings.Password;
        settings.usePassiveMode = usePassiveMode;
        ftpClient = new EvbeDex.Ftp.FtpControlSession(settings);
        AttachHandlers();
        ftpClient.Connect();
        return;
      }

      TaskManager.CurrentOperation[siteId] = "FTP_CLOSE";
      TaskManager.CurrentOperationData[siteId] = ftpSettings.Server;
      isFinished = true;
    }

    /// <summary>
    /// Setting connectionFailed lets the caller retry in active mode.
    /// </summary>
    void ftpClient_evtConnectionFailed(FtpClientConnectionFailureEventArgs args)
    {
      string msg = string.Format("{0} - FTP Connection Failed", domainName);
      Log.Trace(msg, 100, "", 0, "FTPlog.log");
      this.connectionFailed = true;
      failureType = SiteFtpProcessFailureTypes.ConnectionFailed;
      isFinished = true;
    }

    void ftpClient_evtCommandFailed(FtpClientCommandFailureEventArgs args)
    {
      string reply = "";
      string msg = "";
      // A failed transfer's temp file, partly written or a copy of the local file, is removed.
      FileHelper.SafeDeleteFile(lastLocalFilePath);

      // Only a failed data connection during retrieval can be retried. Other failures, and data
      // failures with a non-retryable reply, fall through to log, quit and finish.
      switch (args.failedCommand)
      {
        case FtpControlState.ChangeWorkingDirectory:
          failureType = SiteFtpProcessFailureTypes.DirectoryDoesNotExist;
          break;
        case FtpControlState.LoginExecutePass:
          failureType = SiteFtpProcessFailureTypes.LoginFailed;
          break;
        case FtpControlState.LoginExecuteUser:
          failureType = SiteFtpProcessFailureTypes.LoginFailed;
          break;
        case FtpControlState.RetrDataConnectionPassive:
          {
            // Retryable means a 4xx reply or the library's connection-closed code.
            bool isRetryable = ((args.reply.replyCode >= 400) && (args.reply.replyCode < 500)) || ((args.reply.replyCode == FtpControlSession.ConnectionClosedCode)); //connection closed
            if (isRetryable)
            {
              //reject the download, but let go of what could turn into hundreds of MB's of data:
              if (lastDownloadFailureIndex != fileDownloadIndex)
              {
                // reset count. new failure.
                downloadRetryAttempt = 0;
              }
              downloadRetryAttempt++;
              lastDownloadFailureIndex = fileDownloadIndex;

              reply = (args.reply.replyLines.Length > 0) ? args.reply.replyLines[0] : "";
              msg = string.Format("{0} - FTP Command Failed.  Server reply: {1}", domainName, reply);
              Log.Trace(msg, 100, "", 0, "FTPlog.log");
              ftpClient.KillDataSession();

              // For one file, the first failure retries on the same session, the second to fourth
              // quit and reconnect, and the fifth quits and finishes.
              if (downloadRetryAttempt >= 5)
              {
                Quit(false);
                return;
              }
              if (downloadRetryAttempt >= 2)
              {
                Quit(true);
                return;
              }
              DownloadFile(fileDownloadIndex);
              return;
            }
            break;
          }
      }


      reply = (args.reply.replyLines.Length > 0) ? args.reply.replyLines[0] : "";
      msg = string.Format("{0} - FTP Command Failed.  Server reply: {1}", domainName, reply);
      Log.Trace(msg, 100, "", 0, "FTPlog.log");
      ftpClient.Quit();
      isFinished = true;
    }

    /// <summary>
    /// Every reply line goes to FTPlog.log, prefixed with the site's domain.
    /// </summary>
    void ftp_evtReplyReceived(FtpReply ftpReply)
    {
      foreach (string trv in ftpReply.replyLines)
      {
        Log.Trace(string.Format("{0} - FTP {1}", domainName, trv), 100, "", 0, "FTPlog.log");
      }
    }

    void ftp_evtLog(string logText)
    {
      Log.Trace(string.Format("{0} - FTP {1}", domainName, logText), 100, "", 0, "FTPlog.log");
    }

    /// <summary>
    /// A PASS command is logged as "PASS *********" so the password never reaches the log.
    /// </summary>
    void ftp_evtCommandSent(string commandText)
    {
      string log = commandText;
      if (log.ToLowerInvariant().StartsWith("pass"))
      {
        log = string.Format("{0} - FTP {1} *********", domainName, log.Substring(0, 4));
      }
      Log.Trace(log, 100, "", 0, "FTPlog.log");
    }
    #endregion


    #region Private Methods
    /// <summary>
    /// Accepts "access.log" but rejects ".", "..", "" and "../x.log", because for the last one
    /// GetFileName gives "x.log", which differs from the name.
    /// </summary>
    private static bool IsPlainFileName(string name)
    {
      return !string.IsNullOrEmpty(name) && name != "." && name != ".." && name == Path.GetFileName(name);
    }

    /// <summary>
    /// With reconnect true, isFinished stays false, so the polling caller keeps waiting while the
    /// session-closed event reconnects.
    /// </summary>
    void Quit(bool reconnect)
    {
      this.reconnect = reconnect;
      this.isFinished = !reconnect;
      ftpClient.Quit();
    }

    /// <summary>
    /// Gives the finished temp file the server's timestamp, moves it over the local file, and
    /// removes any leftover temp file. It then records the file's date and size in the history and
    /// saves at once, so files done before an interruption are not fetched again.
    /// </summary>
    void ProcessDownloadedFile(string fileDownloadPath)
    {
      FtpFileInfo ff = fileDownloadList[fileDownloadIndex];
      string tmpPath = fileDownloadPath;
      string destPath = Path.Combine(ftpDirectory, ff.FileName);
      File.SetLastWriteTime(tmpPath, ff.FileDate);
      FileHelper.SaferMove(tmpPath, destPath);
      FileHelper.SafeDeleteFile(tmpPath);
      FtpHistoryEntry entry = (FtpHistoryEntry)ftpHistory.Entries[ff.FileName];
      if (entry == null)
      {
        entry = new FtpHistoryEntry();
        entry.FileName = ff.FileName;
        ftpHistory.Entries[ff.FileName] = entry;
      }
      entry.LastDateTime = ff.FileDate;
      entry.LastSize = (int)ff.FileSize;
      ftpHistory.Save();
      this.downloadedFiles = true;
    }

    #endregion

  }

}
