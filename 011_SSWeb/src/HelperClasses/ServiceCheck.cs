/*
 * Tracks which configured servers answer, keyed by server ID, refreshed by a single background
 * thread. StartThread creates the thread on first call and starts it only while it is unstarted.
 * DoWork pings every server, waits up to ten seconds or until ForceRefreshEvent or AbortEvent is
 * signalled, and repeats until StopThread sets the abort flag. Readers use IsServerActive, and
 * SetServerStatus overwrites an entry between rounds; all access to the map holds its lock.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using EvbeDex.Common.ExtensionMethods;
using EvbeDex.Common.IO.Logging;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.Interfaces;
using RalveLia.Config.Utility.Logging;

namespace SSWeb.HelperClasses
{
	public static class ServiceCheck
	{
		private static readonly Dictionary<int, bool> ServerStatuses = new Dictionary<int, bool>();
		private static readonly AutoResetEvent ForceRefreshEvent = new AutoResetEvent(false);
		private static readonly AutoResetEvent AbortEvent = new AutoResetEvent(false);
		private static Thread _theThread;
		private static bool _isAborting;

		public static void StartThread()
		{
			if (_theThread == null)
			{
				_theThread = new Thread(DoWork);
			}

			// A thread can run only once, so after this one has started, later calls do nothing.
			if (_theThread.ThreadState == ThreadState.Unstarted)
			{
				AbortEvent.Reset();
				_isAborting = false;
				_theThread.IsBackground = true;
				_theThread.Name = "ServiceCommunication";
				_theThread.Start();
			}
		}

		public static void StopThread()
		{
			_isAborting = true;
			AbortEvent.Set();
		}

		private static void DoWork()
		{
			try
			{
				// An exception from one round is logged and the loop continues, so one bad round
				// does not end the refreshing.
				while (!_isAborting)
				{
					try
					{
						PingServers();
					}
					catch (Exception ex)
					{
						Log.SSWeb.AddException(ex, EvbeDex.Common.Logging.LogLevels.Fatal);
					}

					// AbortEvent ends the wait early, so StopThread takes effect without waiting
					// out the interval.
					WaitHandle.WaitAny(new WaitHandle[] { ForceRefreshEvent, AbortEvent }, 10.Seconds());
				}
			}
			catch (Exception ex)
			{
				Log.SSWeb.AddException(ex, EvbeDex.Common.Logging.LogLevels.Fatal);
			}
		}

		public static bool IsServerActive(int serverId)
		{
			using (ServerStatuses.FullLock())
			{
				// A server never pinged or set reads as inactive.
				return ServerStatuses.GetValueOrDefault(serverId);
			}
		}

		public static bool IsServerActive(string serverIp)
		{
			var server = ConfigServer.GetOneByIP(serverIp);
			// An IP with no matching configured server counts as inactive.
			return server != null && IsServerActive(server.ID);
		}

		private static void PingServers()
		{
			// The loop body runs one server at a time on this thread.
			foreach (var server in ConfigServer.GetAll().AsParallel())
			{
				bool available;
				try
				{
					available = Ping(server);
				}
				catch (Exception)
				{
					available = false;
				}

				// The lock is taken per write, so readers are never blocked for a whole round.
				using (ServerStatuses.FullLock())
				{
					ServerStatuses[server.ID] = available;
				}
			}
		}

		public static void SetServerStatus(int serverId, bool isAvailable)
		{
			if (ServerStatuses == null)
			{
				return;
			}

			using (ServerStatuses.FullLock())
			{
				ServerStatuses[serverId] = isAvailable;
			}
		}

		private static bool Ping(ConfigServer server)
		{
			var ops = QueryHelperFunctions.GetServerOperationsObject(server.IP, 15000);
			using (new RemotingTracker())
			{
				try
				{
					// A server counts as up when it returns any metrics object; an exception or
					// null means down.
					return ops.GetServerMetrics("") != null;
				}
				catch (Exception)
				{
					return false;
				}
			}
		}
	}
}
