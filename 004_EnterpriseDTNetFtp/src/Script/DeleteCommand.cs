using System;

namespace EnterpriseDT.Net.Ftp.Script
{	
	/// <summary>An FTP command that deletes a remote file in the current remote working directory.</summary>
	class DeleteCommand : ScriptCommand
	{
		/// <summary>
		/// Synchronous execution
		/// </summary>
		public override CommandResult Execute(ScriptEngine engine, ExFTPConnection ftp, String command, String args)
		{
			// A failed delete throws here, so the result below is only returned for a file the
			// server accepted deleting.
			ftp.DeleteFile(args);
			CommandResult result = new CommandResult(
				"Successfully deleted file '"+args+"'", "Deleted "+args);
			return result;
		}
		
		/// <summary>
		/// Returns the help message to be displayed
		/// </summary>
		/// <returns>Help message string</returns>
		public override String HelpMessage()
		{
			return "delete (del) - delete a remote file in the current remote working directory.";
		}
	} // End of "DeleteCommand"
}
