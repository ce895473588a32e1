using System;

namespace EnterpriseDT.Net.Ftp.Script
{	
	/// <summary>An FTP command that changes the remote directory one level up i.e. the parent of the current remote directory.</summary>
	class CdUpCommand : ScriptCommand
	{
		/// <summary>
		/// Synchronous execution
		/// </summary>
		public override CommandResult Execute(ScriptEngine engine, ExFTPConnection ftp, String command, String args)
		{			
			// Arguments are ignored. If the server refuses, the exception propagates before the
			// success result is built.
			ftp.ChangeWorkingDirectoryUp();
			return new CommandResult("cdup successful", "cdup successful");
		}
		
		/// <summary>
		/// Returns the help message to be displayed
		/// </summary>
		/// <returns>Help message string</returns>
		public override String HelpMessage()
		{
			return "cdup - change the current remote working directory to the parent directory.";
		}
	} // End of "CdUpCommand"
}
