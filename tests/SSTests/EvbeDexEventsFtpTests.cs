/*
 * Runs the EvbeDex FTP client, event manager, hook serializer and mail sender against real peers.
 * pyftpdlib and aiosmtpd are started as Python processes on free loopback ports, and StartPeer
 * waits until each accepts connections. The FTP tests drive FtpControlSession by chaining its
 * events: each completed step starts the next, and a ManualResetEvent marks the end. The event
 * tests build an EventManager with registered actions and events, fire it and check which hooks
 * ran; one saves hooks to an XML file and reloads them. Each started peer is killed in a finally
 * block.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using EvbeDex.Common.FTP;
using EvbeDex.Common.MAIL;
using EvbeDex.Events;
using EvbeDex.Ftp;
using Xunit;

namespace SSTests
{
    public class EvbeDexEventsFtpTests
    {
        // Debian's python3 holds python3-pyftpdlib and python3-aiosmtpd.
        private static readonly string Python = File.Exists("/usr/bin/python3") ? "/usr/bin/python3" : "python3";

        /// <summary>
        /// Binding to port 0 lets the system pick a free port, which is read and then released for
        /// the peer to use.
        /// </summary>
        internal static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        /// <summary>
        /// Starts a Python peer (pyftpdlib, aiosmtpd) and waits until it listens on the port.
        /// </summary>
        internal static Process StartPeer(string arguments, int port)
        {
            // Python's -u flag turns off output buffering, so a peer's printed text reaches the
            // redirected stream as it happens.
            var info = new ProcessStartInfo(Python, "-u " + arguments) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            var process = Process.Start(info);
            // The peer logs each command: its log is read, so that a full pipe never stops it.
            process.ErrorDataReceived += (s, e) => { };
            process.BeginErrorReadLine();
            // Tries to connect up to 100 times, 100 ms apart, about ten seconds in all. The first
            // accepted probe connection is closed at once and the process returned.
            for (int i = 0; i < 100; i++)
            {
                try
                {
                    using (new TcpClient("127.0.0.1", port)) return process;
                }
                catch (SocketException)
                {
                    Thread.Sleep(100);
                }
            }
            // If the peer never listened, its process is killed before the exception.
            process.Kill();
            throw new Exception("peer did not start: " + arguments);
        }

        private static string TempDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), "evbedex_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        private static FtpControlSession Session(int port)
        {
            return new FtpControlSession(new FtpSessionSettings { serverAddress = "127.0.0.1", port = port, username = "anonymous", password = "a@b.c" });
        }

        [Fact]
        public void FtpSessionListsDownloadsAndResumesALogFile()
        {
            string root = TempDir(), local = TempDir();
            Directory.CreateDirectory(Path.Combine(root, "logs"));
            // Over 70000 characters plus a newline-joined tail, so the transfer takes many reads.
            string content = string.Join("\n", new string('x', 70000), "line two", "line three");
            File.WriteAllText(Path.Combine(root, "logs", "ex230101.log"), content);
            int port = FreePort();
            var server = StartPeer("-m pyftpdlib -i 127.0.0.1 -p " + port + " -d " + root, port);
            try
            {
                var ftp = Session(port);
                var files = new List<FtpFileInfo>();
                var done = new ManualResetEvent(false);
                string dest = Path.Combine(local, "ex230101.log"), resumed = Path.Combine(local, "resumed.tmp");
                // Each handler issues the next command: connect, login, CWD logs, LIST, RETR, RETR
                // at an offset, then QUIT. The test thread only waits on done.
                ftp.evtConnected += () => ftp.Login();
                ftp.evtLoggedIn += () => ftp.ChangeWorkingDirectory("logs");
                ftp.evtDirectoryChanged += () => ftp.List();
                ftp.evtListReceived += args =>
                {
                    foreach (string line in args.listLines)
                    {
                        var info = new FtpFileInfo();
                        info.Parse(line);
                        files.Add(info);
                    }
                    // Every listing line is parsed, then the first file is fetched in full from
                    // offset 0.
                    ftp.Retrieve(dest, files[0].FileName, 0);
                };
                ftp.evtRetrCompleted += args =>
                {
                    // The first completed download starts the resumed one, and the second
                    // completion quits.
                    if (args.destinationFilePath == dest)
                    {
                        // Resume as SiteFtpProcessor does: keep the local copy up to a 1 kB boundary.
                        File.WriteAllText(resumed, content.Substring(0, 2048) + "garbage");
                        // Retrieval resumes at byte 2048, so the "garbage" after the kept part
                        // must be gone: the resumed file is asserted equal to the content.
                        ftp.Retrieve(resumed, files[0].FileName, 2048);
                    }
                    else
                    {
                        ftp.Quit();
                    }
                };
                ftp.evtSessionClosed += () => done.Set();
                // A failed command also releases the wait, so a failure leads to the asserts below
                // instead of the full 30 s timeout.
                ftp.evtCommandFailed += args => done.Set();
                ftp.Connect();

                Assert.True(done.WaitOne(30000));
                Assert.True(ftp.IsClosed);
                Assert.Single(files);
                Assert.Equal("ex230101.log", files[0].FileName);
                // The content is plain ASCII, so its character count equals the listed byte size.
                Assert.Equal(content.Length, files[0].FileSize);
                Assert.False(files[0].IsDirectory);
                Assert.Equal(content, File.ReadAllText(dest));
                Assert.Equal(content, File.ReadAllText(resumed));
            }
            finally
            {
                server.Kill();
                Directory.Delete(root, true);
                Directory.Delete(local, true);
            }
        }

        [Fact]
        public void FtpSessionReportsMissingDirectoryAndRefusedConnection()
        {
            string root = TempDir();
            int port = FreePort();
            var server = StartPeer("-m pyftpdlib -i 127.0.0.1 -p " + port + " -d " + root, port);
            try
            {
                var ftp = Session(port);
                FtpClientCommandFailureEventArgs failure = null;
                var done = new ManualResetEvent(false);
                ftp.evtConnected += () => ftp.Login();
                ftp.evtLoggedIn += () => ftp.ChangeWorkingDirectory("nosuchdir");
                // The failure is kept and the session quit, so evtSessionClosed follows and
                // releases the wait.
                ftp.evtCommandFailed += args => { failure = args; ftp.Quit(); };
                ftp.evtSessionClosed += () => done.Set();
                ftp.Connect();
                Assert.True(done.WaitOne(30000));
                Assert.Equal(FtpControlState.ChangeWorkingDirectory, failure.failedCommand);
                // 550 is the FTP reply for a file or directory that is unavailable.
                Assert.Equal(550, failure.reply.replyCode);
            }
            finally
            {
                server.Kill();
                Directory.Delete(root, true);
            }

            // Nothing listens on this fresh port, so Connect raises evtConnectionFailed and the
            // session then reports closed.
            var refused = Session(FreePort());
            var failed = new ManualResetEvent(false);
            refused.evtConnectionFailed += args => failed.Set();
            refused.Connect();
            Assert.True(failed.WaitOne(30000));
            Assert.True(refused.IsClosed);
        }

        [Fact]
        public void FtpFileInfoParsesUnixAndDosListingsAndSortsByDate()
        {
            var unix = new FtpFileInfo();
            // Unix listing: the size is in the fifth column, the date carries a year and the name
            // comes last.
            unix.Parse("-rw-r--r--   1 owner group     1234 Mar 05  2021 ex210305.log");
            Assert.Equal("ex210305.log", unix.FileName);
            Assert.Equal(1234, unix.FileSize);
            Assert.Equal(new DateTime(2021, 3, 5), unix.FileDate);

            var dir = new FtpFileInfo();
            // A leading d marks a directory; this line shows a time in place of the year.
            dir.Parse("drwxr-xr-x   2 owner group     4096 Jan 12 10:22 W3SVC1");
            Assert.True(dir.IsDirectory);

            var dos = new FtpFileInfo();
            // DOS listing: an MM-dd-yy date and a 12-hour time, so 09:15PM becomes 21:15.
            dos.Parse("03-04-21  09:15PM                 2048 ex210304.log");
            Assert.Equal(new DateTime(2021, 3, 4, 21, 15, 0), dos.FileDate);
            Assert.Equal(2048, dos.FileSize);

            var dosDir = new FtpFileInfo();
            dosDir.Parse("03-04-21  09:15AM       <DIR>          logs");
            Assert.True(dosDir.IsDirectory);

            var list = new List<FtpFileInfo> { unix, dos };
            // Sorting puts 4 March 2021 before 5 March 2021.
            list.Sort();
            Assert.Equal("ex210304.log", list[0].FileName);
            // A summary line such as "total 12" is no file entry and throws FormatException.
            Assert.Throws<FormatException>(() => new FtpFileInfo().Parse("total 12"));
        }

        [Fact]
        public void FiredEventRunsHookActionsWithVariablesWithinConditionsAndConstraints()
        {
            var ran = new List<string>();
            // The loader callback returns an empty EventManagerHooks, and with no save callback
            // the hooks stay in memory.
            var manager = new EventManager(null, null, () => new EventManagerHooks(null));
            var alert = new EventAction("AlertAction", "@EventAction_Alert");
            alert.Inputs.Add(new ActionInput("@Subject", "alertsubject", ""));
            // The handler records the hook name and first input value, which holds the subject
            // after #folder# is replaced.
            manager.RegisterAction(alert, (hook, action, args) => ran.Add(hook.Name + ":" + action.Inputs[0].Value));
            manager.RegisterEvent(600001, new Event("FolderPermissionsInvalid", "@Name", "~Events_Cat", "", EventRequirements.Server));

            var always = manager.GetAction("AlertAction").Clone();
            always.Inputs[0].Value = "Folder #folder# is not writable";
            // The action runs at most once per constraint key within 5 minutes. The repeat with
            // site1 is skipped, while site2 runs.
            always.Constrained = true;
            always.ConstraintFrequency = TimeSpan.FromMinutes(5);
            var allDay = new EventHook { Name = "day", EventGuid = 600001 };
            allDay.SetActions(new List<EventAction> { always });
            // A Between window from 0 to one day's ticks (864000000000) is expected to admit the
            // firing, so this hook runs.
            allDay.SetConditions(new List<EventCondition> { EventCondition.ConditionFactory("evbedex.events.eventconditiontime", "@Time", "eventoccured", "0", TimeSpan.FromDays(1).Ticks.ToString(), "Between") });
            var never = new EventHook { Name = "never", EventGuid = 600001 };
            never.SetActions(new List<EventAction> { always.Clone() });
            // This hook needs folder to equal /other, but the fired folder is /data, so it never
            // runs.
            never.SetConditions(new List<EventCondition> { EventCondition.ConditionFactory("EvbeDex.Events.EventCondition", "@Folder", "folder", "/other", "", "Equals") });
            manager.HookEvent(allDay);
            manager.HookEvent(never);

            var arguments = new List<EventArgument> { new EventArgumentString("folder", "/data"), new EventArgumentString("constraintkey", "site1") };
            manager.FireEvent(600001, arguments);
            manager.FireEvent(600001, arguments);
            manager.FireEvent(600001, new List<EventArgument> { new EventArgumentString("folder", "/data"), new EventArgumentString("constraintkey", "site2") });

            // Three fires give two runs: site1 once with its repeat held back by the constraint,
            // and site2 once.
            Assert.Equal(new[] { "day:Folder /data is not writable", "day:Folder /data is not writable" }, ran);
            // A server event is offered at every level.
            Assert.Equal(new List<string> { "~Events_Cat" }, manager.GetCategories(true, false, false, new List<int>()));
            // For this Server event the category is listed whether the first flag is true or
            // false.
            Assert.Equal(new List<string> { "~Events_Cat" }, manager.GetCategories(false, false, false, new List<int>()));
        }

        [Fact]
        public void HooksSavedToDiskLoadBackWithConditionsAndActions()
        {
            string dir = TempDir();
            string file = Path.Combine(dir, "eventHooks.xml");
            EventManager manager = null;
            // manager is declared before it is assigned so the loader lambda can capture it. The
            // save callback writes hooks to eventHooks.xml, and the loader reads them back into a
            // new EventManagerHooks.
            manager = new EventManager(null, (hooks, group, defaults) => EvbeDex.Events.XmlSerializer.SerializeHooksToDisk(hooks, file), () =>
            {
                var data = new EventManagerHooks(manager);
                EvbeDex.Events.XmlSerializer.DeserializeHooksFromDisk(file, new List<int>(), ref data);
                return data;
            });
            var action = new EventAction("AlertAction", "@EventAction_Alert") { Constrained = true, ConstraintFrequency = TimeSpan.FromMinutes(15) };
            action.Inputs.Add(new ActionInput("@Owner", "alertowner", "admin", true));
            var hook = new EventHook { Name = "perm", Owner = "admin", EventGroup = "@DefaultEventGroup", EventGuid = 600001 };
            hook.SetActions(new List<EventAction> { action });
            hook.SetConditions(new List<EventCondition> { EventCondition.ConditionFactory("evbedex.events.eventconditiontime", "@Time", "eventoccured", "10", "20", "Outside") });
            manager.HookEvent(hook);

            // LoadHooks goes through the loader, so what follows comes from eventHooks.xml.
            manager.LoadHooks();
            // The owner was saved as admin and is found as ADMIN, so the owner lookup ignores
            // case.
            var loaded = manager.GetHooksByOwner("ADMIN");
            Assert.Single(loaded);
            Assert.Equal("@DefaultEventGroup", loaded[0].EventGroup);
            // The condition comes back as EventConditionTime, keyed by its field name, with its
            // second value 20.
            Assert.IsType<EventConditionTime>(loaded[0].ConditionsByKey["eventoccured"]);
            Assert.Equal(20L, loaded[0].ConditionsByKey["eventoccured"].GetValue2());
            var loadedAction = loaded[0].GetActionsClone()[0];
            // After comparing the reloaded action with the original, the frequency and the Hidden
            // flag are checked on their own.
            Assert.Equal(action, loadedAction);
            Assert.Equal(TimeSpan.FromMinutes(15), loadedAction.ConstraintFrequency);
            Assert.True(loadedAction.Inputs[0].Hidden);

            // After unhooking and reloading, the hook is gone from the file as well.
            manager.UnhookEvent(hook.Guid);
            manager.LoadHooks();
            Assert.Null(manager.GetHookByGuid(hook.Guid));
            Directory.Delete(dir, true);
        }

        [Fact]
        public void QuickMailSendsThroughSmtpServer()
        {
            int port = FreePort();
            var server = StartPeer("-m aiosmtpd -n -l 127.0.0.1:" + port, port);
            try
            {
                // Host and port are passed in one string.
                QuickMail.Send("127.0.0.1:" + port, "svc@example.com", "admin@example.com", "RalveLia error", "Disk full", 30);
            }
            finally
            {
                // Waiting half a second lets the peer print the message before it is killed.
                Thread.Sleep(500);
                server.Kill();
            }
            // Read after the kill, the peer's output holds the received subject header and body.
            string output = server.StandardOutput.ReadToEnd();
            Assert.Contains("Subject: RalveLia error", output);
            Assert.Contains("Disk full", output);
        }
    }
}
