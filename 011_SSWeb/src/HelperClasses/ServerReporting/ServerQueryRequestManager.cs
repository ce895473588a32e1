using System;
using System.Collections.Generic;
using System.Linq;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.POCO;
using EvbeDex.Common;
using EvbeDex.Common.ExtensionMethods;
using EvbeDex.Common.Utilities;
using SSWeb.HelperClasses.Reports;

namespace SSWeb.HelperClasses.ServerReporting
{
    public static class ServerQueryRequestManager
    {
        /// <summary>
        /// Shared by all requests; every dictionary read and write goes through
        /// ReportRequestLockObj.
        /// </summary>
        private static readonly Dictionary<string, ServerQueryRequest> ReportRequestDict = new Dictionary<string, ServerQueryRequest>();
        private static readonly object ReportRequestLockObj = new object();
        private static DateTime _lastCleanDate = DateTime.Now;

        public static ReportRequestStatus GetReportRequestStatus(string requestGuid)
        {
            CleanOldEntries();

            ServerQueryRequest report;
            using(ReportRequestLockObj.FullLock())
                ReportRequestDict.TryGetValue(requestGuid, out report);
            
            // An unknown or expired id reports Canceled, so callers stop polling.
            if (report == null)
                return new ReportRequestStatus { processingState = ReportRequestProcessingState.Canceled };

            var returnValue = new ReportRequestStatus
            {
                exception = report.Status.exception,
                percentComplete = report.Status.percentComplete,
                processingState = report.Status.processingState
            };

            // Progress within an app hovers around 98, progress within SSP hovers at 95. Remote means combining results, which is much faster and doesn't jump all
            // the way up to 99% before pausing at 100% for a while for no reason at all
            // Remote includes local server results, which means it can eventually get to 100, but since the display doesn't expect to get to 100 until everything is
            // done, we just cap it at 99
            if (returnValue.processingState == ReportRequestProcessingState.Completed)
                returnValue.percentComplete = 100;
            else if (returnValue.processingState == ReportRequestProcessingState.Processing && returnValue.percentComplete >= 100)
                returnValue.percentComplete = 99;
            else if (returnValue.percentComplete > 100)
                returnValue.percentComplete = 99;
            
            // Polling refreshes the timestamp, so entries last until two hours after their most
            // recent status request.
            report.LastRequestDate = DateTime.Now;
            return returnValue;
        }

        public static QueryDataReturn[] GetReportRequestResults(string requestGuid)
        {
            CleanOldEntries();

            ServerQueryRequest report;
            using(ReportRequestLockObj.FullLock())
                ReportRequestDict.TryGetValue(requestGuid, out report);

            if (report != null)
                return report.Results;

            return new QueryDataReturn[0]; // No results for invalid id or null report
        }

        public static void CancelReportRequest(string requestGuid)
        {
            ServerQueryRequest report;
            using(ReportRequestLockObj.FullLock())
                ReportRequestDict.TryGetValue(requestGuid, out report);
            
            if (report != null)
                report.CancelReportRetrieval();
        }

        private static void CleanOldEntries()
        {
            // Runs at most once an hour and is not locked, so two callers may both enter; the
            // sweep tolerates that.
            TimeSpan lastCleanDiff = DateTime.Now - _lastCleanDate;
            if (lastCleanDiff.TotalHours <= 1) 
                return;

            using(ReportRequestLockObj.FullLock())
            {
                try
                {
                    // Keys are copied first because entries are removed while enumerating.
                    foreach (string guid in ReportRequestDict.Keys.ToArray())
                    {
                        ServerQueryRequest report;
                        if (!ReportRequestDict.TryGetValue(guid, out report))
                            continue;
                        if ((DateTime.Now - report.LastRequestDate).TotalHours <= 2) 
                            continue;
                        ReportRequestDict.Remove(guid);
                    }
                }
                catch{}
                finally { _lastCleanDate = DateTime.Now; }
            }
        }
    }
}
