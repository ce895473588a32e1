/*
 * Tracks one report query that runs on one configured server or, when the settings' ServerId is 0,
 * on every configured server. The constructor creates one ServerReportRequestStatus per target
 * server. The Status property folds their states and progress into a single aggregate status,
 * recomputing it on each read until it leaves Queued and Processing, after which it stays fixed.
 * Results and LastRequestDate are public so ServerQueryRequestManager can hand out results and
 * stamp each poll.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.POCO;
using SSWeb.HelperClasses.Reports;

namespace SSWeb.HelperClasses.ServerReporting
{
    public class ServerQueryRequest
    {
        private readonly ReportRequestArgs Args = new ReportRequestArgs();
        public QueryDataReturn[] Results = new QueryDataReturn[0];
        /// <summary>
        /// ServerQueryRequestManager resets this on every status poll and drops requests not polled
        /// for more than two hours.
        /// </summary>
        public DateTime LastRequestDate = DateTime.Now;

        private readonly List<ServerReportRequestStatus> _serverStatusList = new List<ServerReportRequestStatus>();
        private readonly ReportSettings _theReportSettings = new ReportSettings();
        private readonly ReportRequestStatus _totalStatus = new ReportRequestStatus();

        public ServerQueryRequest(ReportRequestArgs args, ReportSettings reportSettings)
        {
            Args = args;
            _theReportSettings = reportSettings;
            _totalStatus.processingState = ReportRequestProcessingState.Queued;

            // ServerId 0 selects every configured server; any other value targets only that one
            // server.
            if (reportSettings.ServerId == 0) // grand unified reporting
            {
                // Create a server request per configured server 
                ConfigServer[] servers = ConfigServer.GetAll();
                foreach (var server in servers)
                    _serverStatusList.Add(new ServerReportRequestStatus(server));
            }
            else
            {
                ConfigServer server = ConfigServer.GetOne(reportSettings.ServerId);
                _serverStatusList.Add(new ServerReportRequestStatus(server));
            }
        }
        
        /// <summary>
        /// The total is only recalculated while the overall state is Queued or Processing; in every
        /// other state the stored value is returned.
        /// </summary>
        public ReportRequestStatus Status
        {
            get
            {
                // if all servers have finished working on the report, individual statuses will no 
                // longer be queued or working, so we compute our overall report status based on them
                if (_totalStatus.processingState == ReportRequestProcessingState.Queued ||
                    _totalStatus.processingState == ReportRequestProcessingState.Processing)
                    UpdateTotalStatus();

                return _totalStatus;
            }
        }

        public void CancelReportRetrieval()
        {
            foreach (ServerReportRequestStatus status in _serverStatusList)
            {
            }
        }

        /// <summary>
        /// Averages per-server progress. Processing servers give their percentComplete, capped at
        /// 100. Queued, Completed, Canceled and Exception servers count as 100. Example: servers at
        /// Completed, Processing 40 and Processing 130 give 100, 40 and 100, which average to 80.
        /// Average throws on an empty list, so at least one server entry is needed.
        /// </summary>
        private void UpdateTotalStatus()
        {
            var percentages = new List<uint>();

            foreach (ServerReportRequestStatus server in _serverStatusList)
            {
                switch (server.status.processingState)
                {
                    case ReportRequestProcessingState.Queued:
                    case ReportRequestProcessingState.Completed:
                    case ReportRequestProcessingState.Canceled:
                    case ReportRequestProcessingState.Exception:
                        percentages.Add(100);
                        break;
                    case ReportRequestProcessingState.Processing:
                        percentages.Add(server.status.percentComplete > 100 ? 100 : server.status.percentComplete);
                        break;
                }
            }

            // The cast truncates the double average, so 66.5 becomes 66.
            _totalStatus.percentComplete = (uint)percentages.Average(u => u);

            // The total becomes Completed once no server is Queued or Processing, even if some
            // were Canceled or hit an Exception. If servers are still Queued but none is
            // Processing, the previous state is kept.
            if (_serverStatusList.All(s => s.status.processingState != ReportRequestProcessingState.Queued &&
                                           s.status.processingState != ReportRequestProcessingState.Processing))
                _totalStatus.processingState = ReportRequestProcessingState.Completed;
            else if (_serverStatusList.Any(s => s.status.processingState == ReportRequestProcessingState.Processing))
                _totalStatus.processingState = ReportRequestProcessingState.Processing;
        }
    }
}
