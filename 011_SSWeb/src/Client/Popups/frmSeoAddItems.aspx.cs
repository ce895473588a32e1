/*
 * Lists the site's SEO collections and, on add, passes the chosen collection's guid to a
 * SetSelectedSeoCollection call in page script, which does the rest. The list is built only on
 * first load, so the selection survives the postback.
 */
using System;
using RalveLia.Config.SEO;
using System.Web;
using System.Web.UI.WebControls;
using SSWeb.HelperClasses;

namespace SSWeb.Client.Popups
{
    public partial class frmSeoAddItems : CustomPage
    {
        protected override void OnInit(EventArgs e)
        {
            btnAddItems.Click += btnAddItems_Click;
            Load += (Page_Load);

            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.SeoCampaigns;

            if (!IsPostBack)
            {
                FillSeoCollectionList();
            }
        }

        private void FillSeoCollectionList()
        {
            lstCollections.Items.Clear();
            foreach (SeoCollection col in SiteSeoSettings.collections)
            {
                // Names are HTML-encoded for display; the guid is the item value, later read back
                // as SelectedValue.
                ListItem item = new ListItem(HttpUtility.HtmlEncode(col.name), col.guid);
                lstCollections.Items.Add(item);
            }
        }


        private void btnAddItems_Click(object sender, EventArgs e)
        {
            if (!ValidateSettingsAndResize()) return;

            string scriptText = $"SetSelectedSeoCollection(\"{lstCollections.SelectedValue}\");";
            System.Web.UI.ScriptManager.RegisterStartupScript(Page, GetType(), "SetCollectionScript", scriptText, true);
        }
    }
}
