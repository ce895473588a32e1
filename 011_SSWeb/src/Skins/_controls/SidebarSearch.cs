/*
 * Sidebar search box for system admins: a text box, a server drop-down and a search button built
 * as child controls and rendered inside the standard sidebar frame. CreateChildControls prefills
 * the text and server from the Search object kept in session under "currentSearch". The button's
 * click handler writes the entered values back to that object, resets paging and redirects to the
 * sites page in search mode. Render shows the box only to system admins, and only when the request
 * is not a /client/ page with a site selected. As an INamingContainer, the control prefixes its
 * children's client IDs with its own.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Globalization;
using ComponentArt.Web.UI;
using ComponentArt.Web;
using RalveLia.Config;
using SSWeb.Admin;
using EvbeDex.Web;
using RalveLia.Config.V3;
using RalveLia;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Licensing;

namespace SSWeb.Skins._controls
{
	/// <summary>
	/// Summary description for SidebarSearch
	/// </summary>
	[
	DefaultProperty("Text"),
	ToolboxData("<{0}:SidebarSearch runat=server></{0}:SidebarSearch>")
	]
	public class SidebarSearch : System.Web.UI.WebControls.WebControl, INamingContainer
	{
        /// <summary>
        /// These fields keep the child controls created in CreateChildControls so the click handler
        /// can read the posted-back text and selection.
        /// </summary>
        protected System.Web.UI.WebControls.TextBox txtSearchString;
        protected System.Web.UI.WebControls.DropDownList lstServer;
        protected System.Web.UI.WebControls.DropDownList lstSearchType;
		protected SkinTextImageButton searchButton;

        protected string PageString(string ID)
        {
            return SidebarCommon.GlobalString("Skins._controls.SidebarSearch_" + ID);
        }

		protected override void CreateChildControls()
		{
			// Clearing first keeps repeated calls from adding a second set of children.
			Controls.Clear();
			Table table1 = new Table();
			table1.EnableViewState = false;
			table1.CellPadding = 2;
			table1.CellSpacing = 0;
			table1.CssClass = "lbitem";
			table1.Width = Unit.Percentage(100);
			// Search string
			txtSearchString = new System.Web.UI.WebControls.TextBox();
			txtSearchString.TextMode = System.Web.UI.WebControls.TextBoxMode.SingleLine;
			txtSearchString.Width = Unit.Percentage(100);
			txtSearchString.CssClass = "sbsearchtext";
			txtSearchString.ID = "txtSearchString";

			// From an earlier search
			if (System.Web.HttpContext.Current != null && System.Web.HttpContext.Current.Session["currentSearch"] != null)
			{
				// A search stored in session by an earlier click restores its search string into
				// the text box.
				SSWeb.Admin.frmSites.Search s = ((SSWeb.Admin.frmSites.Search)System.Web.HttpContext.Current.Session["currentSearch"]);
				txtSearchString.Text = s._searchString;
			}

			try
			{
				// string.Format turns a null user agent into an empty string, so ToLower does not
				// throw. Only agents with an "msie 5", "msie 6" or "msie 7" token that are neither
				// Opera nor Palm keep the 100% width; every other browser gets a fixed 145 pixels.
				string uAgent = string.Format("{0}", System.Web.HttpContext.Current.Request.UserAgent).ToLower(System.Globalization.CultureInfo.InvariantCulture);
				bool isOpera = uAgent.IndexOf("opera") > 0 ? true : false;
				bool isPalm = uAgent.IndexOf("palm") > 0 ? true : false;
				bool isIE = (uAgent.IndexOf("msie 5") > 0 || uAgent.IndexOf("msie 6") > 0 || uAgent.IndexOf("msie 7") > 0) && (!isOpera && !isPalm);

				if (!isIE || isOpera)
					txtSearchString.Width = Unit.Pixel(145);
			}
			catch { }

			TableRow r = new TableRow();
			TableCell c = new TableCell();
			c.CssClass = "lbitem";
			c.ColumnSpan = 2;
			c.Controls.Add(txtSearchString);
			r.Cells.Add(c);
			table1.Rows.Add(r);

			// Server to search in
			try
			{
				// Under Enterprise functionality an "all servers" entry with value "0" comes
				// first, followed by one entry per configured server with its ID as the value.
				lstServer = new System.Web.UI.WebControls.DropDownList();
				lstServer.CssClass = "sbsearchfolder";
				lstServer.Width = Unit.Percentage(100);
				lstServer.ID = "lstServer";
				// This really only matters for license upgrade
				if (Licensing.Functionality == FunctionalityKeyType.Enterprise)
					lstServer.Items.Add(new ListItem(PageString("AllServers"), "0"));
				// If reading the servers throws, the list keeps whatever items were added so far.
				// For non-Enterprise functionality the list is disabled right after this block.
				ConfigServer[] servers = ConfigServer.GetAll();

				foreach (ConfigServer s in servers)
					lstServer.Items.Add(new ListItem(s.Name, s.ID.ToString()));
			}
			catch { }

			// This really only matters for license upgrade
			if (Licensing.Functionality != FunctionalityKeyType.Enterprise)
				lstServer.Enabled = false;

			try
			{
				// This repeats the browser check above so the drop-down gets the same width as the
				// text box.
				string uAgent = string.Format("{0}", System.Web.HttpContext.Current.Request.UserAgent).ToLower(System.Globalization.CultureInfo.InvariantCulture);
				bool isOpera = uAgent.IndexOf("opera") > 0 ? true : false;
				bool isPalm = uAgent.IndexOf("palm") > 0 ? true : false;
				bool isIE = (uAgent.IndexOf("msie 5") > 0 || uAgent.IndexOf("msie 6") > 0 || uAgent.IndexOf("msie 7") > 0) && (!isOpera && !isPalm);

				if (!isIE || isOpera)
					lstServer.Width = Unit.Pixel(145);
			}
			catch { }

			try
			{
				if (System.Web.HttpContext.Current != null)
				{
					// Without a stored search this cast yields null and the dereference throws;
					// that and any failure to select the stored server are swallowed, leaving the
					// default selection.
					SSWeb.Admin.frmSites.Search s = ((SSWeb.Admin.frmSites.Search)System.Web.HttpContext.Current.Session["currentSearch"]);
					lstServer.SelectedValue = s._currentServer.ToString();
				}
			}
			catch { }

			r = new TableRow();
			c = new TableCell();
			c.CssClass = "lbitem";
			c.ColumnSpan = 2;
			c.Controls.Add(lstServer);
			r.Cells.Add(c);
			table1.Rows.Add(r);
			
			// The label comes from the global resource "@Search". The handler is attached each
			// time the children are built, so the postback click reaches searchButton_Click.
			searchButton = new SkinTextImageButton();
			searchButton.ID = "searchButton";
			searchButton.ImageFile = "Icons/Search.gif";
			searchButton.ResourceIDGlobal = "@Search";
			searchButton.CssClass = "datagridbuttonbarlink";
			searchButton.Click += new EventHandler(this.searchButton_Click);

			r = new TableRow();
			c = new TableCell();
			c.CssClass = "lbitem";
			c.HorizontalAlign = HorizontalAlign.Right;
			c.Wrap = false;
			c.Controls.Add(searchButton);
			r.Cells.Add(c);
			table1.Rows.Add(r);
			
			Controls.Add(table1);

			base.CreateChildControls();
		}

		protected override void Render(HtmlTextWriter output)
		{
			// Non-admins get no output at all, even though the child controls are still built.
			if (!Authentication.SystemAdminLoggedIn)
				return;

			// Show only in Admin folder (or on global reg/forgot page)
			if (!(Authentication.ActiveAccount.SiteID != 0 && (HttpContext.Current.Request.Path.ToLower(System.Globalization.CultureInfo.InvariantCulture).IndexOf("/client/") != -1)))
			{
				// Force child controls
				output.Write(SidebarCommon.GetPreText(PageString("Title")));
				// Overriding Render skips WebControl's own outer tag, so only the sidebar frame
				// and the child table are written.
				this.RenderChildren(output);
				output.Write(SidebarCommon.GetPostText());
			}
		}

		private void searchButton_Click(object sender, EventArgs e)
		{
			// The first search in a session creates the Search object that later renders read
			// back.
			if (System.Web.HttpContext.Current.Session["currentSearch"] == null)
				System.Web.HttpContext.Current.Session["currentSearch"] = new SSWeb.Admin.frmSites.Search();

			SSWeb.Admin.frmSites.Search s = ((SSWeb.Admin.frmSites.Search)System.Web.HttpContext.Current.Session["currentSearch"]);

			s._searchString = txtSearchString.Text.Trim();
			s._currentPage = 0;

			// The server is changed only when a value other than "-1" is selected; otherwise the
			// previous server in the Search object is kept.
			if (lstServer != null && lstServer.SelectedValue != null && lstServer.SelectedValue != "-1")
				s._currentServer = int.Parse(lstServer.SelectedValue);

			// Each new search shows 25 rows and starts again at page 0.
			s._Rows = 25;

			// The session is updated before the redirect so the sites page reads the new criteria.
			System.Web.HttpContext.Current.Session["currentSearch"] = s;
			System.Web.HttpContext.Current.Response.Redirect(WebPath.VirtualAppPath + "Admin/frmSites.aspx?mode=Search");
		}
	}
}
