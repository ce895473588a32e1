using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.Services;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.SEO;
using EvbeDex.HyperControls;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Seo;

namespace SSWeb.Client.Popups
{
    /// <summary>
    /// Summary description for frmSeoKeywordRetrieval.
    /// </summary>
    public class frmSeoKeywordRetrieval : CustomPage
    {
        /// <summary>
        /// Row type bound to the results grid; the checkbox column and the data column both read
        /// Keyword, so a checked row is identified by its keyword text.
        /// </summary>
        public class KeywordGridItem
        {
            public string Keyword { get; set; }
        }

        protected UpdatePanel UpdatePanel2;
        protected ButtonBarIcon btnCancel;
        protected ButtonBarIcon btnNext;
        protected ButtonBarIcon btnRetrieveKeywords;
        protected ButtonBarIcon btnBack;

        private List<KeywordGridItem> _gridItems = new List<KeywordGridItem>();
        /// <summary>
        /// Cached per request by SuggestedKeywords2 so the session data is read at most once per
        /// request.
        /// </summary>
        private SeoSuggestedKeywordSessionItem[] _suggestedKeywords2;
        
        #region Controls on page
        protected UpdatePanel UpdatePanel1;
        protected LinkButton lnkShowResults;
        protected MultiView mv;

        #region ViewInput

        protected View ViewInput;
        protected SettingsContainer tblMain;
        protected DropDownSetting ddOption;
        protected TextSetting txtSiteUrl;
        protected MultiLineTextSetting txtKeywords;

        #endregion ViewInput
        #region ViewProgress

        protected View ViewProgress;
        protected SettingsContainer tblProgress;
        protected TextSetting lblProgress;
        protected TextSetting lblKeywords;

        #endregion ViewProgress
        #region ViewResults

        protected View ViewResults;
        protected HyperGrid grdKeywords;

        #endregion ViewResults
        #endregion Controls on page

        /// <summary>
        /// Gets the client ID of the progress table so that the javascript can control it.
        /// </summary>
        public string ProgressTableClientId
        {
            get { return tblProgress.ClientID; }
        }

        #region Page Initialization

        #region Events and Page Methods

        /// <summary>
        /// Wires up the event handlers and fills the option list
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            btnCancel.Click += btnCancel_Click;
            btnNext.Click += btnNext_Click;
            lnkShowResults.Click += lnkShowResults_Click;
            btnRetrieveKeywords.Click += btnRetrieveKeywords_Click;
            btnBack.Click += btnBack_Click;

            ddOption.SelectedIndexChanged += ddOption_Changed;
            ddOption.Items.Add(SSWeb.HelperClasses.Strings.Client.Popups.frmSeoKeywordRetrieval.Option1);

            Load += Page_Load;
            base.OnInit(e);
        }

        /// <summary>
        /// Web method to tell the current keyword retrieval processing status.
        /// </summary>
        /// <param name="data">The data to get the status for in the form of "siteId,siteUrl"</param>
        /// <returns>Percent complete</returns>
        [WebMethod]
        public static int GetProgress(string data)
        {
            try
            {
                // Parse the data into a list of values
                var parms = data.Split(',');
                // Missing or non-numeric fields leave siteId at 0 and siteUrl empty, which sends
                // the call down the related keyword branch.
                var siteId = 0;
                var siteUrl = "";
                if (parms.Any()) int.TryParse(parms[0], out siteId);
                if (parms.Count() > 1) siteUrl = parms[1];
                if (siteId != Authentication.ActiveAccount.SiteID)
                    throw new HttpException(403, "Forbidden");

                // Get the status of the processing for this site
                SeoRelatedKeywordProcessingStatus processingStatus;
                if (siteUrl != "")
                {
                    // If the user entered a url, then search engine keywords needs to be checked for status
                    var result = ServiceCommunication.GetKeywordStatus(siteId, siteUrl);
                    // A result of 100 becomes -1, the value the related keyword branch also
                    // returns when finished, so the client can treat -1 alone as done.
                    return result == 100
                        ? -1
                        : result;
                }
                
                // Else related keyword processing needs to be checked for status
                processingStatus = ServiceCommunication.GetSeoRelatedKeywordProcessingStatus(siteId);
                // The suggestions are copied into session before -1 is returned, because the
                // results view reads them from session on a later postback.
                if (processingStatus.finished)
                {
                    SeoHelper.SetSuggestedKeywordsSession(processingStatus, siteId);
                    return -1;
                }
                return processingStatus.PercentComplete;
            }
            catch
            {
                // Any failure reports 100 rather than -1, so the client sees a full percentage
                // without the finished signal.
                return 100;
            }
        }

