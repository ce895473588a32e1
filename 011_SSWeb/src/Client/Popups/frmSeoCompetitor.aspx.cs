/*
 * Provides the popup form that adds or edits one SEO competitor in a list kept in session state
 * under "SeoCompetitors". The "competitor" query string value decides the mode. In edit mode that
 * value is matched against competitor names to prefill the name and URL boxes. On save the trimmed
 * name and URL are written onto the chosen entry, a new entry gets a negative id from GetAddId,
 * and a startup script closes the popup.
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
    public partial class frmSeoCompetitor : CustomPage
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
            this.Title = GlobalStrings.Competitor;
            this.txtName.Focus();

            // Prefill only on the first request; on postbacks the text boxes keep what the user
            // typed, which btnSave_Click then reads.
            if (!this.Page.IsPostBack)
                this.InitializeControls();

        } // End void Page_Load

        /// <summary>
        /// Initializes the page controls
        /// </summary>
        private void InitializeControls()
        {
            if (!this.IsAddMode)
            {
                this.txtName.Text = this.EditCompetitor.name;
                this.txtUrl.Text = this.EditCompetitor.url;
            }
        }

        #endregion

        #region Enums/Properties/Variables

        /// <summary>
        /// An absent or empty "competitor" query string value means add mode.
        /// </summary>
        private bool IsAddMode { get { return this.Request.QueryString["competitor"] == "" || this.Request.QueryString["competitor"] == null; } }

        private List<SeoCompetitor> CompetitorList
        {
            get
            {
                // A missing or wrongly typed session entry is replaced by an empty list that is
                // stored back, so the getter never returns null and later Add calls reach the
                // session list.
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

        private SeoCompetitor EditCompetitor
        {
            get
            {
                var objName = this.Request.QueryString["competitor"] ?? "";
                // A null query value is compared as an empty string; when no name matches, a new
                // SeoCompetitor with its default values is returned instead of null.
                return this.CompetitorList.FirstOrDefault(p => p.name == objName) ?? new SeoCompetitor();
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

            SeoCompetitor c = this.EditCompetitor;
            if (this.IsAddMode || c == null)
            {
                // A new entry is created only when no existing competitor has the same trimmed URL
                // (exact, case-sensitive comparison); otherwise c stays the object EditCompetitor
                // returned.
                if (this.CompetitorList.FirstOrDefault(p => p.url == this.txtUrl.Text.Trim()) == null)
                {
                    // GetAddId runs before Add, so the id is computed from the list without this
                    // entry.
                    c = new SeoCompetitor()
                    {
                        id = this.GetAddId()
                    };
                    this.CompetitorList.Add(c);
                }
            }

            c.name = this.txtName.Text.Trim();
            c.url = this.txtUrl.Text.Trim();


            // Reached only after validation passed; a failed validation returns earlier and leaves
            // the popup open.
            ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "OkWindow", "ClosePopup();", true);
        }

        private int GetAddId()
        {
            // The result is always negative, one below the smallest existing id. Example: ids {4,
            // -2} give -3; ids {3, 7} give 3 - 1 = 2, which is reset to -1; an empty list gives
            // -1.
            var id = -1;
            if (this.CompetitorList.Count > 0)
                id = this.CompetitorList.Min(c => c.id) - 1;

            if (id >= 0)
            {
                id = -1;
            }

            return id;
        }
    } // End public partial class frmSeoCompetitor
} // End namespace SSWeb.Client.Popups
