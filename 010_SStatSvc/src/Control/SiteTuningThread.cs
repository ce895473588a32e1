namespace SStatSvc.Control
{
  using System;
  using System.Collections.Generic;
  using System.IO;
  using System.Threading;
  using SStatSvc.Communication;
  using SStatSvc.Utility;

  /// <summary>
  /// A single static background thread, started and stopped with the service's other workers. It
  /// runs the site tuning scans that StartSiteTuning queued (status "Queued"), one page at a time at
  /// the site's MaxPagesPerMinute; a paused scan waits for its resume, a stopped one is dropped.
  /// </summary>
  public class SiteTuningThread
  {
    protected SiteTuningThread() { }

    protected static Thread thd = null;
    protected static object ThreadLocker = "SiteTuningThread.ThreadLocker";
    protected static bool AbortSignal = false;
    /// <summary>
    /// The scans begun, by site; they are lost when the service stops and begin anew on its start.
    /// </summary>
    protected static Dictionary<int, SiteTuningScan> scans = new Dictionary<int, SiteTuningScan>();

    public static void Start()
    {
      lock (ThreadLocker)
      {
        if (((thd == null) || (!thd.IsAlive)))
        {
          AbortSignal = false;
          thd = new Thread(new ThreadStart(ThreadFunc));
          thd.Name = "Site_Tuning";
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
          thd.Join();
        }
        thd = null;
      }
    }

    protected static void ThreadFunc()
    {
      while (!AbortSignal)
      {
        int wait = 1000;
        try
        {
          SiteTuningScan scan = NextScan();
          if (scan != null)
          {
            if (!scan.Step())
            {
              scan.Finish();
              scans.Remove(scan.SiteId);
            }
            wait = scan.Delay;
          }
        }
        catch (Exception ex)
        {
          Log.Trace(ex);
        }
        for (int slept = 0; slept < wait && !AbortSignal; slept += 100)
          Thread.Sleep(100);
      }
    }

    /// <summary>
    /// The scan of the first site whose scan is queued or running.
    /// </summary>
    private static SiteTuningScan NextScan()
    {
      SiteTuningScan next = null;
      if (!Directory.Exists(SettingsController.SettingsDirectory))
        return null;
      SettingsController controller = new SettingsController();
      foreach (string file in Directory.GetFiles(SettingsController.SettingsDirectory, "*.tuning.xml"))
      {
        int siteId;
        if (!int.TryParse(Path.GetFileName(file).Split('.')[0], out siteId))
          continue;
        var tuning = controller.GetSiteTuningSetting(siteId);
        if (tuning.status == "Queued" || tuning.status.StartsWith("Scanning"))
        {
          if (next == null && !scans.TryGetValue(siteId, out next))
            scans[siteId] = next = new SiteTuningScan(siteId, tuning);
        }
        else if (tuning.status != "Paused")
          scans.Remove(siteId);
      }
      return next;
    }
  }
}
