/*
 * Exports a site's stored log data for a date range into one zip archive on a background thread,
 * with each day converted to IIS, NCSA or W3C text. BeginExport stores the site, the range and a
 * normalized format, then starts ExportLog on the thread. Callers poll CheckStatus and IsDone
 * while it runs and may call Abort. ExportLog finds the site settings under a shared lock and
 * reads each day through the site's own log reader. It writes each day to a temp file with the
 * chosen writer and copies that file into the zip. The status string is the only way progress and
 * errors reach the caller.
 */
using System;

using SStatSvc.LogFiles;
using System.IO;
using ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib;
using System.Threading;
using System.Globalization;
using SStatSvc.LogFiles.Smarter;
using SStatSvc.LogFiles.Smarter.Lookups;
using SStatSvc.Config;
using SStatSvc.Utility;

namespace SStatSvc.Control
{
    public class LogExportThread
    {
        private Thread thd;
        private int SiteID;
        private DateTime DateStart;
        private DateTime DateEnd;
        /// <summary>
        /// Set by ExportLog, not by the caller: a format prefix followed by the start and end dates
        /// as six digits each (yyMMdd).
        /// </summary>
        public string ZipFilename;
        public string ExportFormat;
        /// <summary>
        /// Stays null if ExportLog returns early because the site or its export path is missing.
        /// </summary>
        public string ZipPath;
        /// <summary>
        /// Written by the worker thread and read by CheckStatus from the caller's thread; this
        /// initial text is what a caller sees before the worker reaches its first step.
        /// </summary>
        private string status = "Processing - Loading files";

        public LogExportThread()
        {
        }

        public string CheckStatus()
        {
            return status;
        }

