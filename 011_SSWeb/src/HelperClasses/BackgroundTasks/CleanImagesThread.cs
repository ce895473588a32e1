/*
 * Deletes aged image and log files from the chart-image temp directory on a background thread.
 * Start copies the directory path from Constants.PhysicalChartImagesPathNS into a static field and
 * launches DoWork. DoWork waits five seconds, then alternates one cleanup pass with an hour of
 * one-second sleeps. Stop clears _isRunning, which both the outer loop and the sleep loop test, so
 * the worker usually ends within a second. Each pass works through six file patterns and deletes
 * matches last written more than three hours ago.
 */
using System;
using System.IO;
using System.Threading;
using System.Web;
using RalveLia.Config.Utility.Logging;

namespace SSWeb.HelperClasses.BackgroundTasks
{
    /// <summary>
    /// Cleans all temp directories
    /// </summary>
    public static class CleanImagesThread
    {
        private static string _configTempDir;

        #region RunCode

        private static Thread _runThread;

        /// <summary>
        /// Start running the thread
        /// </summary>
        public static void Start()
        {
            // The path is read once per Start, and every later pass reuses this value.
            _configTempDir = Constants.PhysicalChartImagesPathNS;

            _runThread = new Thread(DoWork)
            {
                IsBackground = true,
                Name = "CleanImages"
            };
            _runThread.Start();
        }

        /// <summary>
        /// Stop running the thread
        /// </summary>
        public static void Stop()
        {
            _isRunning = false;
            _runThread = null;
        }

        private static bool _isRunning;
        private static void DoWork()
        {
            try
            {
                _isRunning = true;

                // Wait here just to make sure there's some time before the whole system is started up
                Thread.Sleep(5.Seconds());

                // Any exception that escapes a pass or a sleep is logged by the catch below and
                // ends the thread; nothing here restarts it.
                while (_isRunning)
                {
                    CleanTempDirectories();

                    // Sleep in windows for a bit so we will jump out as needed
                    for (int i = 0; (i < 3600) && _isRunning; i++) // Only run once per hour
                    {
                        // 3600 one-second sleeps make up the hour, and _isRunning is tested
                        // between each of them.
                        Thread.Sleep(1.Seconds());
                    }
                }
            }
            catch (Exception error)
            {
                Log.SSWeb.AddException(error);
            }
        }
        #endregion

        #region Utility

        private static readonly string[] FileSearchPatterns = {
            "*.jpg", "*.gif", "*.png", "*.svg", "*.svgz", "*.log"
                                     };
        private static void CleanTempDirectories()
        {
            try
            {
                // If the directory is missing, the pass does nothing and the next attempt comes an
                // hour later.
                if (Directory.Exists(_configTempDir))
                {
                    foreach (string searchPattern in FileSearchPatterns)
                    {
                        // 3 is the age limit in hours, which RemoveFiles turns into 180 minutes.
                        RemoveFiles(_configTempDir, searchPattern, 3);
                    }
                }
            }
            catch (Exception error)
            {
                Log.SSWeb.AddException(error);
            }
        }

        private static void RemoveFiles(string directoryPath, string searchPattern, int hoursOld)
        {
            int minutesOld = hoursOld * 60;
            DirectoryInfo dirInfo = new DirectoryInfo(directoryPath);
            foreach (FileInfo fi in dirInfo.GetFiles(searchPattern))
            {
                try
                {
                    // Age is measured from the local LastWriteTime to local now. A file written at
                    // 09:00 is 240 minutes old at 13:00 and is deleted, because 240 > 180. A
                    // failure on one file is logged and the loop moves on to the next file.
                    double fileAgeMinutes = DateTime.Now.Subtract(fi.LastWriteTime).TotalMinutes;
                    if (fileAgeMinutes > minutesOld)
                        fi.Delete();
                }
                catch (Exception error)
                {
                    Log.SSWeb.AddException(error);
                }
            }
        }
        #endregion
    }
}
