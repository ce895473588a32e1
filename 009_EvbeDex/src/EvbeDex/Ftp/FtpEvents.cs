/*
 * Declares the steps of an FTP session, the argument classes its events carry and the delegate
 * types of those events. The session raises a failure with the step that failed and the reply,
 * where a broken connection shows as code 5000.
 */
namespace EvbeDex.Ftp
{
	/// <summary>
	/// The step of the session a command belongs to; a failure names the step that failed.
	/// </summary>
	public enum FtpControlState
	{
		Connect,
		LoginExecuteUser,
		LoginExecutePass,
		ChangeWorkingDirectory,
		/// <summary>
		/// List and retrieve each have a passive and an active step, chosen by the session's
		/// usePassiveMode.
		/// </summary>
		ListDataConnectionPassive,
		ListDataConnectionActive,
		RetrDataConnectionPassive,
		RetrDataConnectionActive,
		Quit
	}

	public class FtpClientListEventArgs
	{
		/// <summary>
		/// Non-empty lines of the LIST output, unparsed.
		/// </summary>
		public string[] listLines;

		public FtpClientListEventArgs(string[] listLines)
		{
			this.listLines = listLines;
		}
	}

	public class FtpClientRetrEventArgs
	{
		public string destinationFilePath;

		public FtpClientRetrEventArgs(string destinationFilePath)
		{
			this.destinationFilePath = destinationFilePath;
		}
	}

	public class FtpClientCommandFailureEventArgs
	{
		/// <summary>
		/// The step that was running when the reply or error came.
		/// </summary>
		public FtpControlState failedCommand;
		public FtpReply reply;

		public FtpClientCommandFailureEventArgs(FtpControlState failedCommand, FtpReply reply)
		{
			this.failedCommand = failedCommand;
			this.reply = reply;
		}
	}

	public class FtpClientConnectionFailureEventArgs
	{
		public string message;

		public FtpClientConnectionFailureEventArgs(string message)
		{
			this.message = message;
		}
	}

	public delegate void dlgFtpClientCommandSent(string commandText);
	public delegate void dlgFtpLog(string logText);
	public delegate void dlgFtpClientReplyReceived(FtpReply ftpReply);
	public delegate void dlgFtpClientSessionClosed();
	public delegate void dlgFtpClientConnectionCompleted();
	public delegate void dlgFtpClientLoginCompleted();
	public delegate void dlgFtpClientListCompleted(FtpClientListEventArgs args);
	public delegate void dlgFtpClientRetrCompleted(FtpClientRetrEventArgs args);
	public delegate void dlgFtpClientChangeDirectoryCompleted();
	public delegate void dlgFtpClientCommandFailed(FtpClientCommandFailureEventArgs args);
	public delegate void dlgFtpClientConnectionFailed(FtpClientConnectionFailureEventArgs args);
}
