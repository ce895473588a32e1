/*
 * Serves a popup that streams report data or SEO suggestion lists to the browser as a CSV or
 * tab-delimited download. Page_Load fills the format list; the export button then clears the
 * page's controls, sends download headers, and picks a body builder by the report type kept in
 * session. Report types go through ReportRenderer using the request GUID stored in session, while
 * any other type is routed by the Requestor query value to one of the SEO suggestion writers.
 * Every path reads the same format choice, so the file name and the column separator match.
 */
using System;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.SessionState;
using RalveLia.Config;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using EvbeDex.Common;
using EvbeDex.Web.Controls;
using EvbeDex.HyperControls;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Reports;
using SSWeb.HelperClasses.Seo;
using SSWeb.HelperClasses.Utility;

namespace SSWeb.Client.Popups
{
    /// <summary>
    ///		This is a client popup dialog window used for exporting data of reports.
    /// </summary>
    public class frmExportReport : CustomPage
    {
        protected ButtonBarIcon btnCancel;
        protected ButtonBarIcon btnExport;
        protected DropDownSetting lstExport;
        private string _requestor;

        #region Protected Items
        /// <summary>
        /// Read from the query string once per request and then cached; a missing Requestor becomes
        /// an empty string, which GetNonReportBody maps to an empty export.
        /// </summary>
        private string Requestor { get { return _requestor ?? (_requestor = Request.QueryString["Requestor"] ?? ""); } }
        /// <summary>
        /// Backed by the session key ClientReportRequestInfo, so a request set up by another page
        /// in the same session is seen here; the first read in a session stores and returns a new
        /// empty ReportRequestInfo.
        /// </summary>
        public ReportRequestInfo ReportRequestData
        {
            get 
            { 
                return (ReportRequestInfo)(Session["ClientReportRequestInfo"] ?? (Session["ClientReportRequestInfo"]=new ReportRequestInfo()));
            }
            set
            {
                Session["ClientReportRequestInfo"] = value;
            }
        }
        #endregion

        #region Event Handlers
        protected override void OnInit(EventArgs e)
        {
            // Only the export button and the load handler are wired here; btnCancel gets no
            // server-side handler.
            btnExport.Click += btnExport_Click;
            Load += this.Page_Load;
            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            // The two format options are added only on the first request, so the list is not
            // filled a second time on the export postback.
            if (!IsPostBack)
            {
                lstExport.Items.Add(GlobalStrings.ExportType_CSV,"CSV");
                lstExport.Items.Add(GlobalStrings.ExportType_TAB,"TAB");
            }
        }

        private void btnExport_Click(object sender, EventArgs e)
        {
            // Removing the controls keeps the page's own markup out of the downloaded file, which
            // should hold only what Response.Write sends below.
            Controls.Clear();
            
            //Generate file
            Response.BufferOutput = false;
            // With buffering off, Flush sends the status and headers at once, before the body is
            // built, so the content type and attachment name must be set before that call.
            Response.Clear();
            Response.ContentType = "application/octet-stream";
            if(lstExport.SelectedValue=="CSV")
                Response.AddHeader("content-disposition", "attachment; filename=\"ExportedData.csv\"");
            else
                Response.AddHeader("content-disposition", "attachment; filename=\"ExportedData.txt\"");
            Response.Flush();
            string result="";
            // Saved report kinds are rendered from service results; anything else, such as the SEO
            // suggestion lists, is built from session data chosen by Requestor.
            switch (ReportRequestData.ReportType)
            {
                case ReportTypes.ReportItem:
                case ReportTypes.Favorite:
                case ReportTypes.Custom:
                case ReportTypes.Interactive:
                    result = GetReportBody();
                    break;
                default:
                    result = GetNonReportBody();
                    break;
            }
            Response.Write(result);
        }

        /// <summary>
        /// Asks the service for the results of the request whose GUID is in session and has
        /// ReportRenderer write them in the comma or tab format, passing along the session request
        /// info.
        /// </summary>
        private string GetReportBody()
        {
            ReportRenderer theRenderer;
            theRenderer = new ReportRenderer(CurrentUser, CurrentSite);
            if (lstExport.SelectedValue=="CSV")
                theRenderer.DeliveryFormat=ReportDeliveryFormat.ExportCommaSeparated;
            else
                theRenderer.DeliveryFormat=ReportDeliveryFormat.ExportTabDelimited;
            StringBuilder resultBody = new StringBuilder();
            QueryDataReturn[] results = ServiceCommunication.GetReportRequestResults(CurrentUser.SiteID, ReportRequestData.RequestGuid);
            theRenderer.WriteReportResults(resultBody, results, ReportRequestData);
            return resultBody.ToString();
        }

        /// <summary>
        /// While this still holds its initial value, ActiveFilterSetContent returns an empty string
        /// without looking up the user.
        /// </summary>
        private string ActiveFilterSet = "32A21FBCC3ED4d24A2E81ABB427296FC";
        protected string ActiveFilterSetName = "";

