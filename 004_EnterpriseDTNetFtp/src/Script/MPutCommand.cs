using System;

namespace EnterpriseDT.Net.Ftp.Script
{	
	/// <summary>An FTP command that uploads multiple local files matching a (wildcard) filter in the current local working directory to the current remote working directory.</summary>
	class MPutCommand : ScriptCommand
	{
		/// <summary>
		/// Synchronous execution
		/// </summary>
		public override CommandResult Execute(ScriptEngine engine, ExFTPConnection ftp, String command, String args)
		{
			
			// Matching local files are taken from engine.LocalDir. Unlike mget, exceptions here
			// reach the caller unchanged, with no FormatException translation.
			ftp.UploadMultiple(engine.LocalDir, args);
			CommandResult result = new CommandResult("Successfully uploaded "
				+args+" + files into the current remote dir", "Successfully uploaded files");
			return result;
		} // End of "Execute"
		
		/// <summary>
		/// Returns the help message to be displayed
		/// </summary>
		/// <returns>Help message string</returns>
		public override String HelpMessage()
		{
			return "mput - Upload multiple local files that match the wildcard in the current local working directory to the current remote working directory. Wildcards supported are '?' for a single matching character, and '*' for multiple matching characters.";
		}
	} // End of "MPutCommand"
}
