/*
 * Collects the outcome of a script run: last FTP reply, last exception, a forced-exit flag, and a
 * growing log of server messages.
 */
using System;

namespace EnterpriseDT.Net.Ftp.Script
{
	public class ScriptResult
    {
		private System.Exception lastException = null;
		private bool forceScriptExit = false;
	    private FTPReply lastFTPReply;
	    private System.Collections.ArrayList serverMessageLog;

		public ScriptResult()
		{
			InitBlock();
		}

		private void  InitBlock()
		{
			// Capacity 50 is only initial; the list grows.
			serverMessageLog = new System.Collections.ArrayList(50);
		}

		public FTPReply LastFTPReply
		{
            get { return lastFTPReply; }
            set { lastFTPReply = value; }
		}

		public string[] ServerMessageLog
		{
			// Copies the log into a new array per call, so edits to the returned array leave the
			// log unchanged.
			get { return (string[]) serverMessageLog.ToArray(typeof(string)); }
		}

		public System.Exception LastException
		{
            get { return lastException; }
            set { lastException = value; }
		}

		public bool ForceScriptExit
		{
            get { return forceScriptExit; }
            set { forceScriptExit = value; }
		}

		internal void  AddServerMessageLog(string log)
		{
			serverMessageLog.Add(log);
		}
	}
}
