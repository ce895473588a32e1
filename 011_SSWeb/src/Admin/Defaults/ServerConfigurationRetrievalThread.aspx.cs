/*
 * Fetches the service configuration from every configured server in parallel, one thread per
 * server, and returns one result per server. Each result starts with a timed-out status and its
 * worker thread overwrites it. The caller polls every 40 ms until all threads end or 90 seconds
 * pass, then aborts any threads still running.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.POCO;
using EvbeDex.Common.IO.Logging;
using SSWeb.HelperClasses;

namespace SSWeb.Admin.Defaults
{
	public class ServerConfigurationResult
	{
		public int ServerID { get; set; }
		public string ServerName { get; set; }
		public string Status { get; set; }
		public ServiceConfigurationInfo Configuration;
	}

    /// <summary>
    /// Gets the server configuration
    /// </summary>
    public class ServerConfigurationRetrievalThread
    {
		private List<ServerConfigurationResult> _results = new List<ServerConfigurationResult>();
		public static List<ServerConfigurationResult> GetInfo()
		{
			var instance = new ServerConfigurationRetrievalThread();
			return instance.GetTheInfo();
		}

		private List<ServerConfigurationResult> GetTheInfo()
		{
			var threads = new List<System.Threading.Thread>();
			// One deadline covers the whole batch, so ten servers share a single 90-second window
			// rather than getting 90 seconds each.
			var timeoutTime = DateTime.Now.AddSeconds(90);
			bool allThreadsFinished = false;

			_results = new List<ServerConfigurationResult>();
			foreach (var server in ConfigServer.GetAll())
			{
				// Status starts as timed out so that a server whose thread is aborted before it
				// sets a status still reports that.
				var curResult = new ServerConfigurationResult()
									{
										ServerID = server.ID,
										ServerName = server.Name,
										Status = GlobalStrings.TimedOut
									};
				_results.Add(curResult);

				var childThread = new System.Threading.Thread(DoWork);
				childThread.Start(curResult);
				threads.Add(childThread);
			}

			while (!allThreadsFinished)
			{
				if (DateTime.Now > timeoutTime)
				{
					// Results that workers have already filled in stay in the list after the
					// abort.
					foreach (var childThread in threads) childThread.Abort();
					break;
				}
				//default to all finished
				allThreadsFinished = true;
				//check all the threads to see if any are alive
				if (threads.Any(t => t.IsAlive))
				{
					//some threads are still alive, let them work a little and then we check again
					allThreadsFinished = false;
					// The sleep stops the polling loop from spinning the CPU while the workers
					// wait on remote calls.
					System.Threading.Thread.Sleep(40);
				}
			}
			return _results;
		}

		private void DoWork(object args)
		{
			var result = args as ServerConfigurationResult;
			if (result == null) return;
			// Offline servers skip the remote call and get an error status instead.
			if (ServiceCheck.IsServerActive(result.ServerID))
			{
				try
				{
					var remote = QueryHelperFunctions.GetServerOperationsObject(ConfigServer.GetOne(result.ServerID).IP, -1);
					using(new RemotingTracker())
						result.Configuration = remote.GetServiceConfigurationInfo();
					result.Status = GlobalStrings.OK;
				}
				catch (Exception ex)
				{
					// A failed lookup or remote call is recorded in the status with the exception
					// text instead of being thrown to the caller.
					result.Status = string.Format("{0}: {1}", GlobalStrings.Error, ex);
				}
			}
			else
			{
				result.Status = string.Format("{0}: {1}", GlobalStrings.Error, GlobalStrings.ServerNotOnline);
			}
		}
    	
    }
}
