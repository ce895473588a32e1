// Provides the backend logic for the frmSeoCompetitorEvaluation web form page.
// Search engine optimization analysis evaluation comparing a list of competitors across selected keywords

using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using EvbeDex.HyperControls;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Seo;
using RalveLia.Config;
using System.Web.UI;

namespace SSWeb.Client
{
    /// <summary>
    /// Lists suggested search-engine competitors. The checked rows are added to one keyword
    /// collection, picked from txtCollectionGuid, from the site's only collection, or through a
    /// client popup.
    /// </summary>
    public class frmSeoCompetitorEvaluation : CustomPage
    {
        protected ButtonBarIcon btnRetrieveCompetitors;
        protected UpdatePanel UpdatePanel2;
        protected HtmlGenericControl actionButtons;
        protected ButtonBarIcon btnAddCompetitors;
        protected ButtonBarIcon btnEmail;
        protected ButtonBarIcon btnExport;
        protected ButtonBarIcon btnPrint;
        protected TextBox txtCollectionGuid;
        protected HyperContextMenu HyperContextMenu1;
        protected UpdatePanel UpdatePanel1;
        protected SuperHyperGrid grdCompetitors;
        protected Button btnRefreshGridDummy;

        /// <summary>
        /// Client script posts back through the hidden dummy button, which only rebuilds the grid.
        /// </summary>
        public string RefreshGridPostBackScript
        {
            get { return this.ClientScript.GetPostBackEventReference(this.btnRefreshGridDummy, ""); }
        }
        
        /// <summary>
        /// Lets client script repeat the add action, for example after the popup has filled
        /// txtCollectionGuid.
        /// </summary>
        public string AddCompetitorsPostBackScript
        {
            get { return this.ClientScript.GetPostBackEventReference(this.btnAddCompetitors, ""); }
        }

        private SeoSuggestedCompetitorSessionItem[] _suggestedCompetitors = null;
        /// <summary>
        /// Cached for one request only. Setting the field to null makes the next read load the
        /// session data again.
        /// </summary>
        private SeoSuggestedCompetitorSessionItem[] SuggestedCompetitors
        {
            get
            {
                if (this._suggestedCompetitors == null)
                {
                    // Lazy load the competitors
                    this._suggestedCompetitors = SeoHelper.GetSeoSuggestedCompetitorSessionData();
                }
                return _suggestedCompetitors;
            }
        }

        private string SortString
        {
            get
            {
                // Defaults to highest score first. Kept in session so the chosen sort survives
                // postbacks.
                return this.Session["SeoSuggestedCompetitorSortString"] as string ?? "score desc";
            }
            set
            {
                this.Session["SeoSuggestedCompetitorSortString"] = value;
            }
        }

        #region Page_Init
        protected override void OnInit(EventArgs e)
        {
            // Initialize grid control events
            this.grdCompetitors.SortChanged += new HyperGrid.SortChangedEventHandler(this.grdCompetitors_SortChanged);

            // Initialize button events
            this.btnAddCompetitors.Click += new EventHandler(btnAddCompetitors_Click);
            this.btnRefreshGridDummy.Click += new EventHandler(btnRefreshGridDummy_Click);

            // Needed for Init
            this.Load += new System.EventHandler(this.Page_Load);
            base.OnInit(e);
        }
        #endregion

        #region Page_Load
        protected void Page_Load(object sender, EventArgs e)
        {
            this.HyperContextMenu1.CreateHyperMenu(this.grdCompetitors, null, new object[] { this.btnAddCompetitors });

            #region Refresh Grid
            // Only on first load. Postbacks rebuild the grid in their own handlers.
            if (!IsPostBack)
            {
                // Clear report session
                Session["ClientReportRequestInfo"] = null;

                // Generate the grid
                GenerateGrid();
            }
            #endregion
        }

        #endregion

        #region Add Competitors
        /// <summary>
        /// Handles clicking add competitors button
        /// </summary>
        /// <param name="sender">The object requesting the event</param>
        /// <param name="e">The event arguments</param>
        private void btnAddCompetitors_Click(object sender, EventArgs e)
        {
            // With nothing checked the grid is redrawn and no message is set.
            if (this.grdCompetitors.CheckedRows.Count == 0)
            {
                this.GenerateGrid();
                return;
            }

            string collectionGuid = this.txtCollectionGuid.Text.Trim();

            SeoCollection selectedCollection = null;
            // A passed guid is used only if it matches a collection of this site. An unknown guid
            // leaves selectedCollection null, so nothing is added and no message is shown.
            if (collectionGuid.HasValue())
            {
                // A collection was already passed in
                // Lookup the collection in the site object to verify that it exists and the user is allowed to use it
                var collections = this.SiteSeoSettings.collections.Where(c => c.guid == collectionGuid).ToArray();
                if (collections.Length > 0)
                {
                    selectedCollection = collections[0];
                }
            }
            else
            {
                // No collection was passed in
                int collectionCount = this.SiteSeoSettings.collections.Length;

                // With two or more collections nothing is added on this postback. The popup asks
                // the user, and the add is expected to run again with a guid.
                if (collectionCount == 0)
                {
                    // They have no collections yet
                    this.ResultFailure = Strings.Client.frmSeoCompetitorEvaluation.AddFailure_NoCollections;
                }
                else if (collectionCount == 1)
                {
                    // They only have one collection, so use it
                    selectedCollection = this.SiteSeoSettings.collections[0];
                }
                else
                {
                    //Show the selection popup
                    ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "CollectionSelectionPopup", "ShowSeoCollectionPopup();", true);
                }
            }

