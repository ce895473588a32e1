using System;
using System.IO;
using System.Web;
using System.Web.UI;
using EvbeDex.Web;
using System.Diagnostics;
using RalveLia.Config;


namespace SSWeb.HelperClasses
{
    /// <summary>
    /// Background cleaner. Every hour it deletes matching files older than 3 hours from Temp and
    /// app_data\temp under the application path.
    /// </summary>
    public class CleanImages
    {
        #region Fields (4)

        private static string strImagesPath;
        private static string configTempDir = "";
        private static System.Threading.Thread thClean = null;
        private static bool abortThread = false;

        #endregion Fields

        #region Methods (6)

        // Public Methods (2)

        /// <summary>
        /// Starts the cleaning routine.
        /// </summary>
        public static void Start()
        {
            // The thread is created once. After it has run and ended, its state is no longer
            // Unstarted, so Start does nothing.
            if (thClean == null)
            {
                thClean = new System.Threading.Thread(DoWork);
            }
            if (thClean.ThreadState == System.Threading.ThreadState.Unstarted)
            {
                abortThread = false;

                strImagesPath = System.IO.Path.Combine(WebPath.PhysicalAppPath, @"Temp");
                configTempDir = System.IO.Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Temp");

                // A background thread does not keep the process alive at shutdown.
                thClean.IsBackground = true;
                thClean.Name = "imageCleaner";
                thClean.Start();
            }
        }

        /// <summary>
        /// Stops the cleaning routine.
        /// </summary>
        public static void Stop()
        {
            // Only sets a flag. Sleep sees it within 10 seconds, and the loop ends after the
            // current pass.
            abortThread = true;

        }

        // Private Methods (4)

        /// <summary>
        /// Does the cleaning work.
        /// </summary>
        private static void DoWork()
        {
            // Cleans once right away on start, then after each hour's sleep.
            do
            {
                // Clean folders
                CleanTempDirectories();

                // Sleep for an hour
                Sleep();

            } while (!abortThread);
        }


        private static void CleanTempDirectories()
        {
            string[] tempPaths = 
            {
                strImagesPath, configTempDir
            };
            foreach (string tempPath in tempPaths)
            {
                if (System.IO.Directory.Exists(tempPath))
                {
                    // Only these extensions are removed. Other files in the folders are kept.
                    foreach (var fileSearchPattern in fileSearchPatterns)
                    {
                        RemoveFiles(tempPath, fileSearchPattern, 3);
                    }
                }
            }
        }

        /// <summary>
        /// Deletes the files in a directory that match the search pattern and are older than the given age.
        /// </summary>
        /// <param name="directoryPath">The directory to clean</param>
        /// <param name="searchPattern">The file search pattern</param>
        /// <param name="hoursOld">The minimum age in hours of the files to delete</param>
        private static void RemoveFiles(string directoryPath, string searchPattern, int hoursOld)
        {
            try
            {
                // 3 hours becomes 180 minutes. Files written more than 180 minutes ago are
                // deleted.
                int minutesOld = hoursOld * 60;

                // Create the directory info and start searching
                System.IO.DirectoryInfo directory = new System.IO.DirectoryInfo(directoryPath);
                foreach (System.IO.FileInfo file in directory.GetFiles(searchPattern))
                {
                    // A file that cannot be deleted is skipped so the rest are still processed.
                    try
                    {
                        if (DateTime.Now.Subtract(file.LastWriteTime).TotalMinutes > minutesOld)
                            file.Delete();
                    }
                    catch
                    {
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Sleeps for an hour between cleaning runs.
        /// </summary>
        private static void Sleep()
        {
            // 360 sleeps of 10 seconds each make one hour, with a check for stop after each sleep.
            for (int i = 0; i < 360; i++)
            {
                System.Threading.Thread.Sleep(10000);
                if (abortThread)
                {
                    return;
                }
            }
        }

        #endregion Methods
        private static string[] fileSearchPatterns = new string[]
        {
            "*.jpg", "*.gif", "*.png", 
            "*.svg", "*.svgz", 
			"*.log"
        };

    }
}
