using System;

namespace EnterpriseDT.Net.Ftp.Script
{	
	/// <summary>An FTP command that downloads multiple remote files matching a (wildcard) filter from the current remote working directory to the local current working directory.</summary>
	class MGetCommand : ScriptCommand
	{
		/// <summary>
		/// Synchronous execution
		/// </summary>
		public override CommandResult Execute(ScriptEngine engine, ExFTPConnection ftp, String command, String args)
		{
			// Files are written into engine.LocalDir as it is when this command runs. Changing the
			// local directory earlier in the script redirects the download.
			try
			{
				ftp.DownloadMultiple(engine.LocalDir, args);
				CommandResult result = new CommandResult(
					"Successfully downloaded "+args
					+" + files into "+engine.LocalDir, "Successfully downloaded files");
				return result;
			}
			catch (System.FormatException e)
			{
				// A FormatException is rethrown as an FTPException carrying only its message, so
				// callers that handle FTP errors also catch it. The original stack trace is not
				// kept.
				throw new FTPException(e.Message);
			} // end of catch
		} // End of "Execute"
		
		/// <summary>
		/// Returns the help message to be displayed
		/// </summary>
		/// <returns>Help message string</returns>
		public override String HelpMessage()
		{
			return "mget - Download multiple local files that match the wildcard in the current remote working directory to the current local working directory. Wildcards supported are '?' for a single matching character, and '*' for multiple matching characters.";
		}
	} // End of "MGetCommand"
}
