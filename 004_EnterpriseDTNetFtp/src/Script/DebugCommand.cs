using System;

namespace EnterpriseDT.Net.Ftp.Script
{	
	/// <summary>An FTP command that switches debugging on or off.</summary>
	class DebugCommand : ScriptCommand
	{
		public DebugCommand()
		{
			// Debugging only changes engine state, so it can be toggled before a connection
			// exists.
			MustBeConnected = false;
		} // End of "DebugCommand" constructor

		/// <summary>
		/// Synchronous execution
		/// </summary>
		public override CommandResult Execute(ScriptEngine engine, ExFTPConnection ftp, String command, String args)
		{			
			// The message is chosen before toggling, so it names the new state: "Debugging on"
			// when it was off.
			String m = engine.Debug ? "Debugging off" : "Debugging on";
			engine.Debug = !engine.Debug;
			return new CommandResult(m, m );
		}
		
		/// <summary>
		/// Returns the help message to be displayed
		/// </summary>
		/// <returns>Help message string</returns>
		public override String HelpMessage()
		{
			return "debug - switch debugging on or off.";
		}
	} // End of "DebugCommand"
}
