// Stand-in for nsoftware.IPWorks.Ftp and FtpDirListEventArgs (outside assembly nsoftware.IPWorks),
// written from the callers in this tree; the FTP work is handed on to FluentFTP.
// ListDirectoryLong raises OnDirList once for each line of the server's LIST answer.
using System;
using FluentFTP;

namespace nsoftware.IPWorks
{
    public class FtpDirListEventArgs : EventArgs
    {
        public FtpDirListEventArgs(string dirEntry)
        {
            DirEntry = dirEntry;
        }

        /// <summary>The directory listing line as the server sent it.</summary>
        public string DirEntry { get; private set; }
    }

    public class Ftp : IDisposable
    {
        public delegate void OnDirListHandler(object sender, FtpDirListEventArgs e);

        public event OnDirListHandler OnDirList;

        private FtpClient _client;

        public Ftp()
        {
            RemotePort = 21;
        }

        public string RemoteHost { get; set; }

        public int RemotePort { get; set; }

        public string User { get; set; }

        public string Password { get; set; }

        /// <summary>The server's current directory; setting it changes directory.</summary>
        public string RemotePath
        {
            get { return Client.GetWorkingDirectory(); }
            set { Client.SetWorkingDirectory(value); }
        }

        private FtpClient Client
        {
            get
            {
                if (_client == null || !_client.IsConnected)
                    throw new InvalidOperationException("Not logged on to an FTP server.");
                return _client;
            }
        }

        public void Logon()
        {
            Logoff();
            _client = new FtpClient(RemoteHost, User, Password, RemotePort);
            _client.Connect();
        }

        public void ListDirectoryLong()
        {
            foreach (FtpListItem item in Client.GetListing(Client.GetWorkingDirectory(), FtpListOption.ForceList | FtpListOption.NoPath))
                if (OnDirList != null && !string.IsNullOrEmpty(item.Input))
                    OnDirList(this, new FtpDirListEventArgs(item.Input));
        }

        public void Logoff()
        {
            if (_client == null)
                return;
            try
            {
                if (_client.IsConnected)
                    _client.Disconnect();
            }
            finally
            {
                _client.Dispose();
                _client = null;
            }
        }

        public void Dispose()
        {
            Logoff();
        }
    }
}
