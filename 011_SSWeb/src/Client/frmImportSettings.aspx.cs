/*
 * Edits a site's log processing rules: import filters, dynamic pages and the query string items to
 * ignore. On the first request both lists go into the session under keys built from a per-instance
 * id held in view state. The menus delete from those lists directly or open popups given the same
 * id in their URL, and each popup's callback posts back through lnkRefresh to redraw the grids.
 * Save copies the lists and text back to the site settings, saves them and asks the service to
 * reprocess the site.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.ImportFilters;
using EvbeDex.HyperControls;
using EvbeDex.Web;
using EvbeDex.Web.WebControls;
using SSWeb.HelperClasses;
using MenuItem = EvbeDex.Web.WebControls.MenuItem;
using ImportStrings = SSWeb.HelperClasses.Strings.Client.frmImportSettings;

namespace SSWeb.Client
{
    /// <summary>
    /// The site's processing rules: import filters and dynamic pages, kept in the session under
    /// this page instance's UniqueID where their popups add and change them, and the query string
    /// items to ignore. Save writes them to the site and reprocesses it, so its statistics follow
    /// the rules.
    /// </summary>
    public class frmImportSettings : CustomPage
    {
        protected MenuBar menuItems;
        protected MenuItem btnSave;
        protected MenuBar menuFilters;
        protected HyperGrid gridFilters;
        protected MenuBar menuDynamicPages;
        protected HyperGrid gridDynamicPages;
        protected MultiLineTextSetting txtRandomQuerystrings;
        protected LinkButton lnkRefresh;

        /// <summary>
        /// Names this page instance's session lists; the popups get it as UniqueID
        /// </summary>
        private string UniqueInstanceID => (string)(ViewState["UniqueID"] ?? (ViewState["UniqueID"] = Guid.NewGuid().ToString("N")));

        /// <summary>
        /// Null until Page_Load stores the list, and again once the session has lost it. Because
        /// the key is per page instance, two open copies of the page keep separate lists.
        /// </summary>
        private List<ImportFilterBase> ImportFilters => (List<ImportFilterBase>)Session[UniqueInstanceID + "_ImportFilters"];

        private List<DynamicPage> DynamicPages => (List<DynamicPage>)Session[UniqueInstanceID + "_DynamicPages"];

        protected override void OnInit(EventArgs e)
        {
            btnSave.Click += btnSave_Click;
            menuFilters.Clicked += menuList_Clicked;
            menuDynamicPages.Clicked += menuList_Clicked;
            lnkRefresh.Click += (s, a) => GenerateGrids();
            Load += Page_Load;
            base.OnInit(e);
        }

        private void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.LogProcessingRules;
            // Loads from the site on the first request and also on a postback whose session no
            // longer holds the list, so later handlers never find it null; other postbacks keep
            // the session lists with their unsaved changes.
            if (!IsPostBack || ImportFilters == null)
            {
                Session[UniqueInstanceID + "_ImportFilters"] = SiteSettings.importFilterList;
                Session[UniqueInstanceID + "_DynamicPages"] = SiteSettings.dynamicPageList;
                txtRandomQuerystrings.Text = SiteSettings.RandomQuerystrings;
                GenerateGrids();
            }
        }

        private void GenerateGrids()
        {
            // The checkbox column is keyed by guid, so the grid's CheckedRows are guids that
            // menuList_Clicked matches against the session lists.
            gridFilters.Columns = new List<HGDataColumn>
            {
                new HGCheckBoxColumn("guid"),
                new HGDataColumn("Type", GlobalStrings.ImportFilter),
                new HGDataColumn("Value", GlobalStrings.Value) { HtmlEncode = true }
            };
            gridFilters.DataSource = ImportFilters.Select(f => new { f.guid, Type = FilterTypeText(f), Value = f.filterValue }).ToList();
            gridFilters.DataBind();

            gridDynamicPages.Columns = new List<HGDataColumn>
            {
                new HGCheckBoxColumn("guid"),
                new HGDataColumn("Page", GlobalStrings.DynamicPage) { HtmlEncode = true },
                new HGDataColumn("Variables", GlobalStrings.QueryVariables) { HtmlEncode = true }
            };
            // Query string variables are joined with a comma and a space, so id and page show as
            // "id, page".
            gridDynamicPages.DataSource = DynamicPages.Select(p => new { p.guid, Page = p.pageMatchText, Variables = string.Join(", ", p.queryStringVariables) }).ToList();
            gridDynamicPages.DataBind();
        }

        private static string FilterTypeText(ImportFilterBase filter)
        {
            // Only InclusiveMatchingOnly counts as including; any other match behavior gets the
            // exclude text.
            bool include = filter.matchBehavior == ImportFilterMatchBehaviorType.InclusiveMatchingOnly;
            switch (filter.type)
            {
                case ImportFilterType.Directory:
                    return include ? ImportStrings.IncludeDirectory : ImportStrings.ExcludeDirectory;
                case ImportFilterType.HostHeader:
                    return include ? ImportStrings.IncludeHostHeader : ImportStrings.ExcludeHostHeader;
                case ImportFilterType.Exact:
                    return include ? ImportStrings.IncludeFile : ImportStrings.ExcludeFile;
                // Request URI filters read as exclusions whatever their match behavior, and any
                // type not listed falls to the IP address text.
                case ImportFilterType.RequestUri:
                    return ImportStrings.ExcludeRequestUri;
                default:
                    return ImportStrings.ExcludeIPs;
            }
        }

        /// <summary>
        /// Add and Edit open the list's popup on this instance's list (Edit on the checked row);
        /// Delete removes the checked rows.
        /// </summary>
        private void menuList_Clicked(object sender, MenuClickedEventArgs e)
        {
            // Both menus share this handler; the sender decides which grid's checked rows apply.
            HyperGrid grid = sender == menuFilters ? gridFilters : gridDynamicPages;
            if (e.ClickedItem.Value == "delete")
            {
                // Checked guids are removed from both lists, whichever menu was used, and the
                // grids are redrawn; there is no confirmation step.
                ImportFilters.RemoveAll(f => grid.CheckedRows.Contains(f.guid));
                DynamicPages.RemoveAll(p => grid.CheckedRows.Contains(p.guid));
                GenerateGrids();
                return;
            }
            // Edit takes the first checked guid in list order, filters before dynamic pages. With
            // nothing checked that is null and no popup opens. Add passes an empty guid.
            string guid = e.ClickedItem.Value == "edit" ? ImportFilters.Select(f => f.guid).Concat(DynamicPages.Select(p => p.guid)).FirstOrDefault(grid.CheckedRows.Contains) : "";
            if (guid == null)
                return;
            // The menu decides the popup page: filters open frmImportFilter and dynamic pages open
            // frmImportDynamicPage, both at 500 by 300. The callback posts back through
            // lnkRefresh, whose click reruns GenerateGrids.
            string url = string.Format("{0}Client/Popups/{1}.aspx?guid={2}&UniqueID={3}", WebPath.VirtualAppPath, sender == menuFilters ? "frmImportFilter" : "frmImportDynamicPage", guid, UniqueInstanceID);
            ScriptManager.RegisterStartupScript(this, GetType(), "ShowPopup",
                string.Format("SpawnHyperWindow(\"{0}\", 500, 300, function () {{ {1}; }});", url, ClientScript.GetPostBackEventReference(lnkRefresh, "")), true);
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            try
            {
                ConfigSiteSettings settings = SiteSettings;
                settings.importFilterList = ImportFilters;
                settings.dynamicPageList = DynamicPages;
                settings.RandomQuerystrings = txtRandomQuerystrings.Text.Trim();
                // Marks the site as reprocessing before saving. The service is then told to update
                // the site and to drop its cached query results, so the statistics follow the new
                // rules.
                settings.CurrentAction = "reprocessing";
                settings.Save();
                ServiceCommunication.UpdateOneSite(settings.SiteID);
                ServiceCommunication.ClearQuerySiteCache(settings.SiteID.ToString());
                ResultSuccess = ImportStrings.ReprocessingNow;
            }
            catch
            {
                // Any exception from these steps shows the save failure text, including one thrown
                // after Save has already written the settings.
                ResultFailure = ImportStrings.Error_SaveFailed;
            }
        }
    }
}
