/*
 * Shows a print preview popup. OnInit registers the reporting CSS and report scripts, and the
 * first load adds a startup call that builds the report on the client from the query string's
 * query value. A postback instead emits script that closes the window, except when jQuery reports
 * webkit and window.chrome is present.
 */
using System;
using EvbeDex.Web.HttpHandlers;
using SSWeb.HelperClasses;

namespace SSWeb.Client.Popups
{
    public partial class frmPrintPreview : CustomPage
    {
        protected override void OnInit(EventArgs e)
        {
            CommonCssHandler.RegisterCommonCssFile(this, "Reporting/");
            JavascriptHandler.RegisterCommonJSFile(this, "Reports/");
            Load += (Page_Load);
            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.PrintPreview;
            lblSiteNameHeader.Text = $"<div class='printonly-inline printed-site-name'>{GlobalStrings.Site}: {CurrentSite.Name}</div>";

            if (!IsPostBack)
            {
                GenerateReport();
            }
            else
            {
                System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(), "CloseWindow", "if(!($.browser.webkit && !!window.chrome)){window.close();}", true);
            }
        }

        private void GenerateReport()
        {
            // JavaScriptStringEncode escapes the query so it can sit inside the double-quoted
            // script argument below.
            var itemQuery = System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString["query"]);
            var scriptText = $"$(function() {{  GenerateReportItem(\"{itemQuery}\"); }});";
            System.Web.UI.ScriptManager.RegisterStartupScript(Page, GetType(), "GenerateReportItem", scriptText, true);
        }
    }
}
