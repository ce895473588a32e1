/*
 * Script command that reports the server's current directory, read from the connection's
 * ServerDirectory property, as its command result.
 */
namespace EnterpriseDT.Net.Ftp.Script
{
	internal class PwdCommand : ScriptCommand
	{
		public override CommandResult Execute(ScriptEngine engine, ExFTPConnection ftp, string command, string args)
		{
			string directory = ftp.ServerDirectory;
			return new CommandResult(null, directory);
		}

		public override string HelpMessage()
		{
			return "pwd - print the current remote working directory.";
		}
	}
}
