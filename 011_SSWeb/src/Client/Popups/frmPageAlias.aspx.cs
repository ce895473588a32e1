/*
 * Runs a popup that adds, edits or removes a page alias in SiteSettings.pageAliasList. The entry
 * is looked up by guid when one is in the query string, otherwise by page URL, and the result is
 * cached in _pageAlias. The URL form also locks the page box and shows a warning. Save creates an
 * entry when none is found, cleans the page value, and stores the alias; a blank alias instead
 * removes all entries for that page. It then saves the settings and clears the site's query cache.
 */
using System;
using System.Linq;
using EvbeDex.Web.Controls;

namespace SSWeb.Client.Popups
{
    public partial class frmPageAlias : HelperClasses.CustomPage
    {
        /// <summary>
        /// Cache for the PageAlias lookup within a request; Save also stores a newly created entry
        /// here.
        /// </summary>
        private RalveLia.Config.ConfigFiles.PageAlias _pageAlias;

        private string EditGuid => Request.QueryString["guid"] ?? "";
        private bool IsEditMode => EditGuid.HasValue();
        private string EditUrl => Request.QueryString["url"];

        private RalveLia.Config.ConfigFiles.PageAlias PageAlias
        {
            get
            {
                // A null result is not cached, so the list is searched again on each access until
                // an entry is found or assigned.
                if (_pageAlias != null) return _pageAlias;
                if (IsEditMode)
                    _pageAlias = SiteSettings.pageAliasList.FirstOrDefault(d => d.guid.EqualsInvariant(EditGuid));
                else if (EditUrl.HasValue())
                    _pageAlias = SiteSettings.pageAliasList.FirstOrDefault(d => d.page.EqualsInvariant(EditUrl));

                return _pageAlias;
            }
            set
            {
                _pageAlias = value;
            }
        }

        protected override void OnInit(EventArgs e)
        {
            btnSave.Click += btnSave_Click;
            Load += (Page_Load);

            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = HelperClasses.GlobalStrings.PageAlias;
            txtPage.Focus();

            // Fields are filled only on first load; postbacks keep the typed values.
            if (!IsPostBack)
            {
                if (IsEditMode)
                {
                    txtPage.Text = PageAlias.page;
                    txtAlias.Text = PageAlias.alias;
                }
                else if (EditUrl.HasValue())
                {
                    PageAliasGridChangeWarning.Visible = true;
                    txtPage.ReadOnly = true;
                    if (PageAlias != null)
                    {
                        txtPage.Text = PageAlias.page;
                        txtAlias.Text = PageAlias.alias;
                    }
                    else
                    {
                        // When no alias exists yet for the URL, both boxes start with the URL
                        // itself.
                        txtPage.Text = EditUrl;
                        txtAlias.Text = EditUrl;
                    }
                }
            }
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            if (!ValidateSettingsAndResize()) return;

            string errorText;
            if (!Save(out errorText))
            {
                ResultFailure = errorText;
                return;
            }

            // Close popup
            System.Web.UI.ScriptManager.RegisterStartupScript(Page, GetType(), "OkWindow", "ClosePopup();", true);
        }

        private bool Save(out string errorText)
        {
            try
            {
                // When no entry matches by guid or URL, a new one is created and added to the list
                // before its fields are set.
                if (PageAlias == null)
                {
                    PageAlias = new RalveLia.Config.ConfigFiles.PageAlias { guid = Guid.NewGuid().ToString("N") };
                    SiteSettings.pageAliasList.Add(PageAlias);
                }

                PageAlias.page = EvbeDex.Common.Utilities.Text.TextHelper.CleanUrl(txtPage.Text.Trim());

                // An empty alias removes every entry whose page matches the cleaned page, including
                // the one just added, instead of storing a blank alias.
                if (txtAlias.Text.Trim() == "")
                {
                    SiteSettings.pageAliasList = SiteSettings.pageAliasList.Where(p => p.page.Trim() != PageAlias.page.Trim()).ToList();
                }
                else
                {
                    PageAlias.alias = txtAlias.Text.Trim();
                }

                // The settings are saved and the cache cleared after either branch. Any exception,
                // including one from these calls, is returned as errorText, which btnSave_Click
                // shows.
                SiteSettings.Save();
                HelperClasses.ServiceCommunication.ClearQuerySiteCache(SiteSettings.SiteID.ToString());

                errorText = "";
                return true;
            }
            catch (Exception e)
            {
                errorText = e.Message;
                return false;
            }
        }
    }
}
