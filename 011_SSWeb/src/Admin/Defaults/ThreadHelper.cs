/*
 * Gathers the config_server settings of every configured server into one DataTable, querying the
 * servers in parallel. GetTheInfo starts one DoWork thread per server. It then polls until every
 * thread has ended or 90 seconds pass, and aborts the whole batch on timeout. Workers share the
 * data table and the errors list, and guard each with its SyncRoot lock. After the wait, each
 * recorded error becomes a row with status Error, so a server shows up either with its settings
 * and OK or with only its ID, name and Error.
 */
namespace SSWeb.Admin.Defaults
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Threading;

    using RalveLia.Config;

    using SSWeb.HelperClasses;

    public class ThreadHelper
    {
        /// <summary>
        /// Holds strings of the form "id|name|exception text" added by DoWork; GetTheInfo turns
        /// each into an Error row.
        /// </summary>
        public ArrayList errors = new ArrayList();
        /// <summary>
        /// Filled only when the 90-second limit is reached, with the Name of every started thread.
        /// </summary>
        public ArrayList timedOut = new ArrayList();
        public DataTable data;
        public CustomPage page;
        
        /// <summary>
        /// Each call uses a fresh instance, so each call gets its own table and lists.
        /// </summary>
        public static DataTable GetInfo()
        {
            ThreadHelper threadedList = new ThreadHelper();
            return threadedList.GetTheInfo();
        }

        public DataTable GetTheInfo()
        {
            List<Thread> threads = new List<Thread>();
            // A single deadline for the whole batch, not one per server.
            DateTime end = DateTime.Now.AddSeconds(90);
            bool keepChecking = false;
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

            foreach (ConfigServer c in ConfigServer.GetAll())
            {
                var t = new Thread(DoWork);
                t.Start(new DoWorkArgs { ID = c.ID, Name = c.Name });
                threads.Add(t);
            }

            // keepChecking becomes true only on a pass where no thread is alive; otherwise the
            // loop sleeps 40 ms and checks again.
            while (keepChecking == false)
            {
                if (DateTime.Now > end)
                {
                    // Every thread in the list is aborted, including threads that have already
                    // finished.
                    foreach (Thread t in threads)
                    {
                        t.Abort();
                        timedOut.Add(t.Name);
                    }
                    break;
                }
                keepChecking = true;
                if (threads.Any(t => t.IsAlive))
                {
                    keepChecking = false;
                    Thread.Sleep(40);
                }
            }

            foreach (string error in errors)
            {
                // Only the first two fields are used, so '|' characters inside the exception text
                // do no harm. For example, "7|Alpha|System.Exception: ..." gives ServerID 7,
                // ServerName Alpha, status Error, and leaves the other columns empty.
                var info = error.Split('|');
                if (info.Length >= 2)
                {
                    lock (data.Rows.SyncRoot)
                    {
                        DataRow errRow = data.NewRow();
                        errRow["ServerID"] = info[0];
                        errRow["ServerName"] = info[1];
                        errRow["status"] = "Error";
                        data.Rows.Add(errRow);
                    }
                }
            }

            return data;
        }

        protected void DoWork(object args)
        {
            // Any argument other than a DoWorkArgs ends the thread without adding a row or an
            // error.
            DoWorkArgs o = args as DoWorkArgs;
            if (o == null) return;
            int id = o.ID;
            string name = o.Name;
            try
            {
                // NewRow and Rows.Add run under the rows' SyncRoot, as several threads share the table.
                DataRow newRow;
                lock (data.Rows.SyncRoot)
                {
                    newRow = data.NewRow();
                }
                try
                {
                    newRow["ServerID"] = id.ToString();
                    newRow["ServerName"] = name;
                    var server = ConfigServer.GetOne(id);
                    // The timeout is passed in milliseconds: QueryTimeoutSeconds times 1000.
                    var d = ServiceCommunication.ExecuteQuery(server.IP, "select * from config_server", new string[0], XmlAppSettings.QueryTimeoutSeconds*1000).TableData;

                    // Copies each settings column by name from the first result row. An empty
                    // result or a missing column throws, and that server is recorded as an error
                    // instead.
                    foreach (DataColumn c in data.Columns)
                    {
                        if (c.ColumnName.ToLower() != "serverid" && c.ColumnName.ToLower() != "servername" && c.ColumnName.ToLower() != "status")
                        {
                            newRow[c.ColumnName] = d.Rows[0][c.ColumnName];
                        }
                    }
                    // The row gets status OK and joins the table only after every copy has
                    // succeeded.
                    newRow["status"] = "OK";
                    lock (data.Rows.SyncRoot)
                    {
                        data.Rows.Add(newRow);
                    }
                }
                catch (Exception ex)
                {
                    // A failed server leaves no row here; GetTheInfo adds its Error row after the
                    // wait.
                    lock (errors.SyncRoot)
                    {
                        errors.Add(id + "|" + name + "|" + ex);
                    }
                }
            }
            catch (Exception ex)
            {
                lock (errors.SyncRoot)
                {
                    errors.Add(id + "|" + name + "|" + ex);
                }
            }
        }

        /// <summary>
        /// Carries a server's ID and name to a worker through the single object argument of
        /// Thread.Start.
        /// </summary>
        protected class DoWorkArgs
        {
            public int ID { get; set; }
            public string Name { get; set; }
        }
    }
}
