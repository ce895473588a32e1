/*
 * Provides the popup that adds or edits SEO keywords in the session list "SeoKeywords". With no
 * "keyword" query value it is in add mode and shows a multi-line box, so several phrases can be
 * added at once, one per line. Otherwise it loads the keyword whose phrase equals the query value
 * into a single-line box and the enabled checkbox. Save validates the input, writes into the list
 * and closes the popup through a startup script.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using RalveLia.Config.SEO;
using SSWeb.HelperClasses;
using EvbeDex.HyperControls.Modules;
using SSWeb.HelperClasses;


namespace SSWeb.Client.Popups
{
    public partial class frmSeoKeyword : CustomPage
    {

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
            this.btnSave.Click += btnSave_Click;
            this.Load += Page_Load;
            base.OnInit(e);
        } // End void OnInit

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
            this.Title = GlobalStrings.Keyword;

            if (!this.Page.IsPostBack)
                this.InitializeControls();

            // InitializeControls chooses the visible box on the first request; focus goes to
            // whichever of the two is shown.
            if (this.txtSearchPhrase.Visible)
                this.txtSearchPhrase.Focus();
            else
                this.txtSearchPhraseAdd.Focus();
        } // End void Page_Load

        /// <summary>
        /// Initializes the page controls
        /// </summary>
        private void InitializeControls()
        {
            if(this.IsAddMode)
            {
                // Add mode hides the label column and swaps the single-line box for the multi-line
                // one.
                this.tblAdd.ShowLabelColumn = false;
                this.txtSearchPhraseAdd.Visible = true;
                this.txtSearchPhrase.Visible = false;
            }
            else
            {
                this.txtSearchPhrase.Text = this.EditKeyword.searchPhrase;
                this.chkEnabled.Checked = this.EditKeyword.enabled;

                this.txtSearchPhraseAdd.Visible = false;
                this.txtSearchPhrase.Visible = true;
            }
        }

        #endregion

        #region Enums/Properties/Variables

        /// <summary>
        /// An absent or empty "keyword" query string value means add mode.
        /// </summary>
        private bool IsAddMode { get { return this.Request.QueryString["keyword"] == "" || this.Request.QueryString["keyword"] == null; } }

        private List<SeoKeyword> KeywordList
        {
            get
            {
                // A missing or wrongly typed session entry is replaced by an empty list that is
                // stored back, so the getter never returns null.
                var keywordList = this.Session["SeoKeywords"] as List<SeoKeyword>;
                if (keywordList == null)
                {
                    keywordList = new List<SeoKeyword>();
                    this.Session["SeoKeywords"] = keywordList;
                }

                return keywordList;
            }
            set
            {
                this.Session["SeoKeywords"] = value;
            }
        }

        private SeoKeyword EditKeyword
        {
            get
            {
                var kw = this.Request.QueryString["keyword"];
                // When no phrase matches exactly, a new SeoKeyword with its default values is
                // returned instead of null.
                return this.KeywordList.FirstOrDefault(p => p.searchPhrase == kw) ?? new SeoKeyword();
            }
        }
        #endregion

        //===============================================================
        // private void btnSave_Click
        //
        /// <summary>
        /// Handles the save button click event.
        /// </summary>
        /// <param name="sender">object containing the sender</param>
        /// <param name="e">Event Arguments</param>
        private void btnSave_Click(object sender, EventArgs e)
        {
            if (!this.ValidateSettingsAndResize())
                return;

            if(this.IsAddMode)
            {
                // Each line becomes one phrase. The comparison below is exact and case-sensitive,
                // and it also sees phrases added earlier in this loop, so a repeated line is added
                // once.
                var list = this.txtSearchPhraseAdd.Text.SplitAndTrim(StringSplitOptions.RemoveEmptyEntries, '\n');
                for (var i = 0; i < list.Length; i++)
                {
                    var kw = list[i];
                    if (this.KeywordList.FirstOrDefault(p => p.searchPhrase == kw) == null)
                    {
                        // GetAddId sees every keyword added earlier in this loop, so ids keep
                        // falling: with existing ids {-1, -2}, two new phrases get -3 and -4.
                        var k = new SeoKeyword()
                        {
                            id = this.GetAddId()
                        };

                        // The list holds this same object, so setting its fields after Add still
                        // updates the list entry.
                        this.KeywordList.Add(k);
                        k.searchPhrase = kw;
                        k.enabled = this.chkEnabled.Checked;
                    }
                }
            }
            else
            {
                var k = this.EditKeyword;
                if (k == null)
                {
                    k = new SeoKeyword()
                        {
                            id = this.GetAddId()
                        };

                    this.KeywordList.Add(k);
                }

                // Edit mode trims the single-line phrase; in both modes the enabled flag comes
                // from the checkbox.
                k.searchPhrase = this.txtSearchPhrase.Text.Trim();
                k.enabled = this.chkEnabled.Checked;
            }

            ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "OkWindow", "ClosePopup();", true);
        }

        private int GetAddId()
        {
            // The result is always negative, one below the smallest id. Example: ids {2, -5} give
            // -6; ids {1} give 0, which is reset to -1; an empty list gives -1.
            var id = -1;
            if (this.KeywordList.Count > 0)
                id = this.KeywordList.Min(c => c.id) - 1;

            if (id >= 0)
            {
                id = -1;
            }

            return id;
        }
    } // End public partial class frmSeoKeyword
} // End namespace SSWeb.Client.Popups
