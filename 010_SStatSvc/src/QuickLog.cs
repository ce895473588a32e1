using System;
using System.IO;

namespace SStatSvc
{
    /// <summary>
    /// Writes timestamped messages to text files in the service directory.
    /// </summary>
    public class QuickLog
    {
        private static object logLockObj = new object();

        /// <summary>
        /// Appends the message to the given log file
        /// </summary>
        /// <param name="fileName">Name of the log file</param>
        /// <param name="logText">Body of log message</param>
        public static void Log(string fileName, string logText)
        {
             string strFilePath = Path.Combine(SStatSvc.Utility.Constants.AssemblyDirectory, fileName);
           
            // A single lock across all files keeps concurrent writes from interleaving; the file
            // is reopened for append on every call.
            lock (logLockObj)
            {
                using (StreamWriter strmOut = new StreamWriter(strFilePath, true))
                {
                    // The timestamp uses local time and the current culture's date format.
                    strmOut.WriteLine(string.Format("[{0} {1}] {2}", DateTime.Now.ToShortDateString(), DateTime.Now.ToLongTimeString(), logText));
                }
            }
        }
    }
}
