/*
 * Lists the current site's SEO campaigns in a grid and lets the user add or delete them. Page_Load
 * binds the grid only on the first request, and the button handlers rebind it after they act.
 * NewButton_Click refuses a new campaign once the site holds SeoMaxCampaigns of them; otherwise it
 * leaves for the campaign editor. DeleteButton_Click deletes each checked campaign through
 * ServiceCommunication, rebinds the grid and reloads the parent frame's tree.
 */
namespace SSWeb.Client
{
    using System;
    using System.Linq;
    using System.Web.UI;
    using System.Web.UI.WebControls;

    using EvbeDex.HyperControls;
    using EvbeDex.Web;
    using EvbeDex.Web.Controls;

    using SSWeb.HelperClasses;

    /// <summary>
    /// The site's SEO campaigns (collections of keywords and competitors) as the statistics service
    /// keeps them: new opens frmSeoCampaignOverview, delete removes the checked ones.
    /// </summary>
    public class frmSeoCampaignsOverview : CustomPage
    {
        protected ButtonBarIcon NewButton;
        protected ButtonBarDeleteIcon DeleteButton;
        protected Literal lblNoCampaigns;
        protected UpdatePanel GridUpdatePanel;
        protected HyperGrid HyperGrid1;

        protected override void OnInit(EventArgs e)
        {
            Load += Page_Load;
            NewButton.Click += NewButton_Click;
            DeleteButton.Click += DeleteButton_Click;
            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.SeoCampaigns;
            // Checked on every load, first request or postback, so the message stays for as long
            // as the service is still creating the sample campaigns.
            if (ServiceCommunication.IsCreatingSampleSeo(CurrentUser.SiteID))
                ResultSuccess = Strings.Client.frmSeoCampaignsOverview.SeoGenerationInProgress;
            if (!IsPostBack)
                BindGrid();
        }

        private void NewButton_Click(object sender, EventArgs e)
        {
            // The test uses >= rather than ==, so with a limit of 5 a site holding 5 campaigns is
            // refused while a site holding 4 may add a fifth. The grid is rebound before returning
            // because Page_Load does not bind it on a postback.
            if (SiteSeoSettings.collections.Length >= SiteSettings.SeoMaxCampaigns)
            {
                ResultFailure = GlobalStrings.SeoCampaignLimitReached;
                BindGrid();
                return;
            }
            Response.Redirect(WebPath.VirtualAppPath + "Client/frmSeoCampaignOverview.aspx");
        }

        private void DeleteButton_Click(object sender, EventArgs e)
        {
            // CheckedRows holds campaign guids, because the checkbox column is bound to guid.
            foreach (string guid in HyperGrid1.CheckedRows)
                ServiceCommunication.DeleteSeoCollection(CurrentUser.SiteID, guid);
            // Rebinding after the loop shows the list as the service holds it after the deletes.
            BindGrid();
            // The tree in the parent frame lists the campaigns, so it is reloaded after a delete.
            ScriptManager.RegisterStartupScript(this, GetType(), "refreshTree", "if(parent.UpdateSection) parent.UpdateSection('reload');", true);
        }

        private void BindGrid()
        {
            var seo = ServiceCommunication.GetSeoSettings(CurrentUser.SiteID);
            // Set on every bind, so the message appears after the last campaign is deleted and is
            // cleared once a campaign exists.
            lblNoCampaigns.Text = seo.collections.Length == 0 ? GlobalStrings.NoSeoCampaigns : "";
            // Each bind builds the full column set anew, and BindGrid also runs on postbacks.
            HyperGrid1.Columns.Clear();
            HyperGrid1.AddColumn(new HGCheckBoxColumn("guid"));
            HyperGrid1.AddColumn(new HGDataColumn("name", GlobalStrings.CampaignName) { HtmlEncode = true });
            HyperGrid1.AddColumn(new HGNumberColumn("Keywords", GlobalStrings.Keywords));
            HyperGrid1.AddColumn(new HGNumberColumn("Competitors", GlobalStrings.Competitors));
            // The {0} in the URL is filled from the row's siteId, so the editor link carries that
            // value as SeoId.
            HyperGrid1.AddColumn(new HGUrlColumn("siteId", "frmSeoCampaignOverview.aspx?SeoId={0}"));
            // A double-click opens the campaign.
            HyperGrid1.DoubleClickUrlColumn = (HGUrlColumn)HyperGrid1.LastColumn;
            // Rows are sorted by name and reduced to counts: a campaign with 12 keyword IDs and 3
            // competitor IDs shows 12 and 3. The property names match the column fields above, and
            // guid feeds the checkbox column.
            HyperGrid1.DataSource = seo.collections.OrderBy(c => c.name).Select(c => new
            {
                c.guid,
                c.name,
                c.siteId,
                Keywords = c.keywordIds.Length,
                Competitors = c.competitorIds.Length
            }).ToList();
            HyperGrid1.DataBind();
        }
    }
}
