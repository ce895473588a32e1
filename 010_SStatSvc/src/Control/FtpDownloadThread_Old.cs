/*
 * Runs one background worker thread that repeatedly walks the enabled, idle sites in
 * ServiceWorker.AllSiteSettings and hands each to ProcessSite, then waits until about fifteen
 * minutes have passed since the pass began. Start and Stop share ThreadLocker so only one worker
 * exists at a time, and Stop raises AbortSignal and waits for the thread to exit. CurrentSiteID
 * and CurrentSiteName expose the site being handled, and setting ImmediateRefreshFlag ends the
 * wait early.
 */
using System;
using System.Collections;
using EvbeDex.Ftp;
using EvbeDex.Ftp.Client;
using EvbeDex.Ftp.Common;
using EvbeDex.Ftp.Exceptions;
using RalveLia.Config;
namespace SStatSvc.Control
{
	public class FtpDownloadThread_Old
	{
		#region Members
		protected static System.Threading.Thread thd = null;
		protected static object ThreadLocker = "FtpDownloadThread.ThreadLocker";
		protected static bool AbortSignal = false;
		public static int CurrentSiteID = 0;
		public static string CurrentSiteName = "";
		public static bool ImmediateRefreshFlag = false;
		public static string Temp_FTPServerType = "";
		#endregion
		#region Constructor
		protected FtpDownloadThread_Old()
		{
		}
		#endregion
		#region Methods
	public static void Start()
		{
			lock (ThreadLocker)
			{
				// A new thread is created only when none exists or the previous one has finished,
				// so repeated calls do not start a second worker.
				if (thd == null || !thd.IsAlive)
				{
					AbortSignal = false;
					thd = new System.Threading.Thread(ThreadFunc);
					thd.Name = "FTP_Download";
					thd.Priority = System.Threading.ThreadPriority.BelowNormal;
					thd.IsBackground = true;
					thd.Start();
				}
			}
		}
	public static void Stop()
		{
			lock (ThreadLocker)
			{
				// The flag is set before joining; the worker checks it between sites and once per
				// second while sleeping, so Join blocks until the current site finishes.
				AbortSignal = true;
				if (thd != null && thd.IsAlive)
					thd.Join();
				thd = null;
			}
		}
		protected static void ThreadFunc()
		{
			DateTime TimeStart, TimeFinish;
			TimeSpan SpanPassed, SleepTimeFinal;

			ArrayList CopyOfAllSiteSettings = new ArrayList();
			while (!AbortSignal)
			{
				TimeStart = DateTime.Now;
				ImmediateRefreshFlag = false;
				try
				{
					// Sites are copied under the lock so the slow per-site work runs without
					// holding it.
					lock (ServiceWorker.AllSiteSettingsLocker)
					{
						foreach (Config.SiteSettings SettingsOriginal in ServiceWorker.AllSiteSettings)
						{
							if (SettingsOriginal.FtpSettings.Enabled && SettingsOriginal.CurrentAction == "")
							{
								CopyOfAllSiteSettings.Add(SettingsOriginal);
							}
						}
					}

					foreach (Config.SiteSettings ss in CopyOfAllSiteSettings)
					{
						if (AbortSignal) break;

						if (ss.FtpSettings.Enabled && ss.CurrentAction == "")
						{
							try
							{
								CurrentSiteID = ss.SiteID;
								CurrentSiteName = ss.DomainName;
								ProcessSite(ss);
							}
							finally
							{
								CurrentSiteID = 0;
								CurrentSiteName = "";
							}
						}
					}
				}
				catch (Exception Error)
				{
					Utility.Log.Trace(Error, 100, "FTPlog.log");
					Utility.Log.Trace(Error);
				}
				finally
				{
					CopyOfAllSiteSettings.Clear();
				}

				#region Sleep
				if (!ImmediateRefreshFlag)
				{
					TimeFinish = DateTime.Now;
					SpanPassed = TimeFinish.Subtract(TimeStart);
					// A pass taking 3 minutes leaves a 12-minute wait; passes of 14 minutes or
					// more are clamped so at least one minute is waited.
					if (SpanPassed.TotalMinutes >= 14)
						SpanPassed = new TimeSpan(0, 0, 14, 0, 0);

					SleepTimeFinal = new TimeSpan(0, 0, 15, 0, 0).Subtract(SpanPassed);
					for (long i = 0; i <= SleepTimeFinal.TotalSeconds && !AbortSignal; i++)
					{
						if (ImmediateRefreshFlag) break;
						System.Threading.Thread.Sleep(1000);
					}
				}
				#endregion
			}
		}

		public static string TestFtpServer(FtpSettingsClass ftpsettings, string mask)
		{
			throw new System.Exception("Function not implimented");
		}
		#endregion
		#region ProcessSite
		protected static void ProcessSite(Config.SiteSettings ss)
		{
			throw new System.Exception("Function not implimented");
		}
		#endregion
	}
}
