/*
 * Produces the HTML and plain-text bodies of a report email from results already stored under the
 * request's GUID. The same results are rendered twice into one reused builder, once for each
 * delivery format. The HTML output is wrapped in a bordered container div.
 */
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using RalveLia.Config;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using SSWeb.HelperClasses.Reports;
using SSWeb.HelperClasses.ServerReporting;

namespace SSWeb.HelperClasses.Email
{
    public class SystemEmailReport : EmailReportBase
    {
        protected override void GetReportBody(out string html, out string text)
        {
            StringBuilder result = new StringBuilder();

            QueryDataReturn[] results = ServerQueryRequestManager.GetReportRequestResults(ReportRequestData.RequestGuid);

            Renderer.DeliveryFormat = ReportDeliveryFormat.EmailHtml;
            Renderer.WriteReportResults(result, results, ReportRequestData);

            html = "<div class='reportbordered-container'>" + result.ToString() + "</div>";

            // Clearing the builder keeps the HTML out of the plain-text body.
            result.Length = 0;
            Renderer.DeliveryFormat = ReportDeliveryFormat.EmailPlainText;
            Renderer.WriteReportResults(result, results, ReportRequestData);

            text = result.ToString();
        }
    }
}
