using System;

namespace EvbeDex.Ftp.Exceptions
{
	/// <summary>
	/// A reply other than the one a step expects; the session turns it into a command failure.
	/// </summary>
	public class FtpReplyException : Exception
	{
		public readonly FtpControlState State;
		public readonly FtpReply Reply;

		public FtpReplyException(FtpControlState state, FtpReply reply) : base(reply.ToString())
		{
			State = state;
			Reply = reply;
		}
	}
}
