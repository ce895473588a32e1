/*
 * Runs a three-view wizard (input, progress, results) that gathers competitor sites and adds the
 * ticked ones to the session list "SeoCompetitors". The first drop-down option sends the site URL
 * to ServiceCommunication.GetCompetitors and jumps straight to results. The second starts a
 * background retrieval from de-duplicated seed phrases and shows progress. The static GetProgress
 * page method reports the percentage and, once finished, stores suggestions in session through
 * SeoHelper. The grid is rebuilt on each postback while results are shown. A per-user Finished
 * flag in session and RetrievalInitiated in view state control the retrieve button and
 * cancellation.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Web.Controls;
using RalveLia.Config.SEO;
using EvbeDex.HyperControls.Modules;
using SSWeb.HelperClasses;
using EvbeDex.HyperControls;
using SSWeb.HelperClasses.Seo;
using PageStrings = SSWeb.HelperClasses.Strings.Client.Popups.frmSeoCompetitorRetrieval;

namespace SSWeb.Client.Popups
{
    public partial class frmSeoCompetitorRetrieval : CustomPage
    {
        #region CompetitorGridItem

        /// <summary>
        /// One grid row; btnRetrieveCompetitors_Click matches checked rows against the Competitor
        /// value, and the checkbox column is bound to it.
        /// </summary>
        public class CompetitorGridItem
        {
            public string Competitor { get; set; }
            public string SiteUrl { get; set; }
        }

        #endregion

        #region OnInit and Page Load

        //===============================================================
        // protected override void OnInit
        //
        /// <summary>
        /// Initializes the page
        /// </summary>
        /// <param name="e">Event Arguments</param>
        protected override void OnInit(EventArgs e)
        {
            this.btnCancel.Click += btnCancel_Click;
            this.btnNext.Click += btnNext_Click;
            this.lnkShowResults.Click += lnkShowResults_Click;
            this.btnRetrieveCompetitors.Click += btnRetrieveCompetitors_Click;
            this.btnBack.Click += btnBack_Click;

            // Items are told apart by index: SetVisibility, GenerateGrid and btnNext_Click treat
            // index 0 as the site URL path and index 1 as the keyword path.
            this.ddOption.SelectedIndexChanged += ddOption_Changed;
            this.ddOption.Items.Add(PageStrings.Option1);
            this.ddOption.Items.Add(PageStrings.Option2);

            this.Load += Page_Load;
            base.OnInit(e);
        } // End void OnInit

        /// <summary>
        /// Static page method callable from client script because Page_Load enables page methods;
        /// any site ID other than the signed-in account's is refused with HTTP 403.
        /// </summary>
        [WebMethod]
        public static int GetProgress(int siteId)
        {
            if (siteId != Authentication.ActiveAccount.SiteID)
                throw new HttpException(403, "Forbidden");
            var status = ServiceCommunication.GetSeoCompetitorProcessingStatus(siteId);
            // -1 is the finished signal; the results are copied into session first so
            // SuggestedCompetitors2 can read them when the results view is built.
            if (status.finished)
            {
                SeoHelper.SetSuggestedCompetitorsSession(status, siteId);
                return -1;
            }
            return status.PercentComplete;
        }

        /// <summary>
        /// Gets the table client id
        /// </summary>
        public string ProgressTableClientId { get { return this.tblProgress.ClientID; } }

        //===============================================================
        // protected void Page_Load
        //
        /// <summary>
        /// Loads the general content for the page
        /// </summary>
        /// <param name="sender">object containing the sender</param>
        /// <param name="e">Event Arguments</param>
        protected void Page_Load(object sender, EventArgs e)
        {
            this.Title = GlobalStrings.CompetitorSuggestions;
            ScriptManager.GetCurrent(this.Page).EnablePageMethods = true;
            if (!this.Page.IsPostBack)
            {
                // Must be stored on the first request, because the Finished getter unboxes the
                // session value directly and fails if nothing was ever stored.
                this.Finished = false;
                this.mv.SetActiveView(this.ViewInput);
                this.txtSiteUrl.Text = this.CurrentSite.GetSiteSettings().DomainUrl;
                this.SetValues();
            }
            // Runs on every request, before click and change handlers, so when the results view is
            // active gridItems is rebuilt in time for btnRetrieveCompetitors_Click.
            this.SetVisibility();
        }

        #endregion

        private SeoSuggestedCompetitorSessionItem[] _suggestedCompetitors2;
        private SeoSuggestedCompetitorSessionItem[] SuggestedCompetitors2
        {
            get
            {
                // Session data is read at most once per request and then served from the field.
                if (_suggestedCompetitors2 == null)
                    _suggestedCompetitors2 = SeoHelper.GetSeoSuggestedCompetitorSessionData();
                return _suggestedCompetitors2;
            }
        }

        #region Enums/Properties/Variables

        private bool Finished
        {
            // The key includes the user name, so each signed-in user has a separate flag.
            get { return (bool)this.Session["frmSeoCompetitorRetrieval_" + this.User.Identity.Name]; }
            set { this.Session["frmSeoCompetitorRetrieval_" + this.User.Identity.Name] = value; }
        }

        private bool RetrievalInitiated
        {
            // A missing view state entry means no retrieval was started from this page instance.
            get { return (bool?)this.ViewState["RetrievalInitiated"] ?? false; }
            set { this.ViewState["RetrievalInitiated"] = value; }
        }

        private List<SeoCompetitor> CompetitorList
        {
            get
            {
                var competitorList = this.Session["SeoCompetitors"] as List<SeoCompetitor>;
                if (competitorList == null)
                {
                    competitorList = new List<SeoCompetitor>();
                    this.Session["SeoCompetitors"] = competitorList;
                }
                return competitorList;
            }
            set
            {
                this.Session["SeoCompetitors"] = value;
            }
        }

        /// <summary>
        /// Starts empty on every request and is filled only by GenerateGrid.
        /// </summary>
        List<CompetitorGridItem> gridItems = new List<CompetitorGridItem>();

        #endregion

        private void SetValues()
        {
            // Wraps the starting value 0 in a span with the fixed id spnProgress inside the
            // formatted progress text.
            this.lblProgress.Text = string.Format(GlobalStrings.PercentCompleted,
                                   "<span id=\"spnProgress\">0</span>");
        }

        private void SetVisibility()
        {
            // Back shows after the input view, Next only on the input view, and the retrieve
            // button only once Finished is set.
            this.btnBack.Visible = this.mv.ActiveViewIndex > 0;
            this.btnNext.Visible = this.mv.ActiveViewIndex == 0;
            this.btnRetrieveCompetitors.Visible = this.Finished;

            this.txtSiteUrl.Visible = this.ddOption.SelectedIndex == 0;
            this.txtKeywords.Visible = this.ddOption.SelectedIndex == 1;

            // Only the results view needs the grid, so the service or session is queried just
            // then.
            if (this.mv.ActiveViewIndex == 2)
                this.GenerateGrid();
        }

        private void GenerateGrid()
        {
            if (this.ddOption.SelectedIndex == 0)
            {
                // Site URL path: calls the service with the entered URL and 10, and derives each
                // display name from the URL through GetFriendlyName.
                var l = ServiceCommunication.GetCompetitors(this.CurrentSite.ID, this.txtSiteUrl.Text, 10).Select(p => new CompetitorGridItem
                    {
                        Competitor = GetFriendlyName(p.url),
                        SiteUrl = p.url,
                    }).ToList();

                this.gridItems = l;
            }
            else
            {
                // Keyword path: takes names and URLs as the stored suggestions provide them.
                var l = this.SuggestedCompetitors2.Select(p => new CompetitorGridItem()
                {
                    Competitor = p.Name,
                    SiteUrl = p.Url,
                }).ToList();

                this.gridItems = l;
            }

            this.grdCompetitors.SortString = "";
            // The checkbox column and the first data column both bind to Competitor, the value
            // later looked up in CheckedRows.
            this.grdCompetitors.Columns = new List<HGDataColumn>
                {
                    new HGCheckBoxColumn("Competitor"),
                    new HGDataColumn("Competitor", GlobalStrings.Competitor),
                    new HGDataColumn("SiteUrl", GlobalStrings.DomainUrl)
                };

            this.grdCompetitors.DataSource = this.gridItems;
            this.grdCompetitors.DataBind();
        }

        private string GetFriendlyName(string url)
        {
            var friendlyName = url.Replace("http://", "").Replace("https://", "").Trim('/');
            if (friendlyName.StartsWithInvariant("www.") && friendlyName.Length > 4)
                friendlyName = friendlyName.Substring(4);

            if (!string.IsNullOrEmpty(friendlyName))
            {
                var letters = friendlyName.ToCharArray();
                letters[0] = char.ToUpper(letters[0]);

                friendlyName = new string(letters);
            }
            return friendlyName;
        }

        private void ddOption_Changed(object sender, EventArgs e)
        {
            this.SetVisibility();
        }

        private void lnkShowResults_Click(object sender, EventArgs e)
        {
            this.mv.ActiveViewIndex = 2;
            this.SetVisibility();

            // The callback and resize scripts are registered only on the first click; later clicks
            // just switch views.
            if (!this.Finished)
            {
                this.Finished = true;

                var script = string.Format("CompetitorRetrievalCallback('{0}');",
                                           this.CurrentUser.SiteID);

                ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "CompetitorRetrieval", script, true);
                ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "ResizeScript", "DoResize();", true);
            }
        }

        private void btnNext_Click(object sender, EventArgs e)
        {
            // The site URL path needs no background work: after validation it marks the run
            // finished and goes straight to the results view.
            if (this.ddOption.SelectedIndex == 0)
            {
                if (!this.ValidateSettingsAndResize())
                    return;

                this.Finished = true;
                this.mv.ActiveViewIndex = 2;
            }
            else
            {
                var keywords = this.GetSeedPhrases();
                // If only blank lines were entered, the wizard stays on the input view with an
                // error and registers no scripts.
                if (keywords.Length == 0)
                {
                    this.ResultFailure = PageStrings.Error_NoPhrasesEntered;
                    return;
                }
                
                ServiceCommunication.BeginSeoCompetitorRetrieval(this.CurrentUser.SiteID, keywords);

                // Recording the start lets btnCancel_Click cancel the server-side retrieval; the
                // cancel button's client-side click script is cleared at the same time.
                this.RetrievalInitiated = true;
                this.btnCancel.ClientSideScriptOnClick = "";
                this.ResultSuccess = PageStrings.RetrievingCompetitorSuggestions;

                this.SetBaseKeywordsLabel(keywords);

                this.mv.ActiveViewIndex = 1;
            }
            
            // Runs after the view change, so on the site URL path the grid is built here.
            this.SetVisibility();

            // Both paths end by registering the retrieval callback with the current site ID and a
            // resize.
            var script = string.Format("CompetitorRetrievalCallback('{0}');",
                                       this.CurrentUser.SiteID);

            ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "CompetitorRetrieval", script, true);
            ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "ResizeScript", "DoResize();", true);
        }

        private void btnBack_Click(object sender, EventArgs e)
        {
            // Cancels without checking RetrievalInitiated. The redirect to the same URL is a fresh
            // GET, so Page_Load's first-request branch resets Finished and returns to the input
            // view.
            ServiceCommunication.CancelSeoCompetitorRetrieval(this.CurrentUser.SiteID);
            this.Response.Redirect(this.Request.RawUrl);
        }

        //===============================================================
        // private void btnRetrieveCompetitors_Click
        //
        // Adds the selected competitors to the competitor list
        //
        //===============================================================
        private void btnRetrieveCompetitors_Click(object sender, EventArgs e)
        {
			// gridItems was filled by SetVisibility during Page_Load on this same postback. The
			// query is deferred and runs in the foreach below; every entry is enabled and gets id
			// -1.
			var newCompetitors = from p in this.gridItems
			                     where this.grdCompetitors.CheckedRows.Contains(p.Competitor)
			                     select new SeoCompetitor
			                     {
			                         enabled = true,
			                         id = -1,
			                         name = p.Competitor,
			                         url = p.SiteUrl
			                     };

            var toAddCompetitors = new List<SeoCompetitor>();
            foreach (var item in newCompetitors)
            {
                // A selection whose URL exactly matches an entry already in the session list is
                // skipped.
                if (this.CompetitorList.FirstOrDefault(p => p.url == item.url) == null)
                    toAddCompetitors.Add(item);
            }

			this.CompetitorList.AddRange(toAddCompetitors);
			ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "OkWindow", "ClosePopup();", true);
		}

        private void SetBaseKeywordsLabel(string[] baseKeywords)
        {
            // Cleared first so repeated calls do not accumulate; each keyword is followed by an
            // HTML line break.
            this.lblKeywords.Text = "";
            foreach (var keyword in baseKeywords)
            {
                this.lblKeywords.Text += keyword + "<br />";
            }
        }

        //===============================================================
        // private void btnCancel_Click
        //
        // Cancel the current action
        //
        //===============================================================
        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Only a retrieval recorded in this page's view state is cancelled before the popup
            // closes.
            if (this.RetrievalInitiated)
                ServiceCommunication.CancelSeoCompetitorRetrieval(this.CurrentUser.SiteID);

            ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "Close", "ClosePopup();", true);
        }

        private string[] GetSeedPhrases()
        {
            // Splits on '\n' only; Trim drops the '\r' of Windows line ends. Lower-cased keys
            // merge lines that differ only by case and keep the first spelling. Example: "SEO
            // Tools\r\nseo tools\r\n\r\nAudit" yields "SEO Tools" and "Audit".
            var split = this.txtKeywords.Text.Split('\n');
            var results = new Dictionary<string, string>();
            foreach (var s in split)
            {
                var key = s.Trim().ToLower();
                if (key.Length > 0 && !results.ContainsKey(key))
                    results[key] = s.Trim();
            }

            return results.Values.ToArray();
        }
    } // End public partial class frmSeoCompetitorRetrieval
} // End namespace SSWeb.Client.Popups
