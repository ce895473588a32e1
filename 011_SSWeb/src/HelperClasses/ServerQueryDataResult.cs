/*
 * Pairs one server's query result with the configuration of the server it came from, as merged by
 * ServerReportsTableCombiner.
 */
namespace SSWeb.HelperClasses
{
    using System.Web;

    using RalveLia.Config.ConfigFiles;
    using RalveLia.Config.Remoting.POCO;

    public class ServerQueryDataResult
    {
        public QueryDataReturn queryData;
        public ConfigServer server;
    }
}
