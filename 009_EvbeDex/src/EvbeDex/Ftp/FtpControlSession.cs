/*
 * Runs an FTP client session whose commands are queued and executed one after another on a single
 * thread-pool thread at a time. Each command's steps send lines and read replies over the control
 * connection, open a data connection for LIST and RETR, and check each reply's class. Results and
 * failures leave only as events, raised on that background thread. The fields control, data,
 * lastActivity and the closed/killed flags are shared by the queued work and by callers such as
 * KillSession and CheckTimeOut.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;
using EvbeDex.Ftp.Client;
using EvbeDex.Ftp.Common;
using EvbeDex.Ftp.Exceptions;

namespace EvbeDex.Ftp
{
	/// <summary>
	/// An FTP client session driven by events. Each command returns at once and runs in the
	/// background, one after another in the order given; its outcome arrives as an event, from
	/// whose handler the next command is usually given.
	/// </summary>
	public class FtpControlSession
	{
		/// <summary>
		/// Above every real reply code (three digits), so it cannot clash with a server's code.
		/// </summary>
		public const int ConnectionClosedCode = 5000;

		public event dlgFtpClientCommandSent evtCommandSent;
		public event dlgFtpLog evtLog;
		public event dlgFtpClientReplyReceived evtReplyReceived;
		public event dlgFtpClientSessionClosed evtSessionClosed;
		public event dlgFtpClientConnectionCompleted evtConnected;
		public event dlgFtpClientLoginCompleted evtLoggedIn;
		public event dlgFtpClientListCompleted evtListReceived;
		public event dlgFtpClientRetrCompleted evtRetrCompleted;
		public event dlgFtpClientChangeDirectoryCompleted evtDirectoryChanged;
		public event dlgFtpClientCommandFailed evtCommandFailed;
		public event dlgFtpClientConnectionFailed evtConnectionFailed;

		/// <summary>
		/// How long the session may wait on the server: it bounds connecting and each read, and
		/// CheckTimeOut reports a session idle longer than this.
		/// </summary>
		public TimeSpan CommandTimeOut = new TimeSpan(0, 2, 0);

		private readonly FtpSessionSettings settings;
		/// <summary>
		/// Guarded by its own lock, which also guards draining.
		/// </summary>
		private readonly Queue<ThreadStart> pending = new Queue<ThreadStart>();
		/// <summary>
		/// True while a Drain loop owns the queue, so Run starts at most one loop at a time.
		/// </summary>
		private bool draining;
		private FtpControlConnection control;
		private FtpDataConnection data;
		private DateTime lastActivity = DateTime.Now;
		/// <summary>
		/// Volatile because KillSession sets these flags from the caller's thread while queued work
		/// reads them.
		/// </summary>
		private volatile bool closed;
		private volatile bool killed;

		public FtpControlSession(FtpSessionSettings settings)
		{
			this.settings = settings;
		}

		public bool IsClosed
		{
			get { return closed; }
		}

		public bool CheckTimeOut()
		{
			// Reads and transfers refresh lastActivity, so only a session with no traffic for
			// CommandTimeOut reports true.
			return !closed && DateTime.Now - lastActivity > CommandTimeOut;
		}

		public void Connect()
		{
			Run(FtpControlState.Connect, delegate
			{
				Log("Connecting to " + settings.serverAddress + ":" + settings.port);
				FtpReply greeting = null;
				string error;
				try
				{
					control = new FtpControlConnection(settings.serverAddress, settings.port, CommandTimeOut);
					greeting = ReadReply(FtpControlState.Connect);
					// Only a 2xx greeting (such as 220) counts as connected.
					error = greeting.replyCode / 100 == 2 ? null : greeting.ToString();
				}
				catch (Exception ex)
				{
					error = ex.Message;
				}
				if (error != null)
				{
					Log("Connection failed: " + error);
					CloseControl();
					// The failed session is marked closed here, so a later Quit finds it closed
					// and does not raise evtSessionClosed.
					closed = true;
					Raise(delegate { if (evtConnectionFailed != null) evtConnectionFailed(new FtpClientConnectionFailureEventArgs(error)); });
					return;
				}
				Raise(delegate { if (evtConnected != null) evtConnected(); });
			});
		}

		public void Login()
		{
			Run(FtpControlState.LoginExecuteUser, delegate
			{
				FtpReply reply = Command(FtpControlState.LoginExecuteUser, "USER " + settings.username);
				// 331 means the server wants a password; any other reply must itself be 2xx, e.g.
				// 230 when no password is needed.
				if (reply.replyCode == 331)
				{
					Expect(FtpControlState.LoginExecutePass, Command(FtpControlState.LoginExecutePass, "PASS " + settings.password), 2);
				}
				else
				{
					Expect(FtpControlState.LoginExecuteUser, reply, 2);
				}
				Raise(delegate { if (evtLoggedIn != null) evtLoggedIn(); });
			});
		}

		public void ChangeWorkingDirectory(string directory)
		{
			Run(FtpControlState.ChangeWorkingDirectory, delegate
			{
				Expect(FtpControlState.ChangeWorkingDirectory, Command(FtpControlState.ChangeWorkingDirectory, "CWD " + directory), 2);
				Raise(delegate { if (evtDirectoryChanged != null) evtDirectoryChanged(); });
			});
		}

		/// <summary>
		/// Lists the working directory (LIST); the raw lines arrive with evtListReceived.
		/// </summary>
		public void List()
		{
			// The step names the mode, so a failure tells whether the passive or the active data
			// connection was in use.
			FtpControlState state = settings.usePassiveMode ? FtpControlState.ListDataConnectionPassive : FtpControlState.ListDataConnectionActive;
			Run(state, delegate
			{
				List<string> lines = new List<string>();
				using (StreamReader reader = new StreamReader(OpenData(state, "LIST", 0), new UTF8Encoding(false)))
				{
					string line;
					while ((line = reader.ReadLine()) != null)
					{
						// Updated per line, so a long listing is not reported by CheckTimeOut as
						// idle.
						lastActivity = DateTime.Now;
						if (line.Length > 0)
						{
							lines.Add(line);
						}
					}
				}
				// The data stream has ended; it is closed before the completion reply is read on
				// the control connection.
				KillDataSession();
				Expect(state, ReadReply(state), 2);
				Raise(delegate { if (evtListReceived != null) evtListReceived(new FtpClientListEventArgs(lines.ToArray())); });
			});
		}

		/// <summary>
		/// Downloads remoteFileName into destinationFilePath in binary mode. With a restart index
		/// above 0 the file keeps its first index bytes and the transfer resumes there (REST).
		/// </summary>
		public void Retrieve(string destinationFilePath, string remoteFileName, int index)
		{
			FtpControlState state = settings.usePassiveMode ? FtpControlState.RetrDataConnectionPassive : FtpControlState.RetrDataConnectionActive;
			Run(state, delegate
			{
				// Binary type, so bytes arrive unchanged and the restart offset counts raw bytes.
				Expect(state, Command(state, "TYPE I"), 2);
				Stream source = OpenData(state, "RETR " + remoteFileName, index);
				using (FileStream file = new FileStream(destinationFilePath, index > 0 ? FileMode.OpenOrCreate : FileMode.Create, FileAccess.Write))
				{
					// With index 1000 the file keeps its first 1000 bytes, loses anything after,
					// and writing starts at byte 1000; with index 0 the file starts empty.
					file.SetLength(index);
					file.Seek(index, SeekOrigin.Begin);
					byte[] buffer = new byte[65536];
					int read;
					while ((read = source.Read(buffer, 0, buffer.Length)) > 0)
					{
						lastActivity = DateTime.Now;
						file.Write(buffer, 0, read);
					}
				}
				KillDataSession();
				Expect(state, ReadReply(state), 2);
				Raise(delegate { if (evtRetrCompleted != null) evtRetrCompleted(new FtpClientRetrEventArgs(destinationFilePath)); });
			});
		}

		/// <summary>
		/// Says QUIT and closes; evtSessionClosed follows once, even when the server is gone.
		/// </summary>
		public void Quit()
		{
			Run(FtpControlState.Quit, delegate
			{
				try
				{
					if (control != null)
					{
						Command(FtpControlState.Quit, "QUIT");
					}
				}
				catch (Exception)
				{
				}
				KillDataSession();
				CloseControl();
				if (!closed)
				{
					closed = true;
					Log("Session closed");
					Raise(delegate { if (evtSessionClosed != null) evtSessionClosed(); });
				}
			});
		}

		/// <summary>
		/// Drops both connections at once; no further events are raised.
		/// </summary>
		public void KillSession()
		{
			// Set before closing, so Execute skips queued work and Raise stays silent when the
			// closed sockets make the running step fail.
			killed = true;
			closed = true;
			KillDataSession();
			CloseControl();
		}

		public void KillDataSession()
		{
			// The field is cleared before disposing, so a second call finds nothing to dispose.
			FtpDataConnection current = data;
			data = null;
			if (current != null)
			{
				current.Dispose();
			}
		}

		private void Run(FtpControlState state, ThreadStart work)
		{
			lock (pending)
			{
				lastActivity = DateTime.Now;
				// Queued work keeps the caller's order.
				pending.Enqueue(delegate { Execute(state, work); });
				if (draining)
				{
					return;
				}
				draining = true;
			}
			// Started outside the lock; the new loop takes the lock itself for each item.
			ThreadPool.QueueUserWorkItem(delegate { Drain(); });
		}

		private void Drain()
		{
			while (true)
			{
				ThreadStart next;
				lock (pending)
				{
					if (pending.Count == 0)
					{
						// Cleared under the lock, so a Run that enqueues after this point sees
						// false and starts a new loop.
						draining = false;
						return;
					}
					next = pending.Dequeue();
				}
				next();
			}
		}

		/// <summary>
		/// Runs one command. An unexpected reply, or a connection that breaks (code 5000), becomes
		/// evtCommandFailed for the step.
		/// </summary>
		private void Execute(FtpControlState state, ThreadStart work)
		{
			if (killed)
			{
				return;
			}
			FtpReply failure;
			try
			{
				work();
				return;
			}
			catch (FtpReplyException ex)
			{
				// The step in the exception wins, e.g. a Login that fails at PASS reports
				// LoginExecutePass.
				state = ex.State;
				failure = ex.Reply;
			}
			catch (Exception ex)
			{
				// Timeouts, socket errors and file errors become a reply with code 5000 and the
				// exception's message.
				failure = new FtpReply(ConnectionClosedCode, ex.Message);
			}
			KillDataSession();
			if (!killed)
			{
				Log(state + " failed: " + failure.replyLines[0]);
				Raise(delegate { if (evtCommandFailed != null) evtCommandFailed(new FtpClientCommandFailureEventArgs(state, failure)); });
			}
		}

		private Stream OpenData(FtpControlState state, string command, int restart)
		{
			if (settings.usePassiveMode)
			{
				// Only the port of the 227 reply is used; the data connection goes to the control
				// connection's remote address.
				FtpReply reply = Expect(state, Command(state, "PASV"), 2);
				int port = FtpDataConnection.ParsePassivePort(reply.replyLines[0]);
				Log("Opening data connection to " + control.RemoteEndPoint.Address + ":" + port);
				data = FtpDataConnection.Passive(control.RemoteEndPoint.Address, port, CommandTimeOut);
			}
			else
			{
				// Port 0 lets the system choose the listening port, which PORT then tells the
				// server.
				data = FtpDataConnection.Active(control.LocalEndPoint.Address, CommandTimeOut);
				Expect(state, Command(state, "PORT " + data.PortArgument), 2);
			}
			if (restart > 0)
			{
				// REST must get a 3xx reply, usually 350.
				Expect(state, Command(state, "REST " + restart), 3);
			}
			// A 1xx reply such as 150 means the server is about to open or use the data
			// connection; Open then waits for it.
			Expect(state, Command(state, command), 1);
			return data.Open();
		}

		private FtpReply Command(FtpControlState state, string command)
		{
			control.SendLine(command);
			lastActivity = DateTime.Now;
			Raise(delegate { if (evtCommandSent != null) evtCommandSent(command); });
			return ReadReply(state);
		}

		private FtpReply ReadReply(FtpControlState state)
		{
			FtpReply reply = control.ReadReply();
			if (reply == null)
			{
				throw new FtpReplyException(state, new FtpReply(ConnectionClosedCode, "Connection closed"));
			}
			lastActivity = DateTime.Now;
			Raise(delegate { if (evtReplyReceived != null) evtReplyReceived(reply); });
			return reply;
		}

		private static FtpReply Expect(FtpControlState state, FtpReply reply, int replyClass)
		{
			// Integer division gives the class, e.g. 226 / 100 = 2.
			if (reply.replyCode / 100 != replyClass)
			{
				throw new FtpReplyException(state, reply);
			}
			return reply;
		}

		private void CloseControl()
		{
			if (control != null)
			{
				control.Dispose();
			}
		}

		private void Log(string text)
		{
			Raise(delegate { if (evtLog != null) evtLog(text); });
		}

		/// <summary>
		/// Calls a handler; what it throws is not the session's failure, so it is only dropped.
		/// </summary>
		private void Raise(ThreadStart handler)
		{
			// After KillSession no events are raised.
			if (killed)
			{
				return;
			}
			try
			{
				handler();
			}
			catch (Exception)
			{
			}
		}
	}
}
