/*
 * Produces the HTML and plain-text bodies of a user's report email. If the request already has a
 * GUID, the stored results for the user's site are fetched. Otherwise DoReportRetrieval builds one
 * query per report setting, starts the retrieval through ServiceCommunication, and polls until it
 * finishes or gives up. The results are then rendered twice into one reused builder, as HTML and
 * as plain text.
 */
using System;
using System.Text;
using System.Threading;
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
    public class UserEmailReport : EmailReportBase
    {
        protected override void GetReportBody(out string html, out string text)
        {
            StringBuilder result = new StringBuilder();

            QueryDataReturn[] results;
            if (ReportRequestData.RequestGuid.HasValue())
                results = ServiceCommunication.GetReportRequestResults(CurrentUser.SiteID, ReportRequestData.RequestGuid);
            else
            {
                results = DoReportRetrieval(CurrentUser.SiteID, ReportRequestData);
                // After a synchronous retrieval, the request's GUID holds the fixed string
                // "synchronous" rather than a real request id.
                ReportRequestData.RequestGuid = "synchronous";
            }
            
            Renderer.DeliveryFormat = ReportDeliveryFormat.EmailHtml;
            Renderer.WriteReportResults(result, results, ReportRequestData);

            html = "<div class='reportbordered-container'>" + result.ToString() + "</div>";

            // Clearing the builder keeps the HTML out of the plain-text body.
            result.Length = 0;
            Renderer.DeliveryFormat = ReportDeliveryFormat.EmailPlainText;
            Renderer.WriteReportResults(result, results, ReportRequestData);

            text = result.ToString();
        }

        /// <summary>
        /// Runs a report inline. ReportQueryGenerator turns each setting into query text and extra
        /// values, and all queries go out in one request whose status is then polled. Results are
        /// fetched only when the state is Complete. If processing ends in any other state, or ten
        /// minutes pass, an empty array is returned.
        /// </summary>
        private QueryDataReturn[] DoReportRetrieval(int siteId, ReportRequestInfo reportRequestData)
        {
            ReportSettings[] settings = reportRequestData.MultiReportSettings;
            string[] queryText = new string[settings.Length];
            string[][] otherValues = new string[settings.Length][];

            // Convert report settings into a query text
            for (int i=0; i<settings.Length; i++)
            {
                ReportRenderItem renderItem = new ReportRenderItem(this.Renderer as ReportRenderer, settings[i], null, null);
                ReportQueryGenerator generator = new ReportQueryGenerator(renderItem, siteId, CurrentUser.UserName);
                generator.GenerateQuery();
                queryText[i] = generator.QueryText;
                otherValues[i] = generator.OtherValues;
            }

            // Send the query text off to have it run
            string requestGuid = ServiceCommunication.BeginReportDataRetrieval(siteId, queryText, otherValues);

            // Wait for the report results to come back
            int waitTimeInMinutes = 10;
            DateTime startDate = DateTime.Now;
            // The first status check comes after half a second, then once a second; with the
            // 10-minute limit that is at most about 600 checks, all blocking the calling thread.
            Thread.Sleep(500);
            ReportRequestStatus status = ServiceCommunication.GetReportRequestStatus(siteId, requestGuid);
            while (status.processingState == ReportRequestProcessingState.Processing)
            {
                if ((DateTime.Now - startDate).TotalMinutes >= waitTimeInMinutes)
                    break;
                Thread.Sleep(1000);
                status = ServiceCommunication.GetReportRequestStatus(siteId, requestGuid);
            }

            QueryDataReturn[] results = new QueryDataReturn[0];
            if (status.processingState == ReportRequestProcessingState.Complete)
                results = ServiceCommunication.GetReportRequestResults(siteId, requestGuid);
            
            return results;
        }

    }
}
