/*
 * Holds one server's share of a report request: the target server, a status object created with it
 * that ServerQueryRequest aggregates, and a request id that starts empty.
 */
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting; using RalveLia.Config.Remoting.POCO;
using EvbeDex.Common;

namespace SSWeb.HelperClasses.ServerReporting
{
    public class ServerReportRequestStatus
    {
        public readonly ConfigServer server;
        public readonly ReportRequestStatus status = new ReportRequestStatus();
        public string RequestGuid = "";

        public ServerReportRequestStatus(ConfigServer server)
        {
            this.server = server;
        }
    }
}
