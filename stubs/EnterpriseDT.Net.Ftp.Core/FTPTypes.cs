// Stand-ins for the FTP types of the EnterpriseDT.Net.Ftp core that the shipped files use; the
// core is not shipped as source.
using System;

namespace EnterpriseDT.Net.Ftp
{
	public enum FTPTransferType
	{
		ASCII,
		BINARY
	}

	public class FTPReply
	{
		private string replyCode;
		private string replyText;

		public FTPReply(string replyCode, string replyText)
		{
			this.replyCode = replyCode;
			this.replyText = replyText;
		}

		public string ReplyCode
		{
			get { return replyCode; }
		}

		public string ReplyText
		{
			get { return replyText; }
		}
	}

	[Serializable]
	public class FTPException : Exception
	{
		/// <summary>
		/// Only a message is kept. The library's FTPException also exposes the server's reply code
		/// through a ReplyCode property, which this stub lacks.
		/// </summary>
		public FTPException(string message) : base(message)
		{
		}
	}

	public class FTPMessageEventArgs : EventArgs
	{
		private string message;

		public FTPMessageEventArgs(string message)
		{
			this.message = message;
		}

		public string Message
		{
			get { return message; }
		}
	}

	public class FTPCancelableEventArgs : EventArgs
	{
		private bool canBeCancelled;
		private bool cancel;
		private Exception exception;

		public FTPCancelableEventArgs(bool canBeCancelled, bool cancel, Exception ex)
		{
			this.canBeCancelled = canBeCancelled;
			this.cancel = cancel;
			this.exception = ex;
		}

		public bool CanBeCancelled
		{
			get { return canBeCancelled; }
		}

		public bool Cancel
		{
			get { return cancel; }
			set { cancel = value; }
		}

		public Exception Exception
		{
			get { return exception; }
		}
	}

	public class FTPFile
	{
		private string name;
		private long size;
		private bool dir;
		private DateTime lastModified;

		public FTPFile(string name, long size, bool dir, DateTime lastModified)
		{
			this.name = name;
			this.size = size;
			this.dir = dir;
			this.lastModified = lastModified;
		}

		public string Name
		{
			get { return name; }
		}

		public long Size
		{
			get { return size; }
		}

		public bool Dir
		{
			get { return dir; }
		}

		public DateTime LastModified
		{
			get { return lastModified; }
		}
	}

	/// <summary>Statistics of a directory synchronization.</summary>
	public class FTPSyncResults
	{
	}
}
