/*
 * Lists the undismissed site tuning errors that the service reports for one page, giving each
 * error's type, severity, description and details in a grid below a header naming the page. An
 * error belongs to the page when its url equals the url in the query string, or when its path and
 * query do.
 */
namespace SSWeb.Client
{
    using System;
    using System.Linq;
    using System.Web;
    using System.Web.UI.WebControls;

    using RalveLia.Config.SiteTuning;
    using EvbeDex.Common;
    using EvbeDex.HyperControls;
    using EvbeDex.Web.Controls;

    using SSWeb.HelperClasses;

    /// <summary>
    /// The site tuning errors of one page of the site (the url given, as the errors list links it:
    /// its path and query, or the whole address).
    /// </summary>
    public class frmPageDetails : CustomPage
    {
        protected TiledItem detailItems;
        protected Literal lblInfo;
        protected HyperGrid HyperGrid1;

        private string Url { get { return Request.QueryString["url"] ?? ""; } }

        protected override void OnInit(EventArgs e)
        {
            Load += Page_Load;
            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.PageDetails;
            detailItems.HeaderText = GlobalStrings.Details;
            detailItems.AddSubHeader(GlobalStrings.Page, HttpUtility.HtmlEncode(Url));

            // Because an absolute error url also matches by its path and query, an error recorded
            // with a full address whose path and query are /shop?id=2 shows for url=/shop?id=2.
            var errors = ServiceCommunication.GetSiteTuningErrors().collections
                .Where(error => !error.isDismissed && (error.url == Url || LocalPath(error.url) == Url))
                .Select(error => new
                {
                    Type = ResourceManager.GetGlobalResourceString("~SiteTuning_" + error.errorType),
                    Severity = error.errorPriority == ErrorPriority.High ? GlobalStrings.High : error.errorPriority == ErrorPriority.Medium ? GlobalStrings.Medium : GlobalStrings.Low,
                    Description = Description(error),
                    Details = HttpUtility.HtmlEncode(string.Join(", ", error.errorParams))
                }).ToList();
            // With no errors the info text says so, and the grid is still bound, to an empty list.
            if (errors.Count == 0)
                lblInfo.Text = Strings.Client.frmPageDetails.InfoNotAvailable;

            // Columns are cleared first because they are rebuilt on every load.
            HyperGrid1.Columns.Clear();
            HyperGrid1.AddColumn(new HGDataColumn("Type", GlobalStrings.Type));
            HyperGrid1.AddColumn(new HGDataColumn("Severity", GlobalStrings.Severity) { HorizontalAlign = HorizontalAlign.Center });
            HyperGrid1.AddColumn(new HGDataColumn("Description", GlobalStrings.Description));
            HyperGrid1.AddColumn(new HGDataColumn("Details", GlobalStrings.Details));
            HyperGrid1.DataSource = errors;
            HyperGrid1.DataBind();
        }

        private static string LocalPath(string url)
        {
            Uri uri;
            // Relative or unparsable urls are compared exactly as given.
            return Uri.TryCreate(url, UriKind.Absolute, out uri) ? uri.PathAndQuery : url;
        }

        /// <summary>
        /// The error type's description, its placeholders filled from the error's parameters and [PAGE]
        /// with the page (as SiteTuning.asmx fills it).
        /// </summary>
        private static string Description(SiteTuningError error)
        {
            string text = ResourceManager.GetGlobalResourceString("~SiteTuning_" + error.errorType + "_D");
            try
            {
                // Parameters are HTML-encoded before filling the placeholders, so "{0} broken
                // links" with parameter 3 gives "3 broken links". A text whose placeholders don't
                // fit the parameters throws FormatException and is kept unformatted, but [PAGE] is
                // still replaced.
                text = string.Format(text, error.errorParams.Select(p => (object)HttpUtility.HtmlEncode(p)).ToArray());
            }
            catch (FormatException)
            {
            }
            return text.Replace("[PAGE]", HttpUtility.HtmlEncode(error.url));
        }
    }
}
