/*
 * Marks one or more sites with a site action and tells the statistics service to pick each one up.
 * Subclasses change only Action, PageTitle and Note; the reimport page is one of them. Sites is a
 * computed property, so the query string is parsed again on each read. The list shown on load and
 * the list acted on at OK therefore both come from the same URL.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;

namespace SSWeb.Admin
{
    /// <summary>
    /// Asks, then reprocesses the site of SiteID or the sites of SiteIDs (comma separated): each
    /// is marked and sent to its server at once.
    /// </summary>
    public class frmReprocessSite : CustomPage
    {
        protected ButtonBarIcon btnCancel;
        protected ButtonBarIcon btnOk;
        protected Literal lblNote;

        /// <summary>The site action the service reads</summary>
        protected virtual string Action => "reprocessing";

        protected virtual string PageTitle => Strings.MENU.ReprocessSite;

        protected virtual string Note => Strings.Admin.frmReprocessSite.Note;

        /// <summary>
        /// SiteIDs wins over SiteID. Entries that aren't integers, or name no site, are dropped:
        /// "3, x,99" gives site 3 alone when there is no site 99.
        /// </summary>
        private ConfigSite[] Sites => (Request.QueryString["SiteIDs"] ?? Request.QueryString["SiteID"] ?? "").Split(',')
            .Select(id => { int n; return int.TryParse(id.Trim(), out n) ? ConfigSite.GetOneNoException(n) : null; })
            .Where(s => s != null).ToArray();

        protected override void OnInit(EventArgs e)
        {
            btnOk.Click += btnOk_Click;
            Load += Page_Load;
            base.OnInit(e);
        }

        private void Page_Load(object sender, EventArgs e)
        {
            Title = PageTitle;
            // With nothing to act on, OK is hidden so the handler can't run on an empty list.
            if (Sites.Length == 0)
            {
                ResultFailure = GlobalStrings.Error_Loading;
                btnOk.Visible = false;
                return;
            }
            // The note and each site name are HTML-encoded before going into the list markup.
            lblNote.Text = HttpUtility.HtmlEncode(Note) + "<ul>" + string.Concat(Sites.Select(s => "<li>" + HttpUtility.HtmlEncode(s.Name) + "</li>")) + "</ul>";
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            try
            {
                // Each site's settings are saved before the service is asked to update it, so the
                // service reads the new action. An exception stops the loop, and sites handled
                // before it keep their new action.
                foreach (ConfigSite site in Sites)
                {
                    ConfigSiteSettings settings = site.GetSiteSettings();
                    settings.CurrentAction = Action;
                    settings.Save();
                    ServiceCommunication.UpdateOneSite(site.ID);
                    ServiceCommunication.ClearQuerySiteCache(site.ID.ToString());
                }
                ScriptManager.RegisterStartupScript(this, GetType(), "OkWindow", "ClosePopup();", true);
            }
            catch
            {
                ResultFailure = GlobalStrings.Error_SaveFailed;
            }
        }
    }
}
