/*
 * Holds one TCP connection to an FTP server. It writes each command as a UTF-8 line ending in CRLF
 * and reads one-line or multi-line replies through a reader over the same stream. Connect opens
 * the socket within a timeout and sets that timeout on later sends and receives; the passive data
 * connection also uses Connect.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace EvbeDex.Ftp.Common
{
	/// <summary>
	/// The control connection: command lines out, replies (one or many lines) in.
	/// </summary>
	public class FtpControlConnection : IDisposable
	{
		private readonly TcpClient client;
		private readonly NetworkStream stream;
		private readonly StreamReader reader;

		public FtpControlConnection(string host, int port, TimeSpan timeout)
		{
			client = Connect(host, port, timeout);
			stream = client.GetStream();
			// The reader buffers ahead, so every reply must be read through it; reading the stream
			// directly would miss bytes the reader already took.
			reader = new StreamReader(stream, new UTF8Encoding(false));
		}

		public IPEndPoint LocalEndPoint
		{
			get { return (IPEndPoint)client.Client.LocalEndPoint; }
		}

		public IPEndPoint RemoteEndPoint
		{
			get { return (IPEndPoint)client.Client.RemoteEndPoint; }
		}

		public void SendLine(string line)
		{
			byte[] bytes = Encoding.UTF8.GetBytes(line + "\r\n");
			stream.Write(bytes, 0, bytes.Length);
		}

		/// <summary>
		/// Reads one reply; null when the server closed the connection.
		/// </summary>
		public FtpReply ReadReply()
		{
			List<string> lines = new List<string>();
			string line = reader.ReadLine();
			if (line == null)
			{
				return null;
			}
			lines.Add(line);
			// A multi-line reply starts like "230-Welcome" and ends at the first line starting
			// "230 " (same code, then a space).
			if (line.Length > 3 && line[3] == '-')
			{
				string last = line.Substring(0, 3) + " ";
				do
				{
					line = reader.ReadLine();
					if (line == null)
					{
						return null;
					}
					lines.Add(line);
				}
				while (!line.StartsWith(last));
			}
			int code;
			// A first line that is not numeric leaves the code at 0, and Math.Min keeps a line
			// shorter than three characters from throwing.
			int.TryParse(lines[0].Substring(0, Math.Min(3, lines[0].Length)), out code);
			return new FtpReply(code, lines.ToArray());
		}

		public void Dispose()
		{
			client.Close();
		}

		/// <summary>
		/// Connects over IPv4 within the timeout, which also bounds each later read.
		/// </summary>
		public static TcpClient Connect(string host, int port, TimeSpan timeout)
		{
			TcpClient tcp = new TcpClient(AddressFamily.InterNetwork);
			IAsyncResult pending = tcp.BeginConnect(host, port, null, null);
			if (!pending.AsyncWaitHandle.WaitOne(timeout))
			{
				tcp.Close();
				throw new TimeoutException("Timed out connecting to " + host + ":" + port);
			}
			// EndConnect throws the connection's own error, e.g. a refused connection.
			tcp.EndConnect(pending);
			// A two-minute timeout becomes 120000 milliseconds.
			tcp.ReceiveTimeout = (int)timeout.TotalMilliseconds;
			tcp.SendTimeout = (int)timeout.TotalMilliseconds;
			return tcp;
		}
	}
}
