/*
 * Lets the user pick an interactive data-mining report for a file given in the query string, then
 * hands the choice to client script. The query value miningset decides which reports the list
 * offers, report preselects one of them, and file fills the filename box on first load. Clicking
 * the report button maps the file through the site's page aliases and emits a GetReportDataMine
 * call with the file and the selected report id.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses;

namespace SSWeb.Client.Popups
{
    public partial class frmDataMine : CustomPage
    {
        public string MiningSet
        {
            get { return Request.QueryString["miningset"]; }
        }
        protected override void OnInit(EventArgs e)
        {
            EvbeDex.Web.HttpHandlers.JavascriptHandler.RegisterCommonJSFile(this, "Reports/");
            Load += Page_Load;
            btnGetReport.Click += btnGetReport_Click;
            base.OnInit(e);
        }

        private void btnGetReport_Click(object sender, EventArgs e)
        {
            var fileName = Request.QueryString["file"] ?? "";
            // If an alias name matches the file name under EqualsInvariant, the alias's page
            // replaces the file name. Without a match, the raw query value is sent, or an empty
            // string when the parameter is absent.
            var pageAlias = SiteSettings.pageAliasList.FirstOrDefault(d => d.alias.EqualsInvariant(fileName));
            if (pageAlias != null)
                fileName = pageAlias.page;

            // Both values are encoded with JavaScriptStringEncode because they sit inside
            // double-quoted script literals. An unescaped quote or backslash from the query string
            // would otherwise end the literal early.
            var script = string.Format("GetReportDataMine(\"{0}\", \"{1}\");", HttpUtility.JavaScriptStringEncode(fileName), HttpUtility.JavaScriptStringEncode(lstInteractiveReports.SelectedValue));

            ScriptManager.RegisterStartupScript(Page, GetType(), "ShowReprocess", script, true);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.DataMining;
            // Filling the controls only on the first request keeps the user's list selection and
            // filename edits across postbacks, because the list items then come back from view
            // state.
            if (!IsPostBack)
            {
                txtFilename.Text = Request.QueryString["file"] ?? "";
                FillInteractiveReportsList();
            }
        }

        private void FillInteractiveReportsList()
        {
            lstInteractiveReports.Items.Clear();
            // A miningset of Url offers thirteen page-level reports and IPAddress offers two
            // IP-based reports. Any other value leaves the list empty.
            if (MiningSet.EqualsInvariant("Url"))
            {
                lstInteractiveReports.Items.Add(GlobalStrings.Query_IPBandwidth, "INT_IPBandwidth");
                lstInteractiveReports.Items.Add(GlobalStrings.Query_DailyActivity, "INT_DailyActivity");
                lstInteractiveReports.Items.Add(GlobalStrings.EntryPages, "INT_EntryPages");
                lstInteractiveReports.Items.Add(GlobalStrings.ExitPages, "INT_ExitPages");
                lstInteractiveReports.Items.Add(GlobalStrings.Query_QueryStrings, "INT_QueryStrings");
                lstInteractiveReports.Items.Add(GlobalStrings.Query_QueryItems, "INT_QueryItems");
                lstInteractiveReports.Items.Add(GlobalStrings.Query_Referrers, "INT_DirectReferrers");
                lstInteractiveReports.Items.Add(GlobalStrings.ReferringSites, "INT_InitialReferrers");
                lstInteractiveReports.Items.Add(GlobalStrings.Query_TopIPs, "INT_TopIPsByFile");
                lstInteractiveReports.Items.Add(GlobalStrings.Query_TopPathsByPage, "INT_TopPathsByVisitorsToPage");
                lstInteractiveReports.Items.Add(GlobalStrings.Query_Geographics, "INT_GeographicsByFile");
                lstInteractiveReports.Items.Add(GlobalStrings.Query_VisitsBeforeHit, "INT_VisitsBeforeHit");
                lstInteractiveReports.Items.Add(GlobalStrings.Query_Usernames, "INT_Users");
            }

            else if (MiningSet.EqualsInvariant("IPAddress"))
            {
                lstInteractiveReports.Items.Add(GlobalStrings.Query_TopFiles, "INT_TopFilesByIP");
                lstInteractiveReports.Items.Add(GlobalStrings.Query_TopPaths, "INT_TopPathsByIP");
            }

            // The report query value can only select an entry already added above, which is why it
            // is applied after the list is filled.
            var report = Request.QueryString["report"];
            if (report != null)
                lstInteractiveReports.SelectedValue = report;
        }
    }
}
