using System;

namespace EnterpriseDT.Net.Ftp.Script
{	
	/// <summary>An FTP command that changes the current remote directory.</summary>
	class CdCommand : ScriptCommand
	{
		/// <summary>
		/// Synchronous execution
		/// </summary>
		public override CommandResult Execute(ScriptEngine engine, ExFTPConnection ftp, String command, String args)
		{
			// The argument goes to the server unchanged. If the change fails, the exception
			// propagates and the success result is not returned.
			ftp.ServerDirectory = args;
			return new CommandResult("Successfully changed directory to '" + args + "'", "cd successful");
		} // End of "Execute"
		
		/// <summary>
		/// Returns the help message to be displayed
		/// </summary>
		/// <returns>Help message string</returns>
		public override String HelpMessage()
		{
			return "cd - change the current remote working directory to the supplied remotedir.";
		}
	} // End of "CdCommand"
}
