// Stand-ins for the script engine of the EnterpriseDT.Net.Ftp core (ScriptEngine, ScriptCommand,
// CommandResult), which is not shipped as source. The engine runs the shipped script commands,
// one per line, on an ExFTPConnection.
using System;
using System.IO;

namespace EnterpriseDT.Net.Ftp.Script
{
	public abstract class ScriptCommand
	{
		private bool mustBeConnected = true;

		/// <summary>Whether the engine connects before running the command.</summary>
		public bool MustBeConnected
		{
			get { return mustBeConnected; }
			set { mustBeConnected = value; }
		}

		public abstract CommandResult Execute(ScriptEngine engine, ExFTPConnection ftp, string command, string args);

		public abstract string HelpMessage();
	}

	public class CommandResult
	{
		private string reply;
		private string message;

		public CommandResult(string reply, string message)
		{
			this.reply = reply;
			this.message = message;
		}

		public string Reply
		{
			get { return reply; }
		}

		public string Message
		{
			get { return message; }
		}
	}

	public class ScriptEngine
	{
		private ExFTPConnection ftp;
		private bool debug = false;
		private string localDir = Directory.GetCurrentDirectory();

		public ScriptEngine(ExFTPConnection ftp)
		{
			this.ftp = ftp;
		}

		/// <summary>When on, each command's reply and the server's messages are written too.</summary>
		public bool Debug
		{
			get { return debug; }
			set { debug = value; }
		}

		/// <summary>The local directory that mget writes to and mput reads from.</summary>
		public string LocalDir
		{
			get { return localDir; }
			set { localDir = value; }
		}

		/// <summary>
		/// Runs the script one command per line (blank lines and lines starting with '#' are
		/// skipped), writing each command's message to output. The first failing command ends
		/// the script; its exception is in the result.
		/// </summary>
		public ScriptResult ExecuteScript(string script, TextWriter output)
		{
			ScriptResult result = new ScriptResult();
			CommandCollector collector = new CommandCollector();
			ftp.CommandSent += new FTPMessageHandler(collector.LogCommand);
			ftp.ReplyReceived += new FTPMessageHandler(collector.LogReply);
			try
			{
				foreach (string rawLine in script.Split('\n'))
				{
					string line = rawLine.Trim();
					if (line.Length == 0 || line.StartsWith("#"))
						continue;
					int space = line.IndexOf(' ');
					string command = (space < 0 ? line : line.Substring(0, space)).ToLower();
					string args = space < 0 ? "" : line.Substring(space + 1).Trim();
					try
					{
						ScriptCommand cmd = CreateCommand(command);
						if (cmd.MustBeConnected && !ftp.IsConnected)
							ftp.Connect();
						CommandResult commandResult = cmd.Execute(this, ftp, command, args);
						if (debug && commandResult.Reply != null)
							output.WriteLine(commandResult.Reply);
						output.WriteLine(commandResult.Message);
					}
					catch (Exception e)
					{
						result.LastException = e;
						result.ForceScriptExit = true;
						output.WriteLine("Error: " + e.Message);
					}
					finally
					{
						foreach (string log in collector.Logs)
						{
							result.AddServerMessageLog(log);
							if (debug)
								output.WriteLine(log);
						}
						collector.ClearLogs();
					}
					if (result.ForceScriptExit)
						break;
				}
			}
			finally
			{
				ftp.CommandSent -= new FTPMessageHandler(collector.LogCommand);
				ftp.ReplyReceived -= new FTPMessageHandler(collector.LogReply);
				result.LastFTPReply = ftp.LastReply;
			}
			return result;
		}

		private static ScriptCommand CreateCommand(string command)
		{
			switch (command)
			{
				case "binary":
				case "bin":
					return new BinaryCommand();
				case "cd":
					return new CdCommand();
				case "cdup":
					return new CdUpCommand();
				case "debug":
					return new DebugCommand();
				case "delete":
				case "del":
					return new DeleteCommand();
				case "mget":
					return new MGetCommand();
				case "mput":
					return new MPutCommand();
				case "pwd":
					return new PwdCommand();
				case "quote":
					return new QuoteCommand();
				case "rmdir":
					return new RmDirCommand();
			}
			throw new FTPException("Unknown command '" + command + "'");
		}
	}
}