        #region Methods

        /// <summary>
        /// Sets the value of some controls
        /// </summary>
        private void SetValues()
        {
            lblProgress.Text = string.Format(GlobalStrings.PercentCompleted, "<span id=\"spnProgress\">0</span>");
        }

        /// <summary>
        /// Toggles the visibility of some controls and executes other stuff based on the selected view
        /// </summary>
        private void SetVisibility()
        {
            // View indexes follow the MultiView order: 0 input, 1 progress, 2 results.
            btnBack.Visible = View > 0;
            btnNext.Visible = View == 0;
            // Finished is read from session, so it throws if Page_Load has not first set it in
            // this session.
            btnRetrieveKeywords.Visible = Finished;

            // Text box IP or URL
            txtSiteUrl.Visible = ddOption.SelectedIndex == 0;

            // Text box enter keywords
            txtKeywords.Visible = ddOption.SelectedIndex == 1;

            // Results
            if (View == 2) GenerateGrid();
        }

        /// <summary>
        /// Generates the grid
        /// </summary>
        private void GenerateGrid()
        {
            // Index 0 is the site address option; any other index is treated as the seed phrase
            // option.
            if (ddOption.SelectedIndex == 0)
            {
                // Option 1

                // If the search finished, then get results
                if (Finished)
                {
                    // Get results
                    var result = from p in ServiceCommunication.GetKeywords(CurrentSite.ID, txtSiteUrl.Text)
                                 select new KeywordGridItem() { Keyword = p.searchPhrase };

                    // If there are no results, then get what the user gotten previously
                    if (_gridItems.Count == 0)
                    {
                        // The first finished load is kept in session so later postbacks rebuild
                        // the same grid without asking the service again.
                        if (GoogleKeywords.Count == 0) GoogleKeywords = result.ToList();
                        _gridItems = GoogleKeywords;
                    }
                }
            }
            else
            {
                // Option 2

                var result = from p in SuggestedKeywords2
                             select new KeywordGridItem() { Keyword = p.Keyword };

                // The seed phrase results are rebuilt on every call from the session data set by
                // GetProgress.
                _gridItems = result.ToList();
            }

            // Build the grid columns and grid entries
            grdKeywords.SortString = "";
            // The checkbox column uses Keyword as its value, which btnRetrieveKeywords_Click
            // matches against CheckedRows.
            grdKeywords.Columns = new List<HGDataColumn>
                                      {
                                          new HGCheckBoxColumn("Keyword"),
                                          new HGDataColumn("Keyword", GlobalStrings.Keyword)
                                      };
            grdKeywords.DataSource = _gridItems;
            grdKeywords.DataBind();
        }

        #endregion Methods

        private void ddOption_Changed(object sender, EventArgs e)
        {
            SetVisibility();
        }

        /// <summary>
        /// Shows the result of the keyword processing
        /// </summary>
        private void lnkShowResults_Click(object sender, EventArgs e)
        {
            // The view is switched before Finished changes, so this SetVisibility builds the grid
            // only if the search was already marked finished.
            View = 2;
            SetVisibility();

            // If analytics are processed, get the results
            if (!Finished)
            {
                // Finished is set before the callback script is registered so that a repeat click
                // does not register the polling script again.
                Finished = true;

                // The site address is JavaScript encoded because it is placed inside a quoted
                // script string.
                var script = string.Format("KeywordRetrievalCallback('{0},{1}');", CurrentUser.SiteID, HttpUtility.JavaScriptStringEncode(txtSiteUrl.Text));
                ScriptManager.RegisterStartupScript(Page, GetType(), "KeywordRetrieval", script, true);
                ScriptManager.RegisterStartupScript(Page, GetType(), "ResizeScript", "DoResize();", true);
            }
        }

