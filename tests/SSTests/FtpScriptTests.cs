/*
 * Runs an FTP script engine against a real FTP server that is started once for the test class on a
 * free local port and serves a fresh temporary folder. PyFtpServer builds that folder tree before
 * starting the server, gives each test a new anonymous connection, and on disposal stops the
 * process before deleting the folder. One test checks that a script downloads the files a wildcard
 * matches and then deletes one on the server. The other checks that a failing command ends the
 * script and reports the FTP error.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using EnterpriseDT.Net.Ftp;
using EnterpriseDT.Net.Ftp.Script;
using Xunit;

namespace SSTests
{
    // pyftpdlib on a free port of 127.0.0.1, serving a temporary folder, for the tests of this class.
    public class PyFtpServer : IDisposable
    {
        /// <summary>
        /// Unique for each fixture, so runs never share a folder; the server serves "srv" under it,
        /// and the download test makes "local" beside it.
        /// </summary>
        public readonly string Root = Path.Combine(Path.GetTempPath(), "ftpscript-" + Guid.NewGuid().ToString("N"));
        public readonly int Port;
        private readonly Process process;

        public PyFtpServer()
        {
            // The served logs folder is where the download test puts its files and where the
            // script changes directory.
            Directory.CreateDirectory(Path.Combine(Root, "srv", "logs"));
            Port = EvbeDexEventsFtpTests.FreePort();
            // -w grants write access, which the script's delete needs, and -d makes srv the server
            // root, so the script's "cd logs" ends up in /logs.
            process = EvbeDexEventsFtpTests.StartPeer("-m pyftpdlib -i 127.0.0.1 -p " + Port + " -w -d " + Path.Combine(Root, "srv"), Port);
        }

        public ExFTPConnection Connection()
        {
            return new ExFTPConnection { ServerAddress = "127.0.0.1", ServerPort = Port, UserName = "anonymous", Password = "guest" };
        }

        public void Dispose()
        {
            // Waiting for the killed server to exit before the recursive delete lets it release
            // the served folder first.
            process.Kill();
            process.WaitForExit();
            Directory.Delete(Root, true);
        }
    }

    public class FtpScriptTests : IClassFixture<PyFtpServer>
    {
        private readonly PyFtpServer server;

        public FtpScriptTests(PyFtpServer server)
        {
            this.server = server;
        }

        [Fact]
        public void ScriptDownloadsMatchingFilesAndDeletesOne()
        {
            string logs = Path.Combine(server.Root, "srv", "logs"), local = Path.Combine(server.Root, "local");
            Directory.CreateDirectory(local);
            File.WriteAllText(Path.Combine(logs, "ex1.log"), "one");
            File.WriteAllText(Path.Combine(logs, "ex2.log"), "two");
            File.WriteAllText(Path.Combine(logs, "ex10.txt"), "other");
            var output = new StringWriter();
            using (ExFTPConnection ftp = server.Connection())
            {
                var engine = new ScriptEngine(ftp) { LocalDir = local };
                // ex?.log matches ex1.log and ex2.log but not ex10.txt, and ex1.log is deleted on
                // the server only after mget has fetched it.
                ScriptResult result = engine.ExecuteScript("cd logs\npwd\nbinary\nmget ex?.log\ndelete ex1.log", output);
                Assert.Null(result.LastException);
            }
            Assert.Contains("/logs", output.ToString());
            string[] downloaded = Array.ConvertAll(Directory.GetFiles(local), Path.GetFileName);
            Array.Sort(downloaded);
            Assert.Equal(new[] { "ex1.log", "ex2.log" }, downloaded);
            Assert.Equal("two", File.ReadAllText(Path.Combine(local, "ex2.log")));
            Assert.False(File.Exists(Path.Combine(logs, "ex1.log")));
        }

        [Fact]
        public void FailingCommandEndsTheScript()
        {
            var output = new StringWriter();
            using (ExFTPConnection ftp = server.Connection())
            {
                // The server answers 550 for the missing folder. ForceScriptExit shows the script
                // stops there, so pwd never runs and the output holds only the Error line.
                ScriptResult result = new ScriptEngine(ftp).ExecuteScript("cd nowhere\npwd", output);
                Assert.IsType<FTPException>(result.LastException);
                Assert.True(result.ForceScriptExit);
                Assert.Equal("550", result.LastFTPReply.ReplyCode);
            }
            Assert.StartsWith("Error:", Assert.Single(output.ToString().Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries)));
        }
    }
}
