/*
 * Connection and login settings for a session: port 21 and passive mode unless changed.
 */
namespace EvbeDex.Ftp
{
	public class FtpSessionSettings
	{
		public string serverAddress = "";
		public int port = 21;
		public string username = "";
		public string password = "";
		public bool usePassiveMode = true;
		public string ftpDirectory = "";
	}
}