            // Check to make sure a collection was selected
            if (selectedCollection != null)
            {
                string tryAddCompetitorsErrorMessage = "";
                if (!this.TryAddSelectedCompetitors(selectedCollection, out tryAddCompetitorsErrorMessage))
                {
                    // The competitors couldn't be added
                    this.ResultFailure = tryAddCompetitorsErrorMessage;
                }
                else
                {
                    // Competitors were added succussfully
                    this.ResultSuccess = Strings.Client.frmSeoCompetitorEvaluation.CompetitorsAdded;
                }
            }

            // Regenerate the grid either way
            this._suggestedCompetitors = null;
            // The cache was cleared first, so the grid shows the session data as it stands after
            // the add.
            this.GenerateGrid();
        }
        #endregion

        #region Grid Events
        private void grdCompetitors_SortChanged(object sender, HyperGrid.SortChangedEventArgs args)
        {
            this.SortString = args.SortString;
            this.GenerateGrid();
        }

        private void btnRefreshGridDummy_Click(object sender, EventArgs e)
        {
            this.GenerateGrid();
        }

        /// <summary>
        /// Gets the dattype to represent the grid data, populates, and sorts it.
        /// </summary>
        private void GenerateGrid()
        {
            var suggestedCompetitors = SeoHelper.SortSuggestedCompetitors(this.SuggestedCompetitors, this.SiteSeoSettings, this.SortString);

            // The action buttons are hidden when there are no suggestions.
            this.actionButtons.Visible = suggestedCompetitors.Length > 0;

            this.SetupHyperGrid(suggestedCompetitors);

            this.grdCompetitors.QuickBind(suggestedCompetitors);
        }

        /// <summary>
        /// Sets up the HyperGrid so it is prepared to render user interaction content and buttons plus the column headers 
        /// based off of the provided keywords.
        /// </summary>
        /// <param name="keywords">The processed keywords that need to be rendered in the HyperGrid</param>
        private void SetupHyperGrid(SeoSuggestedCompetitorSessionItem[] keywords)
        {
            // NOTE: Make sure all the fields are filled when calling QuickBind as it is not used here

            this.grdCompetitors.dirtyKey = "";
            this.grdCompetitors.SessionKey = "";
            this.grdCompetitors.WebService = "null";
            this.grdCompetitors.WebServiceKey = "KeywordEval";
            // All rows are bound as one page starting at row 0.
            this.grdCompetitors.StartRow = 0;
            this.grdCompetitors.TotalRows = keywords.Length;
            this.grdCompetitors.SortDownImg = this.SkinImages + "Misc/down.gif";
            this.grdCompetitors.SortUpImg = this.SkinImages + "Misc/up.gif";
            this.grdCompetitors.SortString = this.SortString;

            //Add columns
            this.grdCompetitors.Columns.Clear();

            // add dummy column to store id in but not render for client side useage
            this.grdCompetitors.Columns.Add(new HGCheckBoxColumn("id"));

            HGDataColumn name = new HGDataColumn("name", GlobalStrings.SuggestedCompetitor);
            name.EnableSorting("name asc", "name desc");
            this.grdCompetitors.AddColumn(name);

            HGDataColumn url = new HGDataColumn("url", GlobalStrings.URL);
            url.EnableSorting("url asc", "url desc");
            url.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Left;
            this.grdCompetitors.AddColumn(url);


            // Shows the text column but sorts on the underlying iscompetitor value.
            HGDataColumn isCompeitor = new HGDataColumn("iscompetitortext", GlobalStrings.Competitor);
            isCompeitor.EnableSorting("iscompetitor asc", "iscompetitor desc");
            isCompeitor.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center;
            this.grdCompetitors.AddColumn(isCompeitor);

            HGNumberColumn score = new HGNumberColumn("score", GlobalStrings.Score);
            score.EnableSorting("score asc", "score desc", "score desc");
            score.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center;
            this.grdCompetitors.AddColumn(score);
        }
        #endregion

