/*
 * Lists the entries of one FTP directory by driving an event-based FTP control session, while the
 * calling thread waits for it to finish. GetDirectoryElements wires up the handlers and connects.
 * The handlers then chain connect, login, an optional directory change and a list command. The
 * list handler turns each parsed line into an FtpResource or FtpDirectory and sends quit. The
 * session-closed, connection-failed and command-failed handlers set _finished, which ends the
 * caller's polling loop; if none of them fires in about 30 seconds, the caller quits itself and
 * returns what it has.
 */
namespace SSWeb.Admin.Popups
{
    using System;
    using System.Collections.Generic;
    using System.Threading;

    using EvbeDex.Ftp; using EvbeDex.Common.FTP;

    public class FtpResourceRetriever
    {
        /// <summary>
        /// Filled only by the list handler; GetDirectoryElements returns a copy of it as an array.
        /// </summary>
        private readonly List<FtpResource> _ftpResourceList = new List<FtpResource>();

        private readonly FtpSessionSettings _ftpSettings = new FtpSessionSettings();

        /// <summary>
        /// Set to true only when a listing arrives, so it stays false after a failed connection or
        /// a timeout.
        /// </summary>
        public bool Success;

        /// <summary>
        /// Set by the session-closed and failure handlers and polled by GetDirectoryElements to
        /// know when to return.
        /// </summary>
        private bool _finished;

        private FtpControlSession _ftpClient;

        /// <summary>
        /// Keeps quit from being sent again once the list handler, a command failure or the timeout
        /// has already sent it.
        /// </summary>
        private bool _quitGiven;

        public FtpResourceRetriever(string serverAddress, int port, string userName, string password, string directory)
        {
            _ftpSettings = new FtpSessionSettings
                { serverAddress = serverAddress, port = port, username = userName, password = password, ftpDirectory = directory };
        }

        public FtpResource[] GetDirectoryElements()
        {
            // Each command may take up to two minutes, which is longer than the caller's 30-second
            // wait.
            _ftpClient = new FtpControlSession(_ftpSettings) { CommandTimeOut = new TimeSpan(0, 2, 0) };
            _ftpClient.evtCommandFailed += OnFtpClientCommandFailed;
            _ftpClient.evtConnected += OnFtpClientConnected;
            _ftpClient.evtConnectionFailed += OnFtpClientConnectionFailed;
            _ftpClient.evtDirectoryChanged += OnFtpClientDirectoryChanged;
            _ftpClient.evtListReceived += OnFtpClientListReceived;
            _ftpClient.evtLoggedIn += OnFtpClientLoggedIn;
            _ftpClient.evtSessionClosed += OnFtpClientSessionClosed;
            _ftpClient.Connect();

            // Polls every 100 ms for at most 300 rounds, so the caller waits about 30 seconds in
            // all (300 × 100 ms).
            var nTimeout = 0;
            while (!_finished)
            {
                Thread.Sleep(100);
                if (++nTimeout >= 300)
                    break;
            }

            // On timeout, quit is sent here; the returned list may be partial or empty.
            if (!_finished)
                Quit();

            // Returns an empty array, not null, when nothing was listed.
            return _ftpResourceList.ToArray();
        }

        /// <summary>
        /// Exceptions from the session's Quit are swallowed, and the flag is set even after a
        /// throw, so quit is never retried.
        /// </summary>
        private void Quit()
        {
            try
            {
                if (!_quitGiven)
                    _ftpClient.Quit();
            }
            catch
            {
                //Swallow
            }

            _quitGiven = true;
        }

        private void OnFtpClientConnected()
        {
            // Login is only started once the connected event fires.
            _ftpClient.Login();
        }

        private void OnFtpClientLoggedIn()
        {
            // Trimming means a whitespace-only directory counts as none, and the current directory
            // is listed. The path building below uses the untrimmed setting.
            string initialDirectory = _ftpSettings.ftpDirectory.Trim();
            if (initialDirectory.Length > 0)
                _ftpClient.ChangeWorkingDirectory(initialDirectory);
            else
                _ftpClient.List();
        }

        private void OnFtpClientDirectoryChanged()
        {
            _ftpClient.List();
        }

        private void OnFtpClientListReceived(FtpClientListEventArgs args)
        {
            // Set before any line is parsed, so a listing with no usable lines still counts as a
            // success.
            Success = true;
            // Keys are lower-cased names, so entries that differ only in case are added once, and
            // the first one wins.
            var ReturnedDirectories = new Dictionary<string, int>();

            foreach (string line in args.listLines)
            {
                try
                {
                    var info = new FtpFileInfo();
                    // A line that fails to parse throws, and the catch below skips it.
                    info.Parse(line);

                    // Entries for the directory itself and its parent are not reported.
                    if (info.FileName == "." || info.FileName == ".." || info.FileName == "...")
                        continue;

                    // Example: directory "/pub" gives "/pub/" + "a.txt" = "/pub/a.txt". Directory
                    // "/pub/" first becomes "/pub//" and then "/pub/", so the name is joined with
                    // a single slash.
                    string tempFile = (_ftpSettings.ftpDirectory + "/").Replace("//", "/") + info.FileName;
                    if (tempFile.StartsWith(_ftpSettings.ftpDirectory) && (tempFile.Length > _ftpSettings.ftpDirectory.Length))
                    {
                        //We want to parse the directory out of the string and store it. Here we find out if we already have this stored
                        string strippedoff = tempFile.Substring(_ftpSettings.ftpDirectory.Length);
                        // Drops the one separator left after the directory prefix, so the first
                        // segment is the entry name itself.
                        if (strippedoff.StartsWith("/") || strippedoff.StartsWith("\\"))
                            strippedoff = strippedoff.Length == 1 ? "" : strippedoff.Substring(1);
                        // Splits into at most two parts, so components[0] is the first path
                        // segment.
                        string[] components = strippedoff.Split(new[] { '/', '\\' }, 2);

                        // The check uses the first segment while the stored key uses the file
                        // name. For a plain name both give the same lower-cased string.
                        if (!ReturnedDirectories.ContainsKey(components[0].ToLowerInvariant()))
                        {
                            ReturnedDirectories[info.FileName.ToLowerInvariant()] = 1;
                            // Directory entries become FtpDirectory instances and all others plain
                            // FtpResource instances.
                            FtpResource ftpResource = info.IsDirectory ? new FtpDirectory() : new FtpResource();
                            ftpResource.Name = info.FileName;
                            ftpResource.FullPath = (_ftpSettings.ftpDirectory + "/").Replace("//", "/") + info.FileName;
                            _ftpResourceList.Add(ftpResource);
                        }
                    }
                }
                catch
                {
                    //Swallow
                }
            }

            // Only one listing is wanted, so quit follows it at once. The session-closed event
            // that follows ends the caller's wait.
            Quit();
        }

        private void OnFtpClientSessionClosed()
        {
            _finished = true;
        }

        private void OnFtpClientConnectionFailed(FtpClientConnectionFailureEventArgs args)
        {
            _finished = true;
        }

        private void OnFtpClientCommandFailed(FtpClientCommandFailureEventArgs args)
        {
            // Sets _finished before quitting, so the caller stops waiting even if no close event
            // follows.
            _finished = true;
            Quit();
        }
    }
}
