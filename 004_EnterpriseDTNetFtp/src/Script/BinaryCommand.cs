using System;

namespace EnterpriseDT.Net.Ftp.Script
{	
	/// <summary>An FTP command that changes to binary transfers.</summary>
	class BinaryCommand : ScriptCommand
	{
		/// <summary>
		/// Synchronous execution
		/// </summary>
		public override CommandResult Execute(ScriptEngine engine, ExFTPConnection ftp, String command, String args)
		{			
			// The setting stays on the connection, so later transfers in the script use binary
			// until the type is changed again.
			ftp.TransferType = FTPTransferType.BINARY;
			return new CommandResult("Successfully set binary mode", "Type set to binary");
		}
		
		/// <summary>
		/// Returns the help message to be displayed
		/// </summary>
		/// <returns>Help message string</returns>
		public override String HelpMessage()
		{
			return "binary (bin)- change to binary mode transfers (for binary files, e.g. images).";
		}
	} // End of "BinaryCommand"
}
