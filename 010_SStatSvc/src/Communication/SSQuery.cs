/*
 * Exposes query execution to remoting clients in two styles: synchronous calls that parse and run
 * a query string or a named function and return a table, XML or JSON, and ticketed background
 * tasks. Each background task is a QueryTask whose work runs on its own thread. Tasks live in one
 * static, case-insensitive table shared by every instance and keyed by a 32-character hex GUID
 * ticket. A client starts a task, polls its status with the ticket, then fetches results, which
 * disposes the task; abort stops the thread and removes the entry. Synchronous calls raise
 * TaskManager.RunningQueries with Interlocked while they run.
 */
namespace SStatSvc.Communication
{
  using System;
  using System.Threading;
  using System.Collections;
  using System.Data;
  using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
  using System.Collections.Generic;
  using RalveLia.Data;
  using Newtonsoft.Json;

  public class SSQuery : MarshalByRefObject, IQuery, ITask
  {
    /// <summary>
    /// Shared by every SSQuery instance, and writes are made under SyncRoot. Lookup ignores case,
    /// so a ticket matches even if the client returns it in upper case.
    /// </summary>
    static Hashtable htTasks = System.Collections.Specialized.CollectionsUtil.CreateCaseInsensitiveHashtable();

    /// <summary>
    /// Starts a raw-query task and returns its ticket. Any exception is logged and "" is returned
    /// instead of a ticket, so callers must treat an empty string as failure.
    /// </summary>
    public string StartTask(string queryText)
    {
      try
      {
        QueryTask thisQuery = new QueryTask();
        thisQuery.ticket = Guid.NewGuid().ToString("N");
        thisQuery.TaskStatus.PercentComplete = 0;
        thisQuery.TaskStatus.CurrentAction = "Starting";
        thisQuery.finished = false;
        thisQuery.query = queryText;
        thisQuery.htTasksPtr = htTasks;
        thisQuery.dtExpires = DateTime.MaxValue;
        thisQuery.results = null;
        thisQuery.thdWork = new Thread(new ThreadStart(thisQuery.Go));
        thisQuery.thdWork.IsBackground = true;
        thisQuery.thdWork.Name = "Query_" + thisQuery.ticket;
        thisQuery.thdWork.Start();
        lock (htTasks.SyncRoot)
        {
          htTasks.Add(thisQuery.ticket, thisQuery);
        }
        return thisQuery.ticket;
      }
      catch (Exception ex)
      {
        SStatSvc.Utility.Log.Trace(ex);
        return "";
      }
    }

    /// <summary>
    /// Builds "finished|percent|action", for example "false|0|Starting" for a new task;
    /// bool.ToString gives "False", hence the ToLower. An unknown ticket makes the lookup null, and
    /// the resulting exception is logged and "" returned.
    /// </summary>
    public string GetTaskStatus(string ticket)
    {
      try
      {
        QueryTask thisQuery = (QueryTask)htTasks[ticket];
        return thisQuery.finished.ToString().ToLower() + "|" + thisQuery.TaskStatus.PercentComplete + "|" +
            thisQuery.TaskStatus.CurrentAction;
      }
      catch (Exception ex)
      {
        SStatSvc.Utility.Log.Trace(ex);
        return "";
      }
    }

    /// <summary>
    /// Copies the result DataSet before disposing the task, so the caller's data does not depend on
    /// what Dispose releases. If the ticket is unknown or results is still null, the exception is
    /// logged and null returned.
    /// </summary>
    public DataSet GetTaskResults(string ticket)
    {
      try
      {
        QueryTask thisQuery = (QueryTask)htTasks[ticket];
        DataSet myData = thisQuery.results.Copy();
        thisQuery.Dispose();
        return myData;
      }
      catch (Exception ex)
      {
        SStatSvc.Utility.Log.Trace(ex);
        return null;
      }
    }

    /// <summary>
    /// Stops the worker thread, disposes the task and removes its ticket under the table lock.
    /// Failures, such as an unknown ticket, are only logged.
    /// </summary>
    public void AbortTask(string ticket)
    {
      try
      {
        QueryTask thisQuery = (QueryTask)htTasks[ticket];
        thisQuery.thdWork.Abort();
        thisQuery.Dispose();
        lock (htTasks.SyncRoot)
          htTasks.Remove(ticket);
      }
      catch (Exception ex)
      {
        SStatSvc.Utility.Log.Trace(ex);
      }
    }


    /// <summary>
    /// Runs the query only for its side effects and discards the table. A query exception still
    /// propagates, after the finally block has lowered the counter.
    /// </summary>
    public void ExecuteReturnNothing(string queryText, string[] otherVariables)
    {
      System.Threading.Interlocked.Increment(ref Control.TaskManager.RunningQueries);
      try
      {
        ExecuteReturnDataTable(queryText, otherVariables);
      }
      finally
      {
        System.Threading.Interlocked.Decrement(ref Control.TaskManager.RunningQueries);
      }
    }

    public string ExecuteReturnString(string queryText, string[] otherVariables)
    {
      System.Threading.Interlocked.Increment(ref Control.TaskManager.RunningQueries);
      string retVal;
      try
      {
        retVal = ExecuteReturnXml(queryText, otherVariables);
      }
      finally
      {
        System.Threading.Interlocked.Decrement(ref Control.TaskManager.RunningQueries);
      }
      return retVal;
    }

