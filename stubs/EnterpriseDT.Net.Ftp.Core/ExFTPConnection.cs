// Stand-in for ExFTPConnection, the FTP connection of the EnterpriseDT.Net.Ftp core, which is not
// shipped as source. It hands the FTP work on to FluentFTP.
using System;
using System.IO;
using System.Net;
using System.Text.RegularExpressions;
using FluentFTP;

namespace EnterpriseDT.Net.Ftp
{
	public delegate void FTPMessageHandler(object sender, FTPMessageEventArgs e);

	public class ExFTPConnection : IDisposable
	{
		private FtpClient client = new FtpClient();
		private FTPTransferType transferType = FTPTransferType.BINARY;

		/// <summary>Raised for each command sent to the server.</summary>
		public event FTPMessageHandler CommandSent;

		/// <summary>Raised for each reply received from the server.</summary>
		public event FTPMessageHandler ReplyReceived;

		public ExFTPConnection()
		{
			client.LegacyLogger = Log;
		}

		public string ServerAddress
		{
			get { return client.Host; }
			set { client.Host = value; }
		}

		public int ServerPort
		{
			get { return client.Port; }
			set { client.Port = value; }
		}

		public string UserName
		{
			get { return client.Credentials.UserName; }
			set { client.Credentials = new NetworkCredential(value, Password); }
		}

		public string Password
		{
			get { return client.Credentials.Password; }
			set { client.Credentials = new NetworkCredential(UserName, value); }
		}

		public bool IsConnected
		{
			get { return client.IsConnected; }
		}

		public FTPReply LastReply
		{
			get { return client.LastReply.Code == null ? null : new FTPReply(client.LastReply.Code, client.LastReply.Message); }
		}

		public FTPTransferType TransferType
		{
			get { return transferType; }
			set
			{
				transferType = value;
				FtpDataType type = value == FTPTransferType.BINARY ? FtpDataType.Binary : FtpDataType.ASCII;
				client.Config.UploadDataType = type;
				client.Config.DownloadDataType = type;
			}
		}

		public string ServerDirectory
		{
			get { return Run(() => client.GetWorkingDirectory()); }
			set { Run(() => { client.SetWorkingDirectory(value); return true; }); }
		}

		public void Connect()
		{
			Run(() => { client.Connect(); return true; });
		}

		public void Close()
		{
			client.Disconnect();
		}

		public void Dispose()
		{
			client.Dispose();
		}

		public void ChangeWorkingDirectoryUp()
		{
			InvokeFTPCommand("CDUP", new string[] { "200", "250" });
		}

		public void DeleteFile(string remoteFile)
		{
			Run(() => { client.DeleteFile(remoteFile); return true; });
		}

		public void DeleteDirectory(string remoteDir)
		{
			InvokeFTPCommand("RMD " + remoteDir, new string[] { "250" });
		}

		/// <summary>Sends a command; a reply whose code is not among validCodes (when given) throws.</summary>
		public FTPReply InvokeFTPCommand(string command, string[] validCodes)
		{
			FtpReply reply = Run(() => client.Execute(command));
			if (validCodes != null && Array.IndexOf(validCodes, reply.Code) < 0)
				throw new FTPException(reply.Code + " " + reply.Message);
			return new FTPReply(reply.Code, reply.Message);
		}

		/// <summary>Downloads the files of the current remote directory that match the wildcard into localDir.</summary>
		public void DownloadMultiple(string localDir, string wildcard)
		{
			Regex match = WildcardRegex(wildcard);
			foreach (FtpListItem item in Run(() => client.GetListing()))
			{
				if (item.Type != FtpObjectType.File || !match.IsMatch(item.Name))
					continue;
				if (Run(() => client.DownloadFile(Path.Combine(localDir, item.Name), item.Name)) == FtpStatus.Failed)
					throw new FTPException("Download of " + item.Name + " failed");
			}
		}

		/// <summary>Uploads the files of localDir that match the wildcard into the current remote directory.</summary>
		public void UploadMultiple(string localDir, string wildcard)
		{
			Regex match = WildcardRegex(wildcard);
			foreach (string file in Directory.GetFiles(localDir))
			{
				string name = Path.GetFileName(file);
				if (match.IsMatch(name) && Run(() => client.UploadFile(file, name)) == FtpStatus.Failed)
					throw new FTPException("Upload of " + name + " failed");
			}
		}

		private static Regex WildcardRegex(string wildcard)
		{
			return new Regex("^" + Regex.Escape(wildcard).Replace("\\*", ".*").Replace("\\?", ".") + "$");
		}

		private static T Run<T>(Func<T> action)
		{
			try
			{
				return action();
			}
			catch (FluentFTP.Exceptions.FtpException e)
			{
				throw new FTPException(e.InnerException != null ? e.InnerException.Message : e.Message);
			}
		}

		/// <summary>FluentFTP's log lines: "Command:" ones are commands sent, "Response:" ones replies.</summary>
		private void Log(FtpTraceLevel level, string message)
		{
			if (message.StartsWith("Command:"))
				Raise(CommandSent, message.Substring(8).Trim());
			else if (message.StartsWith("Response:"))
				Raise(ReplyReceived, message.Substring(9).Trim().Replace("\nResponse: ", "\n "));
		}

		private void Raise(FTPMessageHandler handler, string message)
		{
			if (handler != null)
				handler(this, new FTPMessageEventArgs(message));
		}
	}
}
