/*
 * Runs one background thread for the whole class that checks FTP-enabled sites about every 15
 * minutes and downloads new log files. Start and Stop both take ThreadLocker, so no second live
 * thread is created. Stop sets AbortSignal, which the loop and each per-site poll check, and then
 * joins the thread. Each pass snapshots idle sites, runs a SiteFtpProcessor for each one (passive
 * mode first, then active if the connection failed), and queues a gather task for sites that
 * received files. TestFtpServer reuses the processor in test mode on the caller's thread and
 * reports one status string.
 */
namespace SStatSvc.Control
{
  using System;
  using System.Threading;
  using System.Collections.Generic;
  using SStatSvc.Control;
  using RalveLia.Config;
  using SStatSvc.Config;
  using SStatSvc.Utility;

  public class FtpDownloadThread
  {
    /// <summary>
    /// Only static members are used; the protected constructor keeps outside code from creating
    /// instances.
    /// </summary>
    protected FtpDownloadThread() { }

    protected static Thread thd = null;
    protected static object ThreadLocker = "FtpDownloadThread.ThreadLocker"; //This is locked by the entire class
    protected static bool AbortSignal = false;

    public static void Start()
    {
      lock (ThreadLocker)
      {
        // A thread that has exited is replaced, while a live one is left running, so repeated
        // Start calls never create a second thread.
        if (((thd == null) || (!thd.IsAlive)))
        {
          AbortSignal = false;
          thd = new Thread(new ThreadStart(ThreadFunc));
          thd.Name = "FTP_Download";
          thd.Priority = ThreadPriority.BelowNormal;
          thd.IsBackground = true;
          thd.Start();
        }
      }
    }

    public static void Stop()
    {
      lock (ThreadLocker)
      {
        AbortSignal = true;
        if ((thd != null) && thd.IsAlive)
        {
          // The Join happens while ThreadLocker is held, so a concurrent Start waits until the old
          // thread has exited.
          thd.Join();
        }
        thd = null;
      }
    }

    protected static void ThreadFunc()
    {
      DateTime start;
      DateTime end;
      TimeSpan ellapsed;
      TimeSpan sleeptime;

      // Reused on every pass and cleared in the finally block, so a failed pass carries no sites
      // into the next one.
      List<SiteSettings> processingList = new List<SiteSettings>();
      
      while (!AbortSignal)
      {
        //figure out a decent time to wait between updates
        start = DateTime.Now;

        // Cleared before the pass, so only a request made during or after it cuts the following
        // wait short.
        ImmediateRefreshFlag = false;

        try
        {
          // The shared site list is read only under its lock, and the lock is released before any
          // slow FTP work begins.
          lock (ServiceWorker.AllSiteSettingsLocker)
          {
            foreach (SiteSettings ss in ServiceWorker.AllSiteSettings)
            {
              //let site_Gather do as much processing as possible
              if (ss.FtpSettings.Enabled && (ss.CurrentAction == ""))
              {
                processingList.Add(ss);
              }
            }
          }
          foreach (SiteSettings ss in processingList)
          {
            if (AbortSignal)
            {
              break;
            }
            // Checked again because a site may have been disabled or given another action since
            // the snapshot was taken.
            if (ss.FtpSettings.Enabled && (ss.CurrentAction == ""))
            {
              try
              {
                CurrentSiteID = ss.SiteID;
                CurrentSiteName = ss.DomainName;
                SiteFtpProcessor currentSiteProcessor = null;
                // Passive mode is tried first. Only a failed connection leads to a second attempt
                // in active mode; login or directory failures are not retried.
                TryProcessSite(ss, true, out currentSiteProcessor);
                if (currentSiteProcessor.connectionFailed)
                {
                  TryProcessSite(ss, false, out currentSiteProcessor);
                }

                currentSiteProcessor.UpdateLastDownloadTime();
                if (currentSiteProcessor.DownloadedFiles)
                {
                  // Gather is queued only if nothing else has claimed the site during the
                  // download.
                  if (ss.CurrentAction == "")
                  {
                    ServiceWorker.tasks.AddTask(new TaskThread_Gather(ss));
                  }
                }
              }
              finally
              {
                CurrentSiteID = 0;
                CurrentSiteName = "";
              }
            }
          }
        }
        catch (Exception ex)
        {
          // An exception from any site ends the rest of this pass. It is written both to
          // FTPlog.log and to the main log.
          Log.Trace(ex, 100, "FTPlog.log");
          Log.Trace(ex);
        }
        finally
        {
          processingList.Clear();
        }

        if (ImmediateRefreshFlag)
        {
          continue;
        }

        //Wait.  do this in a loop so that we have a cycle of 15 minutes even if the site processing takes a long time
        end = DateTime.Now;
        ellapsed = end.Subtract(start);
        // Example: a 3-minute pass sleeps about 12 minutes. A 20-minute pass is clamped to 14
        // minutes and then sleeps 1 minute, so a new pass starts at least a minute after a long
        // one ends.
        if (ellapsed.TotalMinutes >= 14.0)
        {
          ellapsed = new TimeSpan(0, 0, 14, 0, 0); //hardcoding 14 minutes to keep cycle at 15 minutes
        }
        sleeptime = new TimeSpan(0, 0, 15, 0, 0).Subtract(ellapsed);
        // Sleeping in one-second steps lets Stop or a refresh request take effect within about a
        // second. The inclusive bound adds one extra second.
        for (long i = 0; i <= sleeptime.TotalSeconds; i++)
        {
          if (AbortSignal || ImmediateRefreshFlag)
          {
            break;
          }
          Thread.Sleep(1000);
        }
      }
    }

