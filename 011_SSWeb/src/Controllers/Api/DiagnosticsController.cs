/*
 * Answers GET or POST at the absolute route api/ping with "ok", a simple liveness check.
 */
using System.Web.Http;


namespace SSWeb.Controllers.Api
{
    public class DiagnosticsController : ApiController
    {
        [HttpPost, HttpGet]
        [Route("~/api/ping")]
        public string Ping()
        {
            return "ok";
        }
    }
}