        /// <summary>
        /// Sends the keyword processing command to the service to start
        /// </summary>
        private void btnNext_Click(object sender, EventArgs e)
        {
            // The site address option starts the search engine lookup; the seed phrase option
            // starts related keyword retrieval.
            if (ddOption.SelectedIndex == 0)
            {
                // Option 1

                // Validate site url setting
                if (!ValidateSettingsAndResize()) return;

                // Start the process
                ServiceCommunication.StartGetKeywords(CurrentSite.ID, txtSiteUrl.Text);
                lblKeywords.Visible = false;
                View = 1;
            }
            else
            {
                // Option 2

                // Clear the site URL so we don't get weird results when switching back to option 1.
                txtSiteUrl.Text = "";
                
                // Get the seed phrases to process
                var keywords = GetSeedPhrases();
                // An empty seed list stops here with an error and starts no service work.
                if (!keywords.Any())
                {
                    // Alert the user that there are no keywords to process
                    ResultFailure = SSWeb.HelperClasses.Strings.Client.Popups.frmSeoKeywordRetrieval.Error_NoPhrasesEntered;
                    return;
                }

                // Begin analysis of requested keywords
                ServiceCommunication.BeginSeoRelatedKeywordRetrieval(CurrentUser.SiteID, keywords);
                // Kept in ViewState so Cancel only stops a retrieval that this page started.
                RetrievalInitiated = true;
                btnCancel.ClientSideScriptOnClick = "";

                // Show the user we're doing something
                ResultSuccess = SSWeb.HelperClasses.Strings.Client.Popups.frmSeoKeywordRetrieval.RetrievingKeywordSuggestions;
                SetBaseKeywordsLabel(keywords);
                lblKeywords.Visible = true;
                View = 1;
            }

            SetVisibility();

            // The argument string is "siteId,url"; GetProgress splits it on the comma.
            var script = string.Format("KeywordRetrievalCallback('{0},{1}');", CurrentUser.SiteID, HttpUtility.JavaScriptStringEncode(txtSiteUrl.Text));
            ScriptManager.RegisterStartupScript(Page, GetType(), "KeywordRetrieval", script, true);
            ScriptManager.RegisterStartupScript(Page, GetType(), "ResizeScript", "DoResize();", true);
        }

        /// <summary>
        /// Cancels the retrieval and reloads the page
        /// </summary>
        private void btnBack_Click(object sender, EventArgs e)
        {
            ServiceCommunication.CancelSeoRelatedKeywordRetrieval(CurrentUser.SiteID);
            // Redirecting to the same URL reloads the page without a postback, so Page_Load resets
            // it to the input view.
            Response.Redirect(Request.RawUrl);
        }

        private void btnRetrieveKeywords_Click(object sender, EventArgs e)
        {
            // Only checked rows that are in _gridItems are used; this relies on SetVisibility
            // having rebuilt the grid during this postback.
            var keywords = from p in _gridItems
                           where grdKeywords.CheckedRows.Contains(p.Keyword)
                           select new SeoKeyword() { enabled = true, id = -1, enabledForCollection = true, searchPhrase = p.Keyword };

            var bundleKeywords = new List<SeoKeyword>();

            foreach (var item in keywords)
            {
                // Phrases already in the session keyword list are skipped; the comparison is exact
                // and case sensitive.
                if (KeywordList.FirstOrDefault(p => p.searchPhrase == item.searchPhrase) == null)
                    bundleKeywords.Add(item);
            }

            KeywordList.AddRange(bundleKeywords);

            ScriptManager.RegisterStartupScript(Page, GetType(), "OkWindow", "ClosePopup();", true);
        }

