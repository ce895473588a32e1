/*
 * Runs one parsed query in the background and keeps its result set until a one-shot timer removes
 * the task. Go parses the query text, executes it, wraps the returned table in a DataSet named
 * "Results", and records Done or Aborted in TaskStatus. Whatever happens, Go then marks the task
 * finished, lowers the shared running-query count and arms the timer whose handler calls Dispose.
 * Dispose takes the ticket out of the shared task table under that table's SyncRoot and releases
 * the timer and the results.
 */
using System;
using System.Data;
using System.Threading;
using System.Collections;

using EvbeDex.Common;

using RalveLia.Data;
using SStatSvc.SQL;
using SStatSvc.Utility;
using SStatSvc.Config;
using SStatSvc.Control;

namespace SStatSvc.Communication
{
	public partial class QueryTask : IDisposable
	{
		public string ticket;
		public Thread thdWork;
		public bool finished;
		public string query;
		public DateTime dtExpires;
		public DataSet results;
		public System.Timers.Timer expireTimer;
		public Hashtable htTasksPtr;
		public QueryTaskStatus TaskStatus = new QueryTaskStatus();

		// --------------------------------------------------------
		//	void Go()
		// --------------------------------------------------------

		/// <summary>
		/// Runs the query and stores its results, then schedules the task for expiry
		/// </summary>
		public void Go()
		{
			try
			{
				DataSet resultSet = null;
				// Incremented inside the try, so the Decrement in finally always balances it, even
				// when parsing throws.
				Interlocked.Increment(ref TaskManager.RunningQueries);
				SStatSvc.SQL.SQLQuery parsedQuery = SStatSvc.SQL.SQLQuery.Parse(query);
				RalveLia.Config.Remoting.POCO.QueryDataReturn queryData = SStatSvc.SQL.QueryTable.ExecuteQuery(parsedQuery, this);
				resultSet = new DataSet("Results");
				resultSet.Tables.Add(queryData.TableData);
				results = resultSet;
				TaskStatus.CurrentAction = "Done";
			}
			catch (Exception ex)
			{
				Log.Trace("SQL Error: " + query, 99);
				Log.Trace(ex);
				// results stays null on this path, so a caller that sees finished with null
				// results is looking at a failed query.
				TaskStatus.CurrentAction = "Aborted";
			}
			finally
			{
				TaskStatus.PercentComplete = 100;
				finished = true;
				Interlocked.Decrement(ref TaskManager.RunningQueries);
				dtExpires = DateTime.Now.AddMinutes(5);
				expireTimer = new System.Timers.Timer();
				// AutoReset false makes the timer fire once; its handler runs on a pool thread and
				// disposes the task.
				expireTimer.AutoReset = false;
				expireTimer.Elapsed += new System.Timers.ElapsedEventHandler(expireTimer_Elapsed);
				expireTimer.Interval = 60000;
				expireTimer.Start();
			}
		}

		private void expireTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
		{
			Dispose();
		}

		public void Dispose()
		{
			// htTasksPtr must be assigned before Dispose runs, because it is dereferenced here
			// unconditionally.
			lock (htTasksPtr.SyncRoot)
			{
				htTasksPtr.Remove(ticket);
			}
			if (expireTimer != null)
			{
				expireTimer.Stop();
				expireTimer.Dispose();
				expireTimer = null;
			}
			if (results != null)
			{
				results.Clear();
				results.Dispose();
				results = null;
			}
			GC.SuppressFinalize(this);
		}
	} // class QueryTask
}