        /// <summary>
        /// Finds the filter set whose guid equals ActiveFilterSet among the current account's sets,
        /// falling back to the user's default set; when several match, the last one wins. Reading
        /// it also sets ActiveFilterSetName. The result is every non-empty filter trimmed and
        /// joined by CRLF, with the trailing break trimmed, so filters " a " and "b" give a, CRLF,
        /// b.
        /// </summary>
        public string ActiveFilterSetContent
        {
            get
            {
                if (ActiveFilterSet == "32A21FBCC3ED4d24A2E81ABB427296FC")
                    return "";
                //Get the filter set of the current view.
                Authentication auth = Authentication.ActiveAccount;
                ConfigUser userInfo = ConfigUser.GetOne(auth.SiteID, auth.Username, false);
                FilterSet theFilterSet = null;
                foreach(FilterSet fs in userInfo.filterSets)
                {
                    if(fs.guid==ActiveFilterSet)
                    {
                        ActiveFilterSetName = fs.name;
                        theFilterSet = fs;
                    }
                }
                // The default set is tried only when ActiveFilterSet is non-empty; an empty value
                // with no match yields an empty result.
                if (theFilterSet==null && ActiveFilterSet!="")
                {
                    foreach(FilterSet fs in userInfo.filterSets)
                    {
                        if(fs.guid==userInfo.DefaultFilterSetGuid)
                        {
                            ActiveFilterSetName = fs.name;
                            theFilterSet = fs;
                        }
                    }
                }
                if(theFilterSet==null)
                    return "";
                StringBuilder content = new StringBuilder();
                foreach(string filterThis in theFilterSet.filters)
                {
                    if (filterThis.Length==0)
                        continue;
                    content.Append(filterThis.Trim());
                    content.Append("\r\n");
                }
                return content.ToString().Trim();
                
            }
        }
        protected void LoadActiveFilterSet()
        {
        }

        #region Other types of export

        private string GetNonReportBody()
        {
            // Matching ignores case because Requestor is lowered first; an unknown or missing
            // Requestor produces an empty file, since the headers were already sent.
            switch(Requestor.ToLowerInvariant())
            {
                case "seokeywordsuggestions":
                    return GetSeoKeywordSuggestionsBody();

                case "seocompetitorsuggestions":
                    return GetSeoCompetitorSuggestionsBody();

                default:
                    return "";
            }
        }

        /// <summary>
        /// Builds a three-column export of name, URL and score from the suggested competitors held
        /// in session, sorted by the site's SEO settings; only the score column is centered and
        /// left without HTML encoding.
        /// </summary>
        private string GetSeoCompetitorSuggestionsBody()
        {
            string title = GlobalStrings.ReportItem_SeoSuggestedCompetitors;
            string[] colNames = new string[] { GlobalStrings.SuggestedCompetitor, GlobalStrings.URL, GlobalStrings.Score };
            ReportColumnSettings[] colSettings = new ReportColumnSettings[]
            {
                new ReportColumnSettings { horizontalAlignment=ReportColumnHorizontalAlignment.Left, htmlEncode=true},
                new ReportColumnSettings { horizontalAlignment=ReportColumnHorizontalAlignment.Left, htmlEncode=true},
                new ReportColumnSettings { horizontalAlignment=ReportColumnHorizontalAlignment.Center, htmlEncode=false}
            };
            ReportWriter rw = new ReportWriter(title, colNames, colSettings);

            SeoSuggestedCompetitorSessionItem[] items = SeoHelper.GetSeoSuggestedCompetitorSessionData();
            items = SeoHelper.SortSuggestedCompetitors(items, SiteSeoSettings);
            foreach (SeoSuggestedCompetitorSessionItem item in items)
            {
                string[] rowData = new string[] { item.Name, item.Url, item.Score.ToString() };
                rw.AddRow(rowData);
            }

            // Tab is the default, so any selected value other than CSV gives tab-delimited text.
            char colSep = '\t';
            if (lstExport.SelectedValue == "CSV")
                colSep = ',';
            return rw.GetExportText(colSep);
        }

        /// <summary>
        /// Same shape as the competitor export, but rows carry the keyword, its IsKeywordText value
        /// and the search count formatted by FormatSearchCount; the last two columns are centered
        /// and not HTML encoded.
        /// </summary>
        private string GetSeoKeywordSuggestionsBody()
        {
            string title = GlobalStrings.ReportItem_SeoSuggestedKeywords;
            string[] colNames = new string[] { GlobalStrings.SuggestedKeyword, GlobalStrings.Keyword, GlobalStrings.SearchCount };
            ReportColumnSettings[] colSettings = new ReportColumnSettings[]
            {
                new ReportColumnSettings { horizontalAlignment=ReportColumnHorizontalAlignment.Left, htmlEncode=true},
                new ReportColumnSettings { horizontalAlignment=ReportColumnHorizontalAlignment.Center, htmlEncode=false},
                new ReportColumnSettings { horizontalAlignment=ReportColumnHorizontalAlignment.Center, htmlEncode=false}
            };
            ReportWriter rw = new ReportWriter(title, colNames, colSettings);

            SeoSuggestedKeywordSessionItem[] items = SeoHelper.GetSeoSuggestedKeywordSessionData();
            items = SeoHelper.SortSuggestedKeywords(items, SiteSeoSettings);
            foreach (SeoSuggestedKeywordSessionItem item in items)
            {
                string[] rowData = new string[] { item.Keyword, item.IsKeywordText, SeoSuggestedKeywordSessionItem.FormatSearchCount(item.SearchCount) };
                rw.AddRow(rowData);
            }

            char colSep = '\t';
            if (lstExport.SelectedValue == "CSV")
                colSep = ',';
            return rw.GetExportText(colSep);
        }
        #endregion 
        #endregion
    }
}
