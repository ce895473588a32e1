/*
 * Shows the spider names for the current user's site in a grid where only one can be chosen, and
 * keeps the chosen name in session state. Page_Load builds the grid from a list fetched once per
 * request and pre-checks the name already held in session. The OK handler accepts exactly one
 * checked row, writes it back to session and closes the popup through a startup script.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using EvbeDex.HyperControls;
using SSWeb.HelperClasses;
using static SSWeb.HelperClasses.Authentication;

namespace SSWeb.Client.Modals
{
    public partial class frmSpiders : CustomPage
    {
        /// <summary>
        /// Cache for the spider list. It stays null until the Spiders getter first runs, so the
        /// service is called at most once per page instance.
        /// </summary>
        private List<string> _spiders;
        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.Spider;
            // A site ID of 0 means there is no current site, so the page shows an error and leaves
            // the grid unbuilt.
            if (SiteID == 0)
            {
                ResultFailure = GlobalStrings.SpiderError;
                return;
            }
            GenerateGrid();
        }

        private void GenerateGrid()
        {
            spiderHyperGrid.Columns.Clear();
            // The checkbox column is keyed on Name, so CheckedRows holds spider names rather than
            // row indexes.
            spiderHyperGrid.Columns = new List<HGDataColumn>
            {
                new HGCheckBoxColumn("Name"),
                new HGDataColumn("Name", GlobalStrings.Name)
            };
            var gridItems = Spiders.Select(spidie => new GridItem(spidie)).ToList();
            spiderHyperGrid.QuickBind(gridItems);
            // Re-checks the name stored by an earlier OK click. An empty session value leaves
            // every row unchecked.
            if (!SelectedSpider.IsNullOrEmpty())
                spiderHyperGrid.CheckedRows.Add(SelectedSpider);

        }

        /// <summary>
        /// Row shape bound to the grid. Its single Name property feeds both the checkbox column and
        /// the visible name column.
        /// </summary>
        [SmartAssembly.Attributes.DoNotObfuscateType]
        private class GridItem
        {
            public GridItem(string name)
            {
                Name = name;
            }
            public string Name { get; set; }
        }

        private List<string> Spiders
        {
            get { return _spiders ?? (_spiders = ServiceCommunication.GetSpiderList(SiteID)); }
        }

        private static int SiteID
        {
            get
            {
                return SSWeb.HelperClasses.Authentication.CurrentUser.SiteID;
            }
        }

        private string SelectedSpider
        {
            get
            {
                var result = Session["ReportSelectedSpider"];
                return result == null ? string.Empty : (string)result;
            }
            set
            {
                // A null value is ignored, so this setter can replace a stored selection but can
                // never clear it.
                if (value != null)
                    Session["ReportSelectedSpider"] = value;
            }
        }
        protected override void OnInit(EventArgs e)
        {
            btnOK.Click += btnOK_Click;
            base.OnInit(e);
        }

        protected void btnOK_Click(object sender, EventArgs e)
        {
            // Zero checked rows and several checked rows both show the same message. Only exactly
            // one checked row gets past this check.
            if (spiderHyperGrid.CheckedRows.Count > 1 || spiderHyperGrid.CheckedRows.Count == 0)
            {
                ResultFailure = GlobalStrings.SpiderGridTooManyRows;
                return;
            }

            var spidie = spiderHyperGrid.CheckedRows[0];
            SelectedSpider = spidie;
            ScriptManager.RegisterStartupScript(Page, GetType(), "CloseWindow", "ClosePopup();", true);
        }
    }
}
