/*
 * Exercises the service's FTP log download, its FTP server test, site moves, file copy checks and
 * log export without starting the whole service. Tests set ServiceWorker.AllSiteSettings directly
 * and start single threads and tasks. Each instance has its own temporary folder with srv/logs as
 * the FTP root. It keeps the service's site array and SiteList.dat text so Dispose can put both
 * back after a test changes them. FTP servers are Python pyftpdlib processes on free local ports,
 * started through EvbeDexEventsFtpTests.StartPeer. WaitFor polls a condition every 100 ms for up
 * to a minute, then asserts it.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Threading;
using ICSharpCode.SharpZipLib.Zip;
using SStatSvc.Communication;
using SStatSvc.Config;
using SStatSvc.Control;
using Xunit;

namespace SSTests
{
    [Collection("StatsService")]
    public class StatsServiceFtpTests : IDisposable
    {
        /// <summary>
        /// A new GUID per instance keeps each test's files apart.
        /// </summary>
        private readonly string temp = Path.Combine(Path.GetTempPath(), "ssftp_" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Captured at construction so Dispose can restore the array that each test replaces.
        /// </summary>
        private readonly SiteSettings[] savedSites = ServiceWorker.AllSiteSettings;
        private readonly string siteList = Path.Combine(SStatSvc.Utility.Constants.AssemblyDirectory, "SiteList.dat");
        private readonly string savedSiteList;
        private Process server;

        public StatsServiceFtpTests()
        {
            Directory.CreateDirectory(Path.Combine(temp, "srv", "logs"));
            // null records that no SiteList.dat existed, so Dispose deletes the one the test
            // leaves behind.
            savedSiteList = File.Exists(siteList) ? File.ReadAllText(siteList) : null;
        }

        public void Dispose()
        {
            // The server may have exited on its own, so Kill is only called on a live process.
            if (server != null && !server.HasExited) server.Kill();
            ServiceWorker.AllSiteSettings = savedSites;
            // The service rewrites SiteList.dat when a site's status changes.
            if (savedSiteList != null) File.WriteAllText(siteList, savedSiteList); else File.Delete(siteList);
            // An IOException from a file still in use is ignored, so cleanup doesn't fail the
            // test.
            try { Directory.Delete(temp, true); } catch (IOException) { }
        }

        // Debian's python3 holds pyftpdlib; it serves srv/ read-only to anonymous.
        private int StartFtp()
        {
            int port = EvbeDexEventsFtpTests.FreePort();
            // The server root is srv/, so the site's FTP directory logs maps to srv/logs.
            server = EvbeDexEventsFtpTests.StartPeer("-m pyftpdlib -i 127.0.0.1 -p " + port + " -d " + Path.Combine(temp, "srv"), port);
            return port;
        }

        private SiteSettings Site(int id)
        {
            // Every site keeps its data under temp/data and imports only files matching ex*.log.
            var ss = new SiteSettings { SiteID = id, DomainName = "site" + id + ".test", SmarterLogPath = Path.Combine(temp, "data"), LogFileWildcard = "ex*.log", LogFileFormat = "w3c" };
            // tz isn't set by the initializer; it is filled from TimezoneIndex through
            // TimeZoneImporter.
            ss.tz = EvbeDex.Common.Utilities.TimeZone.TimeZoneImporter.GetValidTimeZone(ss.TimezoneIndex, true);
            return ss;
        }

        private static void WaitFor(Func<bool> condition)
        {
            // Up to 600 tries 100 ms apart; the last Assert checks once more, so a success that
            // comes late still passes.
            for (int i = 0; i < 600 && !condition(); i++) Thread.Sleep(100);
            Assert.True(condition());
        }

        private static FtpHistory History(SiteSettings ss)
        {
            // A new FtpHistory is loaded from the site's FTP directory on each call, so polling
            // sees what the download thread last saved.
            var history = new FtpHistory(ss.SiteID, ss.GetFtpDirectory());
            history.Load();
            return history;
        }

        [Fact]
        public void FtpDownloadThread_FetchesNewOrChangedLogsAndRecordsHistory()
        {
            string logs = Path.Combine(temp, "srv", "logs");
            // Two files match ex*.log; readme.txt does not and must not be fetched.
            File.WriteAllText(Path.Combine(logs, "ex240101.log"), "#Fields: date time\n2024-01-01 00:00:01\n");
            File.WriteAllText(Path.Combine(logs, "ex240102.log"), "#Fields: date time\n2024-01-02 00:00:01\n");
            File.WriteAllText(Path.Combine(logs, "readme.txt"), "not a log");
            SiteSettings ss = Site(9101);
            ss.FtpSettings.Enabled = true;
            ss.FtpSettings.Server = "127.0.0.1";
            ss.FtpSettings.Port = StartFtp();
            ss.FtpSettings.Directory = "logs";
            ss.FtpSettings.Username = "anonymous";
            ss.FtpSettings.Password = "guest";
            ss.FtpSettings.Interval = 0;
            ServiceWorker.AllSiteSettings = new[] { ss };
            string local = ss.GetFtpDirectory();
            // Task count before the run, so the check can confirm that exactly one import is
            // queued.
            int tasks = ServiceWorker.tasks.Count;
            try
            {
                FtpDownloadThread.Start();
                // TimeLastFtpDownload moves off MinValue once the first pass has saved its
                // history.
                WaitFor(() => History(ss).TimeLastFtpDownload != DateTime.MinValue);
                Assert.Equal(File.ReadAllText(Path.Combine(logs, "ex240101.log")), File.ReadAllText(Path.Combine(local, "ex240101.log")));
                Assert.True(File.Exists(Path.Combine(local, "ex240102.log")));
                Assert.False(File.Exists(Path.Combine(local, "readme.txt")));
                FtpHistory history = History(ss);
                Assert.Equal(2, history.Entries.Count);
                // Entries is keyed by file name and records the size seen at download, here the
                // server file's length.
                Assert.Equal(new FileInfo(Path.Combine(logs, "ex240102.log")).Length, ((FtpHistoryEntry)history.Entries["ex240102.log"]).LastSize);
                // The downloaded site is queued for import.
                Assert.Equal(tasks + 1, ServiceWorker.tasks.Count);

                // The next pass fetches only what the history says is new or changed.
                DateTime firstPass = history.TimeLastFtpDownload;
                // The local copy of an unchanged file is deleted, yet the history still lists it,
                // so the next pass must not fetch it again.
                File.Delete(Path.Combine(local, "ex240101.log"));
                File.AppendAllText(Path.Combine(logs, "ex240102.log"), "2024-01-02 00:00:02\n");
                // Asks the thread for another pass; the wait sees that pass through a later
                // TimeLastFtpDownload.
                FtpDownloadThread.ImmediateRefreshFlag = true;
                WaitFor(() => History(ss).TimeLastFtpDownload > firstPass);
                Assert.False(File.Exists(Path.Combine(local, "ex240101.log")));
                Assert.Equal(File.ReadAllText(Path.Combine(logs, "ex240102.log")), File.ReadAllText(Path.Combine(local, "ex240102.log")));
            }
            finally
            {
                // Stops the thread and drops the import queued for this site so later tests don't
                // see it.
                FtpDownloadThread.Stop();
                ServiceWorker.tasks.StopProcessingSite(ss.SiteID);
            }
        }

        // Two failed transfers of a log end the session; the new session still logs in and fetches it.
        [Fact]
        public void FtpDownloadThread_ReconnectsAfterATransferFailsTwice()
        {
            File.WriteAllText(Path.Combine(temp, "srv", "logs", "ex240101.log"), "#Fields: date time\n2024-01-01 00:00:01\n");
            SiteSettings ss = Site(9104);
            ss.FtpSettings.Enabled = true;
            ss.FtpSettings.Server = "127.0.0.1";
            ss.FtpSettings.Port = EvbeDexEventsFtpTests.FreePort();
            ss.FtpSettings.Directory = "logs";
            ss.FtpSettings.Username = "anonymous";
            ss.FtpSettings.Interval = 0;
            // The inline server subclasses FTPHandler. Its RETR answers 426 while the shared list
            // n holds at most two entries: the first two downloads fail and the third runs the
            // real RETR. The anonymous user's home is the second argument, srv/.
            server = EvbeDexEventsFtpTests.StartPeer("-c \"import sys; from pyftpdlib import servers, handlers, authorizers; n = []; retr = handlers.FTPHandler.ftp_RETR; " +
                "H = type('H', (handlers.FTPHandler,), {'ftp_RETR': lambda self, f: self.respond('426 Transient failure.') if n.append(0) or len(n) <= 2 else retr(self, f)}); " +
                "H.authorizer = authorizers.DummyAuthorizer(); H.authorizer.add_anonymous(sys.argv[2]); servers.FTPServer(('127.0.0.1', int(sys.argv[1])), H).serve_forever()\" " +
                ss.FtpSettings.Port + " " + Path.Combine(temp, "srv"), ss.FtpSettings.Port);
            ServiceWorker.AllSiteSettings = new[] { ss };
            // An older local copy of 66,000 bytes is resumed: each attempt starts from a copy of it.
            string local = Path.Combine(Directory.CreateDirectory(ss.GetFtpDirectory()).FullName, "ex240101.log");
            File.WriteAllText(local, new string('x', 66000));
            try
            {
                FtpDownloadThread.Start();
                // Waits until the history records the file.
                WaitFor(() => History(ss).Entries.Count == 1);
                // The result must equal the server file exactly, with none of the 66,000 x's left.
                Assert.Equal(File.ReadAllText(Path.Combine(temp, "srv", "logs", "ex240101.log")), File.ReadAllText(local));
                // The failed transfers leave no temp file behind.
                Assert.Empty(Directory.GetFiles(ss.GetFtpDirectory(), "*.tmp"));
            }
            finally
            {
                FtpDownloadThread.Stop();
                ServiceWorker.tasks.StopProcessingSite(ss.SiteID);
            }
        }

        // SiteList.dat keeps an FTP site's own log folder and days, which count again once FTP is off.
        [Fact]
        public void FtpSiteKeepsItsLogFolderAndDaysInTheSiteList()
        {
            SiteSettings ss = Site(9103);
            // LogFilePath and LogMaxDays are set while FTP is enabled and must survive ToString
            // followed by ParseExt.
            ss.LogFilePath = Path.Combine(temp, "logs");
            ss.LogMaxDays = 30;
            ss.FtpSettings.Enabled = true;
            var read = new SiteSettings();
            read.ParseExt(ss.ToString());
            read.FtpSettings.Enabled = false;
            Assert.Equal(Path.Combine(temp, "logs"), read.LogFilePath);
            Assert.Equal(30, read.LogMaxDays);
        }

        [Fact]
        public void TestFtpServer_ReportsSuccessOrWhyNot()
        {
            File.WriteAllText(Path.Combine(temp, "srv", "logs", "ex240101.log"), "x");
            int port = StartFtp();
            // Runs testftpserver through SSQuery with host, port, directory, user, a fixed
            // password and mask, and turns the single result row into OK: or ER: followed by its
            // message.
            Func<string, string, string, string, string> test = (p, dir, user, mask) =>
            {
                DataTable dt = new SSQuery().ExecuteReturnDataTable(string.Format("select * from testftpserver('127.0.0.1', '{0}', '{1}', '{2}', 'pw', '{3}')", p, dir, user, mask), new string[0]);
                return ((bool)dt.Rows[0]["Success"] ? "OK: " : "ER: ") + dt.Rows[0]["Message"];
            };

            // No sites are set, so the started thread has nothing to download.
            ServiceWorker.AllSiteSettings = new SiteSettings[0];
            FtpDownloadThread.Start(); // as in the running service
            try
            {
                Assert.Equal("OK: Success", test(port.ToString(), "logs", "anonymous", "ex*.log"));
                // Each case after the first changes one argument: a mask with no match, a missing
                // directory, an unknown user, then a port with no server.
                Assert.Equal("ER: No files", test(port.ToString(), "logs", "anonymous", "nc*.log"));
                Assert.Equal("ER: Could not find directory", test(port.ToString(), "nosuchdir", "anonymous", "ex*.log"));
                Assert.Equal("ER: Login Failed", test(port.ToString(), "logs", "nobody", "ex*.log"));
                Assert.Equal("ER: Could not connect", test(EvbeDexEventsFtpTests.FreePort().ToString(), "logs", "anonymous", "ex*.log"));
            }
            finally
            {
                FtpDownloadThread.Stop();
            }
        }

        [Fact]
        public void MoveSite_SendsTheSiteFilesToTheOtherServiceAndMarksItMoved()
        {
            SiteSettings ss = Site(9102);
            // A year subfolder with one day file and a SiteHistory.xml in the site's data folder
            // are the files to be moved.
            File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.Combine(ss.FullSmarterLogPath, "2024")).FullName, "requests-01.dat"), "day one");
            File.WriteAllText(Path.Combine(ss.FullSmarterLogPath, "SiteHistory.xml"), "<x/>");
            ss.MoveSmarterLogPath = Path.Combine(temp, "other");
            ServiceWorker.AllSiteSettings = new[] { ss };
            // Remoting is started so the copy calls of the move reach this same process.
            ServiceWorker.StartRemoting();
            // move_begin_moving marks the site Moving, with the local host as the target.
            new SSQuery().ExecuteReturnDataTable("select * from move_begin_moving(9102, '127.0.0.1')", new string[0]);
            Assert.Equal(StatusType.Moving, ss.Status);

            var move = new TaskThread_MoveSite(ss);
            move.StartProcessing();
            WaitFor(() => move.IsDone);

            // Files arrive under WebLogs/<SiteID> of the destination path, keeping their
            // subfolders.
            string dest = Path.Combine(ss.MoveSmarterLogPath, "WebLogs", "9102");
            Assert.Equal("day one", File.ReadAllText(Path.Combine(dest, "2024", "requests-01.dat")));
            Assert.Equal("<x/>", File.ReadAllText(Path.Combine(dest, "SiteHistory.xml")));
            // After the move, the source folder is gone and the site is marked OK and deleted.
            Assert.False(Directory.Exists(ss.FullSmarterLogPath));
            Assert.Equal("OK", ss.MoveStatus);
            Assert.True(ss.Deleted);
        }

        [Fact]
        public void CopyFile_RefusesAFileNameTheSenderDidNotSign()
        {
            ServiceWorker.StartRemoting();
            // Proxy to the CopyFile object on this process's remoting endpoint.
            var copier = (RalveLia.Config.Remoting.Interfaces.ICopyFile)Activator.GetObject(typeof(RalveLia.Config.Remoting.Interfaces.ICopyFile), "tcp://127.0.0.1:50003/CopyFile");
            string target = Path.Combine(temp, "stolen.txt");
            // The first argument is not a name signed by a sender, so the save throws and writes
            // nothing.
            Assert.ThrowsAny<Exception>(() => copier.SaveFileTo("bm90IHNpZ25lZA==", target, DateTime.Now, DateTime.Now, new byte[] { 1 }));
            Assert.False(File.Exists(target));
            // A signed name outside a site's WebLogs/<SiteID> folder is refused as well.
            File.WriteAllText(Path.Combine(temp, "local.txt"), "x");
            Assert.ThrowsAny<Exception>(() => new CopyFile().SendFileTo("127.0.0.1", Path.Combine(temp, "local.txt"), target));
            Assert.False(File.Exists(target));
        }

        [Fact]
        public void ExportLog_ZipsTheImportedDaysInTheChosenFormat()
        {
            SiteSettings ss = Site(9103);
            // A plain log folder holding three requests from two IPs, all on one day.
            ss.LogFilePath = Path.Combine(temp, "logs");
            ss.LogFileExportPath = Path.Combine(temp, "export");
            Directory.CreateDirectory(ss.LogFilePath);
            File.WriteAllText(Path.Combine(ss.LogFilePath, "ex240101.log"),
                "#Fields: date time c-ip cs-method cs-uri-stem sc-status sc-bytes cs(User-Agent)\n" +
                "2024-01-01 10:00:00 10.0.0.1 GET /index.htm 200 1000 Mozilla/5.0\n" +
                "2024-01-01 10:00:05 10.0.0.1 GET /about.htm 200 500 Mozilla/5.0\n" +
                "2024-01-01 11:00:00 10.0.0.2 GET /index.htm 404 10 Mozilla/5.0\n");
            ServiceWorker.AllSiteSettings = new[] { ss };
            // Gather imports the log into the site's data, giving the export days to read.
            var gather = new TaskThread_Gather(ss);
            gather.StartProcessing();
            WaitFor(() => gather.IsDone);

            Func<string, string, string> export = (endDate, format) =>
            {
                var query = new SSQuery();
                // export_log returns a ticket at once; both range ends are passed at midnight.
                string ticket = (string)query.ExecuteReturnDataTable("select * from export_log(9103, '2024-01-01 00:00:00', '" + endDate + " 00:00:00', '" + format + "')", new string[0]).Rows[0]["Ticket"];
                DataRow check = null;
                // check is assigned inside the condition, so it holds the last row read when Done
                // turns true.
                WaitFor(() => (bool)(check = query.ExecuteReturnDataTable("select * from export_log_check('" + ticket + "')", new string[0]).Rows[0])["Done"]);
                Assert.Equal("Done", check["Status"]);
                using (var zip = new ZipFile(Path.Combine(ss.LogFileExportPath, (string)check["File"])))
                {
                    // A day with no imported data is left out of the zip.
                    Assert.Equal(1, (int)zip.Count);
                    // Returns the zip name and entry name joined by a slash, a newline, then the
                    // entry's text; the StartsWith checks match this shape.
                    return check["File"] + "/" + zip[0].Name + "\n" + new StreamReader(zip.GetInputStream(zip[0])).ReadToEnd();
                }
            };

            // With start and end on the same day, the zip is named ex, start day, dash, end day,
            // and holds one ex log.
            string w3c = export("2024-01-01", "w3c");
            Assert.StartsWith("ex240101-240101.zip/ex240101.log\n#Version: 1.0\n#Fields: date time ", w3c);
            // Fields without an imported value are written as -.
            Assert.Contains("2024-01-01 10:00:05 - - - GET /about.htm - 0 - 10.0.0.1 - Mozilla/5.0 - - - 200 0 500 ", w3c);
            // Counts lines that are neither comments nor blank; the -1 drops the zip/entry line
            // that export puts before the file text, leaving one line per request.
            Assert.Equal(3, w3c.Split('\n').Length - Array.FindAll(w3c.Split('\n'), l => l.StartsWith("#") || l.Trim() == "").Length - 1);

            // apacheclf gives nc-prefixed names; the wider range adds no entry because the second
            // day holds no data, as the count check in export shows.
            string ncsa = export("2024-01-02", "apacheclf");
            Assert.StartsWith("nc240101-240102.zip/nc240101.log\n", ncsa);
            // The expected time is the request's UTC time shown in local time, with the zz offset
            // hours followed by a literal 00.
            Assert.Contains(string.Format("10.0.0.2 - - [{0:d/MMM/yyyy:HH:mm:ss zz00}] ", new DateTime(2024, 1, 1, 11, 0, 0, DateTimeKind.Utc).ToLocalTime()), ncsa);
            Assert.Contains("] \"GET /about.htm -\" 200 500", ncsa);

            // IIS logs hold the server's local time, as the IIS import reads them.
            string iis = export("2024-01-01", "iis");
            // The about.htm request is expected with its local date and time in IIS field order.
            Assert.Contains(string.Format("10.0.0.1, -, {0:M/d/yy, HH:mm:ss}, -, -, -, 0, 0, 500, 200, 0, GET, /about.htm, ,", new DateTime(2024, 1, 1, 10, 0, 5, DateTimeKind.Utc).ToLocalTime()), iis);
        }
    }
}
