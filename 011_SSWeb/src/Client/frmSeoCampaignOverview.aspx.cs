/*
 * Edits one SEO campaign: its name, the site's own url, and its keyword and competitor lists. The
 * lists live under fixed session keys. SetValues loads them from the saved campaign on the first
 * request, unless the session already holds this campaign's unsaved lists. The add popups call the
 * registered RefreshCampaign script, which posts back through RefreshGridLink to redraw the grids.
 * Save checks the name and the site's limits, sends the campaign, its site entry and both lists to
 * the service, and returns to the campaigns overview.
 */
namespace SSWeb.Client
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Web.UI;
    using System.Web.UI.WebControls;

    using RalveLia.Config.SEO;
    using EvbeDex.HyperControls;
    using EvbeDex.Web;
    using EvbeDex.Web.WebControls;
    using MenuItem = EvbeDex.Web.WebControls.MenuItem;

    using SSWeb.HelperClasses;

    /// <summary>
    /// One SEO campaign (SeoId: the campaign's siteId, the id of its own site among the competitors;
    /// none for a new one): its name, site, keywords and competitors. The keyword and competitor
    /// popups add to the lists kept in the session until the campaign is saved.
    /// </summary>
    public class frmSeoCampaignOverview : CustomPage
    {
        protected MenuBar menuItems;
        protected MenuItem btnSave;
        protected MenuItem btnAddKeyword;
        protected MenuItem btnAddCompetitor;
        protected MenuItem btnDelete;
        protected SettingsContainer SettingsContainer1;
        protected TextSetting txtName;
        protected TextSetting txtSiteUrl;
        protected LinkButton RefreshGridLink;
        protected Literal lblKeywords;
        protected Literal lblCompetitors;
        protected HyperGrid grdKeywords;
        protected HyperGrid grdCompetitors;

        private string SeoId { get { return Request.QueryString["SeoId"] ?? ""; } }

        private SeoCollection WorkingCollection
        {
            // Null for a new campaign, when SeoId is empty, and when no saved campaign has that
            // siteId.
            get { return SiteSeoSettings.collections.FirstOrDefault(c => SeoId != "" && c.siteId.ToString() == SeoId); }
        }

        private List<SeoKeyword> KeywordList
        {
            // Created empty on first use. The session key is the same for every campaign, so
            // SeoCampaignEdit records which campaign the lists belong to.
            get { return Session["SeoKeywords"] as List<SeoKeyword> ?? (List<SeoKeyword>)(Session["SeoKeywords"] = new List<SeoKeyword>()); }
        }

        private List<SeoCompetitor> CompetitorList
        {
            get { return Session["SeoCompetitors"] as List<SeoCompetitor> ?? (List<SeoCompetitor>)(Session["SeoCompetitors"] = new List<SeoCompetitor>()); }
        }

        protected override void OnInit(EventArgs e)
        {
            Load += Page_Load;
            btnSave.Click += btnSave_Click;
            btnAddKeyword.Click += btnAddKeyword_Click;
            btnAddCompetitor.Click += btnAddCompetitor_Click;
            btnDelete.Click += btnDelete_Click;
            RefreshGridLink.Click += (s, args) => GenerateGrids();
            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.CampaignDetails;
            lblKeywords.Text = GlobalStrings.Keywords;
            lblCompetitors.Text = GlobalStrings.Competitors;
            // Registered on every load so the function exists after each postback; the popups
            // opened below get it as their callback.
            ScriptManager.RegisterClientScriptBlock(this, GetType(), "RefreshCampaign", "function RefreshCampaign() { " + ClientScript.GetPostBackEventReference(RefreshGridLink, "") + "; }", true);
            if (!IsPostBack)
                SetValues();
            // The grids are rebuilt on every request, first load and postbacks alike.
            GenerateGrids();
        }

        /// <summary>
        /// Fills the name, site and the session's lists from the campaign, unless they already hold
        /// this campaign's unsaved changes.
        /// </summary>
        private void SetValues()
        {
            SeoCollection collection = WorkingCollection;
            SeoCompetitor site = collection == null ? null : SiteSeoSettings.competitors.FirstOrDefault(c => c.id == collection.siteId);
            txtName.Text = collection == null ? "" : collection.name;
            Uri domainUrl;
            txtSiteUrl.Text = site != null ? site.url : Uri.TryCreate(SiteSettings.DomainUrl, UriKind.Absolute, out domainUrl) ? SiteSettings.DomainUrl : "http://" + CurrentSite.Name;
            // Lists that already belong to this campaign are left alone, which keeps unsaved
            // changes; a new campaign has SeoId "" and matches a stored "" in the same way.
            if (Session["SeoCampaignEdit"] as string == SeoId)
                return;
            Session["SeoCampaignEdit"] = SeoId;
            // Each campaign keyword entry is resolved to the site's keyword by id; entries with no
            // matching keyword are dropped.
            Session["SeoKeywords"] = collection == null ? new List<SeoKeyword>() : collection.keywords
                .Select(item => SiteSeoSettings.keywords.FirstOrDefault(k => k.id == item.keywordId))
                .Where(k => k != null).ToList();
            Session["SeoCompetitors"] = collection == null ? new List<SeoCompetitor>() : SiteSeoSettings.competitors.Where(c => collection.competitorIds.Contains(c.id)).ToList();
            // The campaign's own enabled flag is copied onto each keyword. Every keyword in the
            // list came from collection.keywords, so First finds its entry.
            if (collection != null)
                foreach (SeoKeyword k in KeywordList)
                    k.enabled = collection.keywords.First(item => item.keywordId == k.id).enabled;
        }

        private void GenerateGrids()
        {
            grdKeywords.Columns.Clear();
            // Checkbox columns are keyed by id, so CheckedRows holds ids as text.
            grdKeywords.AddColumn(new HGCheckBoxColumn("id"));
            grdKeywords.AddColumn(new HGDataColumn("searchPhrase", GlobalStrings.Keyword) { HtmlEncode = true });
            grdKeywords.AddColumn(new HGDataColumn("Enabled", GlobalStrings.Enabled) { HorizontalAlign = HorizontalAlign.Center });
            grdKeywords.DataSource = KeywordList.Select(k => new { k.id, k.searchPhrase, Enabled = k.enabled ? GlobalStrings.Yes : GlobalStrings.No }).ToList();
            grdKeywords.DataBind();

            grdCompetitors.Columns.Clear();
            grdCompetitors.AddColumn(new HGCheckBoxColumn("id"));
            grdCompetitors.AddColumn(new HGDataColumn("name", GlobalStrings.Name) { HtmlEncode = true });
            grdCompetitors.AddColumn(new HGDataColumn("url", GlobalStrings.URL) { HtmlEncode = true });
            grdCompetitors.DataSource = CompetitorList.Select(c => new { c.id, c.name, c.url }).ToList();
            grdCompetitors.DataBind();
        }

        private void btnAddKeyword_Click(object sender, EventArgs e)
        {
            // Both add buttons use the same script key; each opens its own popup with
            // RefreshCampaign as the callback.
            ScriptManager.RegisterStartupScript(this, GetType(), "spawnhyperwindow", "SpawnHyperWindow('Popups/frmSeoKeyword.aspx', 400, 300, RefreshCampaign);", true);
        }

        private void btnAddCompetitor_Click(object sender, EventArgs e)
        {
            ScriptManager.RegisterStartupScript(this, GetType(), "spawnhyperwindow", "SpawnHyperWindow('Popups/frmSeoCompetitor.aspx', 400, 200, RefreshCampaign);", true);
        }

        /// <summary>
        /// Takes the checked keywords and competitors off the campaign's lists.
        /// </summary>
        private void btnDelete_Click(object sender, EventArgs e)
        {
            // Ids are compared as text to match CheckedRows. Only the session lists change;
            // nothing is stored until btnSave_Click.
            KeywordList.RemoveAll(k => grdKeywords.CheckedRows.Contains(k.id.ToString()));
            CompetitorList.RemoveAll(c => grdCompetitors.CheckedRows.Contains(c.id.ToString()));
            GenerateGrids();
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            // Only the first failing check sets a message: a blank name, then more keywords than
            // SeoMaxKeywords, then more competitors than SeoMaxCompetitors. With a limit of 10,
            // ten keywords pass and eleven fail.
            if (txtName.Text.Trim().Length == 0)
                ResultFailure = GlobalStrings.Required;
            else if (KeywordList.Count > SiteSettings.SeoMaxKeywords)
                ResultFailure = GlobalStrings.SeoKeywordLimitExceeded;
            else if (CompetitorList.Count > SiteSettings.SeoMaxCompetitors)
                ResultFailure = GlobalStrings.SeoCompetitorLimitExceeded;
            if (ResultFailure.Length > 0)
                return;

            SeoCollection collection = WorkingCollection ?? new SeoCollection();
            collection.name = txtName.Text.Trim();
            // The campaign's site is kept as a competitor entry found by the campaign's siteId, or
            // a new entry when none has that id. Its name is set to the current site's name and
            // its url to the trimmed field.
            SeoCompetitor site = SiteSeoSettings.competitors.FirstOrDefault(c => c.id == collection.siteId) ?? new SeoCompetitor();
            site.name = CurrentSite.Name;
            site.url = txtSiteUrl.Text.Trim();
            // Each keyword's enabled state is carried to the service in enabledForCollection.
            foreach (SeoKeyword k in KeywordList)
                k.enabledForCollection = k.enabled;
            ServiceCommunication.SetSeoCollection(CurrentUser.SiteID, collection, site, KeywordList.ToArray(), CompetitorList.ToArray());
            // Clearing the marker makes the next visit reload the lists from the saved campaign.
            Session.Remove("SeoCampaignEdit");
            Response.Redirect(WebPath.VirtualAppPath + "Client/frmSeoCampaignsOverview.aspx");
        }
    }
}
