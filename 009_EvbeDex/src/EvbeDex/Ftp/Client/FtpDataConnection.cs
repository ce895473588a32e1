using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using EvbeDex.Ftp.Common;

namespace EvbeDex.Ftp.Client
{
	/// <summary>
	/// The data connection of one transfer: in passive mode the client connects to the port the
	/// server names; in active mode the client listens and the server connects (PORT).
	/// </summary>
	public class FtpDataConnection : IDisposable
	{
		private readonly TimeSpan timeout;
		private TcpListener listener;
		private TcpClient client;

		private FtpDataConnection(TimeSpan timeout)
		{
			this.timeout = timeout;
		}

		public static FtpDataConnection Passive(IPAddress server, int port, TimeSpan timeout)
		{
			FtpDataConnection data = new FtpDataConnection(timeout);
			data.client = FtpControlConnection.Connect(server.ToString(), port, timeout);
			return data;
		}

		public static FtpDataConnection Active(IPAddress local, TimeSpan timeout)
		{
			FtpDataConnection data = new FtpDataConnection(timeout);
			data.listener = new TcpListener(local, 0);
			data.listener.Start(1);
			return data;
		}

		/// <summary>
		/// The port from a 227 reply, "(h1,h2,h3,h4,p1,p2)". The address is not used: the data
		/// connection goes to the host of the control connection.
		/// </summary>
		public static int ParsePassivePort(string reply)
		{
			Match m = Regex.Match(reply, @"(\d+),(\d+),(\d+),(\d+),(\d+),(\d+)");
			if (!m.Success)
			{
				throw new FormatException("No passive address in: " + reply);
			}
			return int.Parse(m.Groups[5].Value) * 256 + int.Parse(m.Groups[6].Value);
		}

		/// <summary>
		/// The argument of PORT for the listening end point.
		/// </summary>
		public string PortArgument
		{
			get
			{
				IPEndPoint ep = (IPEndPoint)listener.LocalEndpoint;
				return string.Join(",", ep.Address.GetAddressBytes()) + "," + (ep.Port >> 8) + "," + (ep.Port & 255);
			}
		}

		public Stream Open()
		{
			if (client == null)
			{
				IAsyncResult pending = listener.BeginAcceptTcpClient(null, null);
				if (!pending.AsyncWaitHandle.WaitOne(timeout))
				{
					throw new TimeoutException("The server did not open the data connection");
				}
				client = listener.EndAcceptTcpClient(pending);
				client.ReceiveTimeout = (int)timeout.TotalMilliseconds;
				listener.Stop();
			}
			return client.GetStream();
		}

		public void Dispose()
		{
			if (client != null)
			{
				client.Close();
			}
			if (listener != null)
			{
				listener.Stop();
			}
		}
	}
}
