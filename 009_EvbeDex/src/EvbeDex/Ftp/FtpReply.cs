namespace EvbeDex.Ftp
{
	/// <summary>
	/// A server reply: its code and every line of it. Code 5000 stands for a connection that
	/// closed or failed before a reply came.
	/// </summary>
	public class FtpReply
	{
		public int replyCode;
		public string[] replyLines;

		public FtpReply(int replyCode, params string[] replyLines)
		{
			this.replyCode = replyCode;
			this.replyLines = replyLines;
		}

		public override string ToString()
		{
			return string.Join("\r\n", replyLines);
		}
	}
}