        #region Page Load

        /// <summary>
        /// Runs after everything is created, sets controls and values to be displayed
        /// </summary>
        /// <param name="sender">Sender of event</param>
        /// <param name="e">EventArgs</param>
        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.KeywordSuggestions;
            ScriptManager.GetCurrent(Page).EnablePageMethods = true;

            // Session flags and GoogleKeywords are reset only on first load, so postbacks keep the
            // search results.
            if (!IsPostBack)
            {
                // If page is loaded initially
                GoogleKeywords = new List<KeywordGridItem>();
                Finished = false;
                View = 0;
                txtSiteUrl.Text = CurrentSite.GetSiteSettings().DomainUrl;
                SetValues();
            }

            // If page is loaded and post back occurs
            SetVisibility();
        }
        #endregion Page Load
        #endregion Events and Page Methods
        #endregion Page Initialization

        private SeoSuggestedKeywordSessionItem[] SuggestedKeywords2
        {
            get { return _suggestedKeywords2 ?? (_suggestedKeywords2 = SeoHelper.GetSeoSuggestedKeywordSessionData()); }
        }
        private bool Finished
        {
            // The key includes the user name so each user has a separate flag; the cast throws if
            // the value was never set.
            get { return (bool)Session["frmSeoKeywordRetrieval_" + User.Identity.Name]; }
            set { Session["frmSeoKeywordRetrieval_" + User.Identity.Name] = value; }
        }
        private List<KeywordGridItem> GoogleKeywords
        {
            get { return (List<KeywordGridItem>)Session["frmSeoKeywordRetrieval_GoogleKeywords_" + User.Identity.Name]; }
            set { Session["frmSeoKeywordRetrieval_GoogleKeywords_" + User.Identity.Name] = value; }
        }
        private bool RetrievalInitiated
        {
            get { return (bool)(ViewState["RetrievalInitiated"] ?? false); }
            set { ViewState["RetrievalInitiated"] = value; }
        }
        private int View
        {
            get { return mv.ActiveViewIndex; }
            set { mv.ActiveViewIndex = value; }
        }
        private List<SeoKeyword> KeywordList
        {
            get
            {
                // Created and stored on first read, so callers can add to it without checking for
                // null.
                var list = Session["SeoKeywords"] as List<SeoKeyword>;
                if (list == null)
                {
                    list = new List<SeoKeyword>();
                    Session["SeoKeywords"] = list;
                }

                return list;
            }
            set { Session["SeoKeywords"] = value; }
        }
        private void SetBaseKeywordsLabel(string[] baseKeywords)
        {
            lblKeywords.Text = "";
            foreach (var keyword in baseKeywords)
            {
                // Each phrase is HTML encoded because the label text is written out as markup.
                lblKeywords.Text += HttpUtility.HtmlEncode(keyword) + "<br />";
            }
        }
        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Cancel is sent only when this page started a retrieval; the popup is closed in both
            // cases.
            if (RetrievalInitiated)
                ServiceCommunication.CancelSeoRelatedKeywordRetrieval(CurrentUser.SiteID);

            ScriptManager.RegisterStartupScript(Page, GetType(), "Close", "ClosePopup();", true);
        }
        private string[] GetSeedPhrases()
        {
            // Split our keywords up to get individual keywords
            var keywords = txtKeywords.Text.Split('\n');

            // Ensure there's no duplicates by using a dictionary (KeyValue pair does a great job of duplicating)
            var uniqueKeywords = new Dictionary<string, string>();
            foreach (var keyword in keywords)
            {
                // Duplicates are found with trimmed, lower-case keys; the first spelling entered
                // is the one kept.
                var sanitized = keyword.Trim().ToLower();
                if (sanitized.Length > 0 && !uniqueKeywords.ContainsKey(sanitized))
                    uniqueKeywords[sanitized] = keyword.Trim();
            }

            return uniqueKeywords.Values.ToArray();
        }
    }
}
