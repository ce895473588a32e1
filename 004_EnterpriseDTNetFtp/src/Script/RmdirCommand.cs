/*
 * Script command that passes its whole argument string to DeleteDirectory as a remote directory
 * name, then reports the name as removed.
 */
namespace EnterpriseDT.Net.Ftp.Script
{
	internal class RmDirCommand : ScriptCommand
    {
		public override CommandResult Execute(ScriptEngine engine, ExFTPConnection ftp, string command, string args)
		{
			ftp.DeleteDirectory(args);
			return new CommandResult("Successfully removed directory " + args, args + " removed");
		}

		public override string HelpMessage()
		{
			return "rmdir remotedir - delete the remotedir directory. It must be empty.";
		}
	}
}
