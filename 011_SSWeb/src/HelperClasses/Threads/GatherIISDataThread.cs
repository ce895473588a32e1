/*
 * A background job that fetches the list of IIS sites from one remote server and exposes progress
 * and results for polling. GetInstance keeps one instance per IP in a static Hashtable under a
 * lock, and ClearInstance aborts and removes it. The base class runs ThreadFunc through TS, which
 * moves Status through "Retrieving" and "Examining" to "Success" or "Problem", with PercentageDone
 * at 0, 50 and 100. It also fills results with IISData entries, so results read before "Success"
 * may be partial.
 */
using System;
using System.Collections.Generic;
using System.Collections;

namespace SSWeb.HelperClasses.Threads
{
    public class GatherIISDataThread : BackgroundProcessThread
    {
        protected string ServerIP = "";
        protected string ServerVerificationKey = "";

        public ArrayList results = new ArrayList();
        public string Status = "";

        /// <summary>
        /// SiteID holds the remote SiteName, and SiteName holds the remote SiteDescription.
        /// </summary>
        public class IISData
        {
            public string SiteID = "";
            public string SiteName = "";
            public string DefaultDocs = "";
            public string LogPath = "";
            public string HostHeaders = "";
        }

        /// <summary>
        /// The constructor is protected, so instances come from GetInstance; a null IP becomes ""
        /// in the thread name.
        /// </summary>
        protected GatherIISDataThread(string IP, string verifyKey)
        {
            this.ServerIP = IP ?? "";
            this.ServerVerificationKey = verifyKey;
            this.Name = "GatherIISDataThread_" + this.ServerIP;
        }

        private static Hashtable mainobject = new Hashtable();
        /// <summary>
        /// verifyKey is used only when the instance is first created; later calls for the same IP
        /// return the existing instance with its original key.
        /// </summary>
        public static GatherIISDataThread GetInstance(string IP, string verifyKey)
        {
            lock (mainobject.SyncRoot)
            {
                if (mainobject[IP] == null)
                {
                    GatherIISDataThread info = new GatherIISDataThread(IP, verifyKey);
                    mainobject[IP] = info;
                }
                return (GatherIISDataThread)mainobject[IP];
            }
        }

        public static void ClearInstance(string IP)
        {
            lock (mainobject.SyncRoot)
            {
                // Abort is called only on an existing entry; removing a missing key does nothing.
                if (mainobject[IP] != null)
                    ((GatherIISDataThread)mainobject[IP]).Abort();
                mainobject.Remove(IP);
            }
        }

        protected override System.Threading.ThreadStart TS
        {
            get { return new System.Threading.ThreadStart(this.ThreadFunc); }
        }

        private void ThreadFunc()
        {
            this.Status = "Retrieving";
            this.PercentageDone = 0;
            // Results are cleared first so that a rerun does not append to the last list.
            this.results.Clear();

            try
            {
                // If the server is inactive, the job ends as "Problem" at 100% without a remote
                // call.
                if (!ServiceCheck.IsServerActive(ServerIP))
                {
                    this.Status = "Problem";
                    this.PercentageDone = 100;
                    return;
                }

                // 6.7: Changes to a Web service call, so need to use Query Object
                var iis = QueryHelperFunctions.GetServerOperationsObject(ServerIP, -1);
                // Sites come from the remote operations object, with the verification key passed
                // to GetIisSites.
                System.Collections.Generic.List<RalveLia.Config.Remoting.POCO.IisSiteInfo> sites = iis.GetIisSites(ServerVerificationKey);

                this.Status = "Examining";
                this.PercentageDone = 50;
                foreach(var s in sites)
                {
                    IISData idata = new IISData();

                    idata.SiteID = s.SiteName; 
                    idata.SiteName = s.SiteDescription;
                    idata.DefaultDocs = s.DefaultDocs;
                    idata.LogPath = s.LogPath;
                    idata.HostHeaders = s.HostHeaders;

                    results.Add(idata);
                }

                this.Status = "Success";
                this.PercentageDone = 100;
            }
            catch (Exception)
            {
                this.Status = "Problem";
                this.PercentageDone = 100;
            }
        }
    }
}