    /// <summary>
    /// Polls the processor every 20 ms until it finishes. Abort only stops the waiting, while a
    /// command timeout also kills the session. The site's TaskManager status is cleared whether
    /// this succeeds or throws.
    /// </summary>
    private static void TryProcessSite(SiteSettings ss, bool usePassiveMode, out SiteFtpProcessor siteFtpProcessor)
    {
      try
      {

        siteFtpProcessor = new SiteFtpProcessor(ss);
        siteFtpProcessor.usePassiveMode = usePassiveMode;
        siteFtpProcessor.ProcessSite();
        while (!siteFtpProcessor.IsFinished)
        {
          if (AbortSignal)
          {
            break;
          }

          if (siteFtpProcessor.CheckTimeOut())
          {
            siteFtpProcessor.Close();
            break;
          }

          Thread.Sleep(20);
        }
      }
      finally
      {
        TaskManager.CurrentOperation[ss.SiteID] = "";
        TaskManager.CurrentOperationData[ss.SiteID] = "";
      }
    }

    /// <summary>
    /// Identifies the site being downloaded; reset to 0 and "" between sites.
    /// </summary>
    public static int CurrentSiteID = 0;
    public static string CurrentSiteName = "";

    /// <summary>
    /// Set from outside to skip the remaining wait and start a new pass at once.
    /// </summary>
    public static bool ImmediateRefreshFlag = false;
    public static string Temp_FTPServerType = "";

    /// <summary>
    /// Blocks the caller until the test session ends or times out. Returns "OK: Success" once a
    /// matching non-empty file is listed; otherwise it returns an "ER:" message chosen by the
    /// processor's failureType.
    /// </summary>
    public static string TestFtpServer(FtpSettingsClass ftpSettings, string mask)
    {
      SiteFtpProcessor sftp = new SiteFtpProcessor(ftpSettings, mask);
      sftp.isTestMode = true;
      sftp.ProcessSite();

      while (!sftp.IsFinished)
      {
        if (AbortSignal)
        {
          sftp.Close();
          break;
        }

        if (sftp.CheckTimeOut())
        {
          sftp.Close();
          break;
        }

        System.Threading.Thread.Sleep(20);
      }
      if (!sftp.testSucceeded)
      {
        switch (sftp.failureType)
        {
          case SiteFtpProcessFailureTypes.ConnectionFailed:
            return "ER: Could not connect";
          case SiteFtpProcessFailureTypes.DirectoryDoesNotExist:
            return "ER: Could not find directory";
          case SiteFtpProcessFailureTypes.LoginFailed:
            return "ER: Login Failed";
          case SiteFtpProcessFailureTypes.NoFiles:
            return "ER: No files";
          default:
            return "ER: Unknown Error";
        }
      }
      return "OK: Success";
    }
  }
}
