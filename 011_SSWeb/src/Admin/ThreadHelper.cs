/*
 * Gathers service settings from every configured server at once into one DataTable. GetTheInfo
 * adds the table's columns, then starts one thread per server; the thread's name, "ID|Name", is
 * the only thing that tells DoWork which server it serves. It then polls every 40 ms until every
 * thread has finished or 45 seconds have passed. Each worker queries config_server on its server's
 * IP and adds one row with status "OK" or an error text, appending exceptions to the shared errors
 * list under its lock. Threads still running at the deadline are aborted, and GetTheInfo adds a
 * timed-out row for each.
 */
using System;
using SSWeb.HelperClasses;
using System.Data;
using System.Collections;

namespace SSWeb.Admin
{
	
	public class ThreadHelper
	{	
		/// <summary>
		/// Written by the calling thread and by every worker at once, so each row add goes through
		/// data.Rows.SyncRoot.
		/// </summary>
		public DataTable data;
		public SSWeb.HelperClasses.CustomPage page;
		/// <summary>
		/// Holds the "ID|Name" thread names aborted at the deadline; only the calling thread adds
		/// to it.
		/// </summary>
		public ArrayList timedOut = new ArrayList();
        public ArrayList errors = new ArrayList();

		public ThreadHelper()
		{
		}

		static public DataTable GetInfo(ArrayList errors, SSWeb.HelperClasses.CustomPage page)
		{
			ThreadHelper helper = new ThreadHelper();
			// The caller's list object is used directly, so errors from the workers are in it when
			// GetInfo returns.
			helper.errors = errors;
			helper.page = page;
			return helper.GetTheInfo();
		}

		static public DataTable GetInfo()
		{
			ThreadHelper helper = new ThreadHelper();
			return helper.GetTheInfo();
		}

		public DataTable GetTheInfo()
		{	
			System.Collections.ArrayList threadList = new ArrayList();
			// The deadline is fixed before any thread starts, so the 45 seconds include thread
			// startup.
			DateTime timeoutTime = DateTime.Now.AddSeconds(45);
			bool isDone = false;
			data = new DataTable("data");
			data.Columns.Add("ServerID");
			data.Columns.Add("ServerName");
			data.Columns.Add("status");
			data.Columns.Add("DefaultSessionTimeout");
			data.Columns.Add("DefaultMaxSessionsTrackedPerSite");
			data.Columns.Add("LogReaderTimeSlice");
			data.Columns.Add("LogReaderThreads");
			data.Columns.Add("Priority");			
			data.Columns.Add("WorkerRowsBeforeSleep");
			data.Columns.Add("WorkerSleepTime");
			data.Columns.Add("DebugLevel");

			System.Threading.Thread thread;
			foreach (RalveLia.Config.ConfigServer configServer in RalveLia.Config.ConfigServer.GetAll())
			{	
				thread = new System.Threading.Thread(new System.Threading.ThreadStart(DoWork));
				// Split later with a count of 2, so a '|' inside the server name survives:
				// "3|Web|A" gives ID "3" and name "Web|A".
				thread.Name = configServer.ID + "|" + configServer.Name;
				thread.Start();
				threadList.Add(thread);
			}
			
			

			while(!isDone)
			{
				// have we timed out
				if(DateTime.Now > timeoutTime)
				{
					// On timeout the threads still running are aborted and listed.
					foreach(System.Threading.Thread thread2 in threadList)
					{
						if(thread2.IsAlive)
						{
							thread2.Abort();
							timedOut.Add(thread2.Name);
						}
					}
					break;
				}
			
				// are all the threads done
				isDone = true;				
				
				// The scan stops at the first live thread and sleeps 40 ms, so the loop ends only
				// after a full pass finds no live thread.
				foreach(System.Threading.Thread thread2 in threadList)
				{
					if(thread2.IsAlive == true)
					{
						isDone = false;
						System.Threading.Thread.Sleep(40);
						break;
					}
				}
			}

			string[] split;
			foreach(string thing in timedOut)
			{
				split = thing.Split(new char[] {'|'},2);
				lock(data.Rows.SyncRoot)
				{
					DataRow row = data.NewRow();
					row["ServerID"] = split[0];
					row["ServerName"] = split[1];
					row["status"] = page.PageString("TimedOut");
					data.Rows.Add(row);
				}
			}
				
			return data;
		}

		protected void DoWork()
		{
			try
			{
				string servInfo = System.Threading.Thread.CurrentThread.Name;
				string[] splitFoo = servInfo.Split(new char[] {'|'},2);
				// A non-numeric ID throws before any row exists; the outer catch records it and no
				// row is added for this thread.
				int serverID = Convert.ToInt32(splitFoo[0]);
				string serverName = splitFoo[1];
				// Rows are created and added on worker threads, both under the table's row lock.
				DataRow row;
				lock(data.Rows.SyncRoot)
				{
					row = data.NewRow();
				}
				
				try
				{
					row["ServerID"] = serverID;
					row["ServerName"] = serverName;
					RalveLia.Config.ConfigServer server = RalveLia.Config.ConfigServer.GetOne(serverID);                    
                    string tempQuery = "select * from config_server";
                    string[] tempParams = new string[0];
                    DataTable temp = SSWeb.HelperClasses.ServiceCommunication.ExecuteQuery(server.IP, tempQuery, tempParams, XmlAppSettings.QueryTimeoutSeconds * 1000).TableData;
                    
					foreach (DataColumn col in data.Columns)
					{
						// The three columns filled here are skipped, and every other column is
						// copied by name from the first remote row. For example, DebugLevel takes
						// temp.Rows[0]["DebugLevel"]. A remote table with no rows, or without one
						// of these columns, throws into the catch below.
						if(col.ColumnName.ToLower() != "serverid" && col.ColumnName.ToLower() != "servername" && col.ColumnName.ToLower() != "status")
							row[col.ColumnName] = temp.Rows[0][col.ColumnName];						
					}

					// The status is compared with "ok" (sGridItem, frmAllServiceSettings), not with its translation.
					row["status"] = "OK";					
				}
				catch(Exception e)
				{					
					lock(errors.SyncRoot)
					{
						errors.Add(System.Threading.Thread.CurrentThread.Name + e.ToString());
					}
					row["status"] = page.PageString("ErrorLoadingSettings");
				}
				finally
				{
					// A thread aborted at the time limit adds no row; GetTheInfo adds its timed-out row.
					lock(data.Rows.SyncRoot)
					{
						if((System.Threading.Thread.CurrentThread.ThreadState & System.Threading.ThreadState.AbortRequested) == 0)
							data.Rows.Add(row);
					}
				}
			}
			catch(Exception e)
			{
				lock(errors.SyncRoot)
				{
					errors.Add(System.Threading.Thread.CurrentThread.Name+ e.ToString());
				}
			}
		}
	}
}