    public string ExecuteReturnXml(string queryText, string[] otherVariables)
    {
      System.Threading.Interlocked.Increment(ref Control.TaskManager.RunningQueries);
      DataTable dt;
      try
      {
        dt = ExecuteReturnDataTable(queryText, otherVariables);
      }
      finally
      {
        System.Threading.Interlocked.Decrement(ref Control.TaskManager.RunningQueries);
      }
      // A null table yields an empty string rather than an empty XML document.
      if (dt == null)
      {
        return "";
      }
      // Wrapping the table in a DataSet named "result" makes <result> the XML root element.
      DataSet ds = new DataSet("result");
      ds.Tables.Add(dt);
      return ds.GetXml();
    }

    public DataTable ExecuteReturnDataTable(string queryText, string[] otherVariables)
    {
      return ExecuteReturnDataReturn(queryText, otherVariables).TableData;
    }

    /// <summary>
    /// Parses the text, attaches otherVariables, and runs it through QueryTable. On failure it
    /// lowers the counter, logs both the exception and the query text, then rethrows, so every
    /// caller above sees the error.
    /// </summary>
    public QueryDataReturn ExecuteReturnDataReturn(string queryText, string[] otherVariables)
    {
      QueryDataReturn returnVal = new QueryDataReturn();
      try
      {
        Interlocked.Increment(ref Control.TaskManager.RunningQueries);
        SStatSvc.SQL.SQLQuery query = SStatSvc.SQL.SQLQuery.Parse(queryText);
        query.otherVariables = otherVariables;
        returnVal = SStatSvc.SQL.QueryTable.ExecuteQuery(query);
        Interlocked.Decrement(ref Control.TaskManager.RunningQueries);
      }
      catch (Exception ex)
      {
        Interlocked.Decrement(ref Control.TaskManager.RunningQueries);
        SStatSvc.Utility.Log.Trace(ex);
        SStatSvc.Utility.Log.Trace("SQL Error: " + queryText, 99);
        throw ex;
      }
      return returnVal;
    }

    /// <summary>
    /// Rejects an unknown function name before creating anything, so a bad name throws
    /// ArgumentException and never yields a ticket.
    /// </summary>
    public string EnqueueQuery(string functionName, string inputsJson)
    {
      if (!QueryTask.Functions.ContainsKey(functionName))
        throw new ArgumentException("Unknown query function: " + functionName);
      QueryTask thisQuery = new QueryTask();
      thisQuery.ticket = Guid.NewGuid().ToString("N");
      thisQuery.TaskStatus.CurrentAction = "Starting";
      thisQuery.functionName = functionName;
      thisQuery.inputs = JsonConvert.DeserializeObject<QueryFunctionInputs>(inputsJson);
      thisQuery.htTasksPtr = htTasks;
      thisQuery.dtExpires = DateTime.MaxValue;
      thisQuery.thdWork = new Thread(new ThreadStart(thisQuery.GoFunction));
      thisQuery.thdWork.IsBackground = true;
      thisQuery.thdWork.Name = "Query_" + thisQuery.ticket;
      // The task is registered before its thread starts, so a status poll right after this returns
      // finds the ticket.
      lock (htTasks.SyncRoot)
      {
        htTasks.Add(thisQuery.ticket, thisQuery);
      }
      thisQuery.thdWork.Start();
      return thisQuery.ticket;
    }

    /// <summary>
    /// A QueryResult (JSON) without rows, Completed once the function has run; an unknown or expired
    /// ticket throws.
    /// </summary>
    public string GetQueryStatus(string ticket)
    {
      return JsonConvert.SerializeObject(new QueryResult { Completed = GetFunctionTask(ticket).finished });
    }

    /// <summary>
    /// While the task runs, returns an empty QueryResult and keeps the task. Once it has finished,
    /// returns functionResult and disposes the task.
    /// </summary>
    public string GetQueryResults(string ticket)
    {
      QueryTask thisQuery = GetFunctionTask(ticket);
      string json = JsonConvert.SerializeObject(thisQuery.finished ? thisQuery.functionResult : new QueryResult());
      if (thisQuery.finished)
        thisQuery.Dispose();
      return json;
    }

    public void AbortQuery(string ticket)
    {
      AbortTask(ticket);
    }

    /// <summary>
    /// Runs the function on the caller's thread with no ticket. If RunFunction returns, the result
    /// is always marked Completed.
    /// </summary>
    public string ExecuteAndWait(string functionName, string inputsJson)
    {
      QueryFunctionInputs inputs = JsonConvert.DeserializeObject<QueryFunctionInputs>(inputsJson);
      Interlocked.Increment(ref Control.TaskManager.RunningQueries);
      try
      {
        return JsonConvert.SerializeObject(new QueryResult { Completed = true, TableData = QueryTask.RunFunction(functionName, inputs, null) });
      }
      finally
      {
        Interlocked.Decrement(ref Control.TaskManager.RunningQueries);
      }
    }

    public List<string> GetAvailableQueries()
    {
      return new List<string>(QueryTask.Functions.Keys);
    }

    /// <summary>
    /// Each function's input names are copied into a new list, so callers cannot change the arrays
    /// held in QueryTask.Functions.
    /// </summary>
    public List<AvailableQueryResult> GetAvailableQueriesWithInputs()
    {
      List<AvailableQueryResult> list = new List<AvailableQueryResult>();
      foreach (KeyValuePair<string, string[]> function in QueryTask.Functions)
        list.Add(new AvailableQueryResult { QueryName = function.Key, Inputs = new List<string>(function.Value) });
      return list;
    }

    /// <summary>
    /// Rejects unknown tickets and tasks with no function name. Only EnqueueQuery assigns
    /// functionName; StartTask never does.
    /// </summary>
    private static QueryTask GetFunctionTask(string ticket)
    {
      QueryTask thisQuery = (QueryTask)htTasks[ticket];
      if (thisQuery == null || thisQuery.functionName == null)
        throw new ArgumentException("Unknown query ticket: " + ticket);
      return thisQuery;
    }
  }
}