        #region Add Competitors
        /// <summary>
        /// Handles adding all checked competitors to the provided collecton
        /// </summary>
        /// <param name="collection">The collection to which to add the competitors</param>
        /// <param name="errorText">If not successful a message describing what went wrong</param>
        /// <returns>True/False if the rows were added successfully</returns>
        private bool TryAddSelectedCompetitors(SeoCollection collection, out string errorText)
        {
            // Any exception becomes the error text and the method returns false.
            try
            {
                // Get the selected row ids
                int id = 0;
                List<int> selectedRowIds = new List<int>();

                foreach (string rowId in this.grdCompetitors.CheckedRows)
                {
                    // Checked ids that are not integers are skipped silently.
                    if (int.TryParse(rowId, out id))
                    {
                        selectedRowIds.Add(id);
                    }
                }

                // Nothing usable was checked. This returns true, so the caller reports success.
                if (selectedRowIds.Count == 0)
                {
                    // No competitors were selected
                    errorText = "";
                    return true;
                }

                // Check that max competitors has not been exceeded
                if (this.CheckCompetitorCountExceeded(selectedRowIds.Count, out errorText))
                {
                    // Nothing is saved when the limit would be exceeded.
                    return false;
                }

                // Get the current competior list for the collection
                var currentCompetitors = this.SiteSeoSettings.competitors.Where(c => collection.competitorIds.Contains(c.id)).ToArray();
                // The saved list is the collection's existing competitors plus the new ones, so
                // nothing already there is dropped.
                var collectionCompetitorList = new List<SeoCompetitor>(currentCompetitors);

                // Get the suggested competitors based off of the checked ids
                var competitors = SeoHelper.GetCompetitors(selectedRowIds);

                // Transform new competitors into seo collection competitor items
                foreach (var competitor in competitors)
                {
                    // New entries get only name, url and enabled here; no id is set.
                    SeoCompetitor configComp = new SeoCompetitor
                    {
                        name = competitor.Name,
                        url = competitor.Url,
                        enabled = true
                    };

                    collectionCompetitorList.Add(configComp);
                }

                // check the keywords and see if they are enalbed for the collection.
                Dictionary<int, int> keywordDict = new Dictionary<int, int>();
                foreach (var kItem in collection.keywords)
                {
                    // Stores 1 or 0 for each keyword id. If an id repeats, the last entry wins.
                    keywordDict[kItem.keywordId] = (kItem.enabled ? 1 : 0);
                }

                // Only site keywords that belong to this collection are sent with the save.
                var kws = this.SiteSeoSettings.keywords.Where(k => keywordDict.ContainsKey(k.id)).ToArray();

                foreach (var k in kws)
                {
                    if (keywordDict.ContainsKey(k.id))
                    {
                        k.enabledForCollection = keywordDict[k.id] == 1;
                    }
                }

                // Check for a matching site competitor item
                var siteCompetitor = new SeoCompetitor();
                // Looks for the competitor entry whose id equals the collection's siteId. If none
                // is found, a blank SeoCompetitor is sent.
                var matchingSiteCompetitors = this.SiteSeoSettings.competitors.Where(c => c.id == collection.siteId).ToArray();
                if (matchingSiteCompetitors.Length > 0)
                {
                    siteCompetitor = matchingSiteCompetitors[0];
                }

                // Save the settings
                ServiceCommunication.SetSeoCollection(CurrentUser.SiteID, collection, siteCompetitor, kws, collectionCompetitorList.ToArray());
            }
            catch (Exception ex)
            {

                errorText = ex.Message;
                return false;
            }

            return true;
        }

        /// <summary>
        /// Calculate if the maximum number of competitors will be exceeeded
        /// </summary>
        /// <param name="numCompetitorsToAdd">The number of competitors that will be added, prior to removing dups.</param>
        /// <param name="errorText">The resulting error text</param>
        /// <returns>True if too many, False if will not exceed</returns>
        private bool CheckCompetitorCountExceeded(int numCompetitorsToAdd, out string errorText)
        {
            // Get count of active competitors
            int activeCompetitorCount = this.GetActiveCompetitorCount();

            int maxAllowed = this.SiteSeoSettings.maxCompetitors;

            // Check if the maximum number of competitors would be exceeded (based off of the config file maximum number)
            if (activeCompetitorCount + numCompetitorsToAdd > maxAllowed)
            {
                // Example: max 10, 7 active, adding 5 gives 12 > 10, so the message reports 10 and
                // 3 remaining.
                errorText = String.Format(Strings.Client.frmSeoCompetitorEvaluation.ErrorTooManyCompetitorsToAdd, maxAllowed, maxAllowed - activeCompetitorCount);
                return true;
            }
            else
            {
                errorText = "";
                return false;
            }
        }

        /// <summary>
        /// Counth the number of active competitors in a site
        /// </summary>
        /// <returns>The number of active competitors in a site</returns>
        private int GetActiveCompetitorCount()
        {
            // Sums competitor ids across all collections. A competitor in two collections counts
            // twice.
            int activeCompetitorCount = 0;

            foreach (var c in this.SiteSeoSettings.collections)
            {
                activeCompetitorCount += c.competitorIds.Length;
            }

            return activeCompetitorCount;
        }
        #endregion
    }
}
