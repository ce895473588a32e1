/*
 * Shows every configured server in a list so the user can pick one, and passes the choice back
 * through session state. On the first request the list is filled, and the entry whose value
 * matches the "server" query string is preselected. On OK, the selected value is stored in
 * Session["ServerID"], and a client-side btnOK_Click() call is queued to run when the response
 * loads in the browser.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using SSWeb.HelperClasses;
using RalveLia;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using EvbeDex.Web.Controls;
using EvbeDex.HyperControls;
using RalveLia.Config;
using EvbeDex.Web;
using EvbeDex.MasterPages.V5;

namespace SSWeb.Admin.Popups
{
    public partial class frmServerChange : CustomPage
    {
        #region Event Handlers

        protected override void OnInit(EventArgs e)
        {
            Load += new EventHandler(this.Page_Load);
            btnOk.Click += new EventHandler(btnOk_Click);
            base.OnInit(e);
        }

        protected void Page_Load(object sender, System.EventArgs e)
        {
            // Only do these things on a fresh page load
            if (!IsPostBack)
            {
                // Filling only on the first request keeps the user's selection across the OK
                // postback, because refilling would clear it before btnOk_Click reads it.
                this.FillList();                   // Does not fire selected indexChanged
            }
        }

        private void btnOk_Click(object sender, System.EventArgs e)
        {
            //update the server name in the data grid
            Session["ServerID"] = lstServer.SelectedItem.Value;
            // The script is registered with addScriptTags true, so only the bare call is passed.
            // It runs after this postback's response renders, which lets the popup's own client
            // script react to the value just saved.
            ScriptManager.RegisterStartupScript(this.Page, GetType(), "OkWindow", "btnOK_Click();", true);
        }

        #endregion    // Event Handlers

        #region Private Functions

        private void FillList()
        {
            lstServer.Items.Clear();

            foreach (ConfigServer server in ConfigServer.GetAll())
                lstServer.Items.Add(server.Name, server.ID);

            // If the query string has no "server" value, or its value matches no server ID,
            // FindByValue returns null and the list keeps its default selection.
            ListItem currSite = lstServer.Items.FindByValue(Request.QueryString["server"]);
            if (currSite != null)
                lstServer.SelectedValue = currSite.Value;
        }
        #endregion
    }
}
