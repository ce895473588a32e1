/*
 * Shows every configured server in a grid with its running state; ServiceCheck tests each server
 * live whenever the grid is built. New opens the server popup straight from the client. Edit and
 * Delete post back and act on the first checked row. When the popup closes, its callback posts
 * back as the Refresh item, which rebuilds the grid so changes made in the popup appear.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using EvbeDex.HyperControls;
using EvbeDex.Web;
using EvbeDex.Web.WebControls;
using SSWeb.HelperClasses;
using MenuItem = EvbeDex.Web.WebControls.MenuItem;

namespace SSWeb.Admin
{
    /// <summary>
    /// Lists the processing servers; New and Edit open the server popup, Delete goes to the
    /// delete page, which returns here.
    /// </summary>
    public class frmServers : CustomPage
    {
        protected MenuBar menuItems;
        protected MenuItem btnNew;
        protected MenuItem btnEdit;
        protected MenuItem btnDelete;
        protected MenuItem btnRefresh;
        protected MenuContext contextMenu;
        protected HyperGrid HyperGrid1;

        protected override void OnInit(EventArgs e)
        {
            btnEdit.Click += btnEdit_Click;
            btnDelete.Click += btnDelete_Click;
            // Refresh only rebuilds the grid; it is also the postback the popup's close callback
            // fires.
            btnRefresh.Click += (s, a) => GenerateGrid();
            Load += Page_Load;
            base.OnInit(e);
        }

        private void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.Servers;
            btnNew.ClientSideCommand = PopupScript(WebPath.VirtualAppPath + "Admin/frmServer.aspx");
            contextMenu.CreateContext(HyperGrid1, null, btnEdit, btnDelete);
            if (!IsPostBack)
                GenerateGrid();
        }

        /// <summary>
        /// Opens the server popup; the list is drawn again when it closes
        /// </summary>
        private string PopupScript(string url)
        {
            // Braces are doubled so string.Format doesn't read them as placeholders. The callback
            // is a postback to menuItems whose argument is btnRefresh's UniqueID, and the window
            // is 600 by 500.
            return string.Format("SpawnHyperWindow(\"{0}\", 600, 500, function () {{ {1}; }})", url, ClientScript.GetPostBackEventReference(menuItems, btnRefresh.UniqueID));
        }

        private void btnEdit_Click(object sender, EventArgs e)
        {
            int id;
            // Only the first checked row is used. With no row checked, or a non-numeric value, no
            // popup opens and the grid is simply rebuilt.
            if (int.TryParse(HyperGrid1.CheckedRows.FirstOrDefault(), out id))
                ScriptManager.RegisterStartupScript(this, GetType(), "EditServer", PopupScript(WebPath.VirtualAppPath + "Admin/frmServer.aspx?ServerId=" + id) + ";", true);
            GenerateGrid();
        }

        private void btnDelete_Click(object sender, EventArgs e)
        {
            int id;
            // Response.Redirect ends the request by default, so the rebuild below runs only when
            // no usable row is checked.
            if (int.TryParse(HyperGrid1.CheckedRows.FirstOrDefault(), out id))
                Response.Redirect("frmDeleteServer.aspx?ServerID=" + id);
            GenerateGrid();
        }

        private void GenerateGrid()
        {
            // The checkbox column's value is the server ID, which CheckedRows hands back to Edit
            // and Delete.
            HyperGrid1.Columns = new List<HGDataColumn>
            {
                new HGCheckBoxColumn("ID"),
                new HGNumberColumn("ID", GlobalStrings.ServerID),
                new HGDataColumn("Name", GlobalStrings.ServerName) { HtmlEncode = true },
                new HGDataColumn("IP", GlobalStrings.IPAddress) { HtmlEncode = true },
                new HGDataColumn("Status", GlobalStrings.Status)
            };
            HyperGrid1.DataSource = ConfigServer.GetAll().Select(s => new { s.ID, s.Name, s.IP, Status = ServiceCheck.IsServerActive(s.ID) ? GlobalStrings.Running : GlobalStrings.NotRunning }).ToList();
            HyperGrid1.DataBind();
        }
    }
}