        /// <summary>
        /// Also returns true before BeginExport is called, because thd is still null then.
        /// </summary>
        public bool IsDone()
        {
            if (thd != null && thd.IsAlive)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Requires BeginExport first, since thd is null until then. The resulting
        /// ThreadAbortException is handled in ExportLog, which closes and deletes the partial
        /// archive.
        /// </summary>
        public void Abort()
        {
            thd.Abort();
        }

        public void BeginExport(int SiteIDIn, DateTime DateStartIn, DateTime DateEndIn, string exportFormatIn)
        {
            SiteID = SiteIDIn;
            DateStart = DateStartIn;
            DateEnd = DateEndIn;

            // Many input names collapse into three formats: "ApacheCLF" becomes "ncsa", and any
            // unrecognized name becomes "w3cex". A null exportFormatIn throws here, before any
            // field besides the site and dates has changed.
            switch (exportFormatIn.ToLower(CultureInfo.InvariantCulture))
            {
                case "iis":
                    ExportFormat = "iis";
                    break;
                case "ncsa":
                case "apachencsaex":
                case "apacheclf":
                case "iplanetclf":
                case "clf":
                    ExportFormat = "ncsa";
                    break;
                default:
                    ExportFormat = "w3cex";
                    break;
            }

            thd = new Thread(new ThreadStart(ExportLog));
            // A background thread does not keep the process alive if the service shuts down
            // mid-export.
            thd.IsBackground = true;
            thd.Name = "Export_of_site" + SiteID.ToString();
            thd.Start();
        }

        private void ExportLog()
        {
            ZipOutputStream fs = null;
            SiteSettings details = null;
            SmarterLogFile importFile;
            LogFile exportFile;
            LogFileEntry importEntry;

            switch (ExportFormat.ToLower())
            {
                case "iis":
                    ZipFilename = string.Format("in{0:yyMMdd}-{1:yyMMdd}.zip", DateStart, DateEnd);
                    break;
                case "ncsa":
                    ZipFilename = string.Format("nc{0:yyMMdd}-{1:yyMMdd}.zip", DateStart, DateEnd);
                    break;
                default:
                    ZipFilename = string.Format("ex{0:yyMMdd}-{1:yyMMdd}.zip", DateStart, DateEnd);
                    break;
            }

            try
            {
                status = "Processing - Finding Site";

                // AllSiteSettings is shared with other threads, so it is scanned only while
                // holding its locker.
                lock (ServiceWorker.AllSiteSettingsLocker)
                {
                    foreach (SiteSettings site in ServiceWorker.AllSiteSettings)
                    {
                        if (site.SiteID == SiteID)
                        {
                            details = site;
                            break;
                        }
                    }
                }

                // On these early returns, status keeps the error text and the thread ends, so
                // IsDone turns true with the error readable.
                if (details == null)
                {
                    status = "Error: SiteID " + SiteID + " not found for this server";
                    Log.Trace("Export error: " + status);
                    return;
                }
                if (details.LogFileExportPath.Trim().Length == 0)
                {
                    status = "Error: The log file export location must be set for siteID " + SiteID;
                    Log.Trace("Export error: " + status);
                    return;
                }

                status = "Processing - 0%";
                // A failure here is ignored on purpose; if the directory really is unusable,
                // File.Create below throws and the outer handler reports it in status.
                try
                {
                    Directory.CreateDirectory(details.LogFileExportPath);
                }
                catch (Exception)
                {
                }

                importFile = new SmarterLogFile(details, new LookupSupport(details), details.FullSmarterLogPath);
                switch (ExportFormat.ToLower())
                {
                    case "iis":
                        exportFile = new IISLogFile(details);
                        break;
                    case "ncsa":
                        exportFile = new NCSALogFile(details);
                        break;
                    default:
                        exportFile = new W3CLogFile(details);
                        break;
                }


                DateTime PossibleDate = DateStart;
                // Counts whole days, truncating any fractional part, and the loop below includes
                // both ends. For example, a start and end two days apart at the same time of day
                // give TotalFiles 2, so days 0, 1 and 2 are exported.
                int TotalFiles = (int)DateEnd.Subtract(DateStart).TotalDays;
                ZipPath = Path.Combine(details.LogFileExportPath, ZipFilename);
                fs = new ZipOutputStream(File.Create(ZipPath));
                fs.UseZip64 = UseZip64.Off;
                // Sets a middle compression level on the zip scale of 0 to 9.
                fs.SetLevel(5);
                int ii;
                for (ii = 0; ii <= TotalFiles; ii++)
                {
                    try
                    {
                        // With TotalFiles 4, ii 2 reports "Processing - 50%", and the last day
                        // reports 100%.
                        status = string.Format("Processing - {0:N0}%", (ii * 100.0 / TotalFiles));
                        // The export writers open a file path rather than a stream, so each day is
                        // written to a temp file and then copied into the zip entry.
                        string tempFile = details.GetTempFile();
                        importFile.Open(PossibleDate.AddDays(ii), FileAccess.Read);
                        ZipEntry entry;
                        switch (ExportFormat.ToLower())
                        {
                            case "iis":
                                entry = new ZipEntry(string.Format("in{0:yyMMdd}.log", PossibleDate.AddDays(ii)));
                                ((IISLogFile)exportFile).Open(tempFile, FileAccess.Write);
                                break;
                            case "ncsa":
                                entry = new ZipEntry(string.Format("nc{0:yyMMdd}.log", PossibleDate.AddDays(ii)));
                                ((NCSALogFile)exportFile).Open(tempFile, FileAccess.Write);
                                break;
                            default:
                                entry = new ZipEntry(string.Format("ex{0:yyMMdd}.log", PossibleDate.AddDays(ii)));
                                ((W3CLogFile)exportFile).Open(tempFile, FileAccess.Write);
                                break;
                        }
                        // Opens a new zip entry; every fs.Write until the next PutNextEntry or
                        // Finish goes into this entry.
                        fs.PutNextEntry(entry);

                        do
                        {
                            importEntry = importFile.Read();
                            if (importEntry != null)
                                exportFile.Write(importEntry);
                        } while (importEntry != null);

                        // Closing the export file flushes its writer, so the temp file is complete
                        // before it is read back below.
                        importFile.Close();
                        exportFile.Close();

                        // Copies the temp file into the current zip entry in 10240-byte chunks
                        // until Read returns 0.
                        Stream zipIn = File.OpenRead(tempFile);

                        byte[] buffer = new byte[10240];
                        int zipSize;
                        do
                        {
                            zipSize = zipIn.Read(buffer, 0, 10240);
                            if (zipSize > 0)
                                fs.Write(buffer, 0, zipSize);
                        } while (zipSize > 0);
                        zipIn.Close();

                        File.Delete(tempFile);
                    }
                    catch (Exception ex)
                    {
                        // An exception for one day is swallowed and the loop moves to the next
                        // day, so one bad day does not stop the export.
                        ex.ToString();
                    }
                }
                // Finish writes the zip directory. Setting fs to null afterwards stops a late
                // Abort from deleting the finished archive.
                fs.Finish();
                fs.Close();
                fs = null;

                status = "Done";
            }
            catch (ThreadAbortException)
            {
                // After an Abort, the partial archive is closed and deleted, and status keeps its
                // last progress text.
                if (fs != null)
                {
                    fs.Close();
                    fs = null;
                    if (details != null)
                    {
                        File.Delete(Path.Combine(details.LogFileExportPath, ZipFilename));
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Trace(ex);
                // Any other failure puts the full exception text into status for the caller to
                // read.
                status = "ERROR: " + ex.ToString();
            }
        }
    }
}
