using System;
using System.Collections;

namespace EnterpriseDT.Net.Ftp.Script
{
	/// <summary>
	/// Collects FTP command logs
	/// </summary>
	class CommandCollector
	{
		/// <summary>
		/// Commands and replies share one list in arrival order, so each command sits next to the
		/// reply it produced.
		/// </summary>
		private ArrayList logs;

	    public CommandCollector()
		{
			InitBlock();
		}

		private void InitBlock()
		{
			logs = new ArrayList(2);
		}

		virtual public String[] Logs
		{
			get
			{
				// Returns a new array, so entries logged afterwards do not appear in an array
				// already handed out.
				return (String[])logs.ToArray(typeof(String));
			}
		}

		/// <summary>
		/// FTP Command event handler
		/// </summary>
		public void  LogCommand(Object sender, FTPMessageEventArgs e)
		{
			logs.Add(e.Message);
		}

		/// <summary>
		/// FTP Reply event handler
		/// </summary>
		public void  LogReply(Object sender, FTPMessageEventArgs e)
		{
			logs.Add(e.Message);
		}

		/// <summary>
		/// Clears the command logs.
		/// </summary>
		public void ClearLogs()
		{
			logs.Clear();
		}

	}
}
