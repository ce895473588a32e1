/*
 * Shows the current user's saved filter sets in a sortable grid, with each row keyed by the set's
 * guid, and deletes the checked ones. Every grid rebuild goes through GenerateGrid, whether it
 * comes from the first load, a refresh, a sort change, the grid's own regenerate event or a
 * deletion. GenerateGrid reads the sort order kept in view state. Adding and editing happen in a
 * modal page opened on the client side, with the guid passed as the edit parameter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Dynamic.Core;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using RalveLia.Config.ConfigFiles;
using EvbeDex.HyperControls;
using EvbeDex.MasterPages.V5;
using EvbeDex.Web;
using EvbeDex.Web.WebControls;
using SSWeb.HelperClasses;
using MenuItem = EvbeDex.Web.WebControls.MenuItem;

namespace SSWeb.Client
{
    public class frmFilterSets : CustomPage
    {
        protected MenuBar menuItems;
        protected MenuItem btnAdd;
        protected MenuItem btnEdit;
        protected MenuItem btnDelete;
        protected MenuContext contextMenu;
        protected UpdatePanel UpdatePanel1;
        protected LinkButton lnkRefresh;
        protected HyperGrid HyperGrid1;

        /// <summary>
        /// Kept in view state so the chosen order survives postbacks; the default sorts by name
        /// ascending. Dynamic LINQ parses the text, so it must name a property of the grid rows.
        /// </summary>
        public string SortString {
            get
            {
                var sortString = ViewState["FilterSetSortString"] as string;
                if (null == sortString) return "NameLink asc";
                return sortString;
            }
            set { ViewState["FilterSetSortString"] = value; }
        }

        protected override void OnInit(EventArgs e)
        {
            Load += Page_Load;
            btnDelete.Click += btnDelete_Click;
            lnkRefresh.Click += lnkRefresh_Click;
            HyperGrid1.SortChanged += HyperGrid1_SortChanged;
            HyperGrid1.RegenerateGrid += HyperGrid1_RegenerateGrid;
            btnAdd.ClientSideCommand = "PopupFilterSet('" + WebPath.VirtualAppPath + "Client/Modals/frmFilterSet.aspx');";
            base.OnInit(e);
        }

        private void Page_Load(object sender, EventArgs e) {
            Title = GlobalStrings.Title_FilterSets;
            contextMenu.CreateContext(HyperGrid1, null, btnEdit, btnDelete);
            if (!IsPostBack) {
                GenerateGrid();
            }
        }

        private void btnDelete_Click(object sender, EventArgs e) {
            // CheckedRows yields the guids from the checkbox column; each deletion saves the user
            // separately, and the grid is rebuilt once at the end.
            foreach (string cfgFilterSet in HyperGrid1.CheckedRows) {
                DeleteFilterSet(cfgFilterSet);
            }
            GenerateGrid();
        }
        private void HyperGrid1_RegenerateGrid(object sender, EventArgs args) {
            GenerateGrid();
        }

        private void lnkRefresh_Click(object sender, EventArgs e) {
            GenerateGrid();
        }

        private void HyperGrid1_SortChanged(object sender, HyperGrid.SortChangedEventArgs args) {
            SortString = args.SortString;
            GenerateGrid();
        }

        private void GenerateGrid() {
            HyperGrid1.SortString = SortString;
            HyperGrid1.Columns = new List<HGDataColumn> {
                new HGUrlColumn("SiteId", WebPath.VirtualAppPath + "Client/Modals/frmFilterSet.aspx?edit={0}"),
                new HGCheckBoxColumn("SiteId"),
                new HGDataColumn("NameLink", GlobalStrings.Name) { AutoSort = "NameLink", HtmlEncode = true },
                new HGNumberColumn("Filters", Strings.Client.frmFilterSets.Filters) { AutoSort = "Filters" },
                new HGBooleanColumn("IsDefault", Strings.Client.frmFilterSets.Default) { AutoSort = "IsDefault", HorizontalAlign = HorizontalAlign.Center },
            };
            HyperGrid1.DoubleClickUrlColumn = HyperGrid1.Columns[0] as HGUrlColumn;
            HyperGrid1.DoubleClickCallback = "PopupFilterSet";
            // Array.Clone copies only the array, so GetFilterString runs on the user's own
            // FilterSet objects before their size is read.
            var cfgFilterSets = (FilterSet[]) CurrentUser.filterSets.Clone();
            foreach (FilterSet cfg in cfgFilterSets) {
                cfg.GetFilterString();
            }
            // The anonymous property names are the sort keys: NameLink, Filters and IsDefault
            // match the columns' AutoSort values, and SiteId holds the guid used by the URL and
            // checkbox columns.
            var myDataSource = cfgFilterSets.Select(f => new {
                                                                 IsDefault = f.guid == CurrentUser.DefaultFilterSetGuid,
                                                                 Filters = f.size, NameLink = f.name, SiteId = f.guid }).AsQueryable().OrderBy(SortString).ToList();
            (Master as Inner).SetSecondaryTitle(string.Format(GlobalStrings.GridCounter, myDataSource.Count));
            HyperGrid1.DataSource = myDataSource;
            HyperGrid1.DataBind();
        }
        /// <summary>
        /// Keeps every set whose guid differs, so all duplicates of the guid are removed; an
        /// unknown guid leaves the list unchanged, but the user is still saved.
        /// </summary>
        private void DeleteFilterSet(string guid) {
            var temp = new List<FilterSet>();
            foreach (FilterSet fs in CurrentUser.filterSets) {
                if (fs.guid != guid) {
                    temp.Add(fs);
                }
            }
            CurrentUser.filterSets = temp.ToArray();
            CurrentUser.Save();
        }
    }
}
