/*
 * Shows the statistics service's SEO tasks for one site in a grid, rebuilt on every load including
 * postbacks. The analyzer name of each task selects a localized resource string for its type. Each
 * message is HTML-encoded, and the completion percentage goes through the PercentCompleted format.
 */
namespace SSWeb.Admin
{
    using System;
    using System.Linq;
    using System.Web;

    using EvbeDex.Common;
    using EvbeDex.HyperControls;
    using EvbeDex.Web.Controls;

    using SSWeb.HelperClasses;

    /// <summary>
    /// The SEO work of the statistics service for the site given (SiteId), one line a task.
    /// </summary>
    public class frmSeoProcessingStatus : CustomPage
    {
        protected ButtonBarIcon btnRefresh;
        protected HyperGrid HyperGrid1;

        protected override void OnInit(EventArgs e)
        {
            Load += Page_Load;
            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.SEOStatusTitle;
            // Without SiteId the signed-in site is used.
            int siteId = Request.QueryInt("SiteId") ?? CurrentSite.ID;
            // Columns are cleared first so each rebuild doesn't add them twice.
            HyperGrid1.Columns.Clear();
            HyperGrid1.AddColumn(new HGDataColumn("Type", GlobalStrings.Type));
            HyperGrid1.AddColumn(new HGDataColumn("Message", GlobalStrings.Message));
            HyperGrid1.AddColumn(new HGDataColumn("Status", GlobalStrings.SeoStatus));
            HyperGrid1.DataSource = ServiceCommunication.GetSeoProcessingStatus(siteId).Select(s => new
            {
                Type = ResourceManager.GetGlobalResourceString("@SeoProcessingType_" + s.analyzer),
                Message = HttpUtility.HtmlEncode(s.message),
                Status = string.Format(GlobalStrings.PercentCompleted, s.percentComplete)
            }).ToList();
            HyperGrid1.DataBind();
        }
    }
}
