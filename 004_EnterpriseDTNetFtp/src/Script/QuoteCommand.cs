/*
 * Script command that sends its whole argument string to the server as a raw command and returns
 * the reply text.
 */
namespace EnterpriseDT.Net.Ftp.Script
{
	internal class QuoteCommand : ScriptCommand
	{
		public override CommandResult Execute(ScriptEngine engine, ExFTPConnection ftp, string command, string args)
		{
			string reply = ftp.InvokeFTPCommand(args, null).ReplyText;
			return new CommandResult(reply, reply);
		}

		public override string HelpMessage()
		{
			return "quote - run the supplied command on the server.";
		}
	}
}
