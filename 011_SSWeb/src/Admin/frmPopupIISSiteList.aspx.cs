/*
 * Fills a popup list with the IIS sites of the configured server whose IP matches the
 * serverAddress query value, defaulting to 127.0.0.1. The sites come from a get_iis_site_info
 * query sent through ServiceCommunication and are sorted by name. OK writes a script that calls
 * okClicked with the selected item's packed value, and Cancel writes a script that closes the
 * window.
 */
namespace SSWeb.Admin {
	using System;
	using System.Web;
	using System.Web.UI.HtmlControls;
	using System.Data;
	using System.Collections;
	using RalveLia.Config;
	using SSWeb.HelperClasses;


	public class frmPopupIISSiteList : CustomPage {
		private const string startJS = "<script language=javascript>";
		private const string endJS = "</script>";
		protected SSWeb.Skins._controls.SkinTextImageButton OKImageButton;
		protected System.Web.UI.WebControls.ListBox iisSiteListBox;
		protected System.Web.UI.HtmlControls.HtmlGenericControl jsLabel;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel1;
		protected SSWeb.Skins._controls.SkinTextImageButton CancelTextImageButton;

		/// <summary>
		/// Set only on the first load; on postbacks it stays empty.
		/// </summary>
		private string serverAddress = "";

		public frmPopupIISSiteList() {
			SkinPart = "Plain";
		}

		private void Page_Load(object sender, System.EventArgs e) {
			if (!IsPostBack) {
				serverAddress = Request.QueryString["serverAddress"];
				if (serverAddress == null) serverAddress = "127.0.0.1";
				FillIISSiteList();
			}
		}

		private void FillIISSiteList() {
			try {
				ConfigServer[] servers = ConfigServer.GetAll();
				ConfigServer server = null;
				// If several servers share the IP, the last match wins.
				foreach (ConfigServer csvr in servers)
					if (csvr.IP == serverAddress) server = csvr;
				this.iisSiteListBox.Items.Clear();
				// A null ServiceKey becomes empty, and single quotes are doubled so the key stays
				// inside one SQL string literal. Any failure, including no matching server, is
				// swallowed by the catch and leaves the list empty.
				DataTable dt = ServiceCommunication.ExecuteQuery(server.IP, "select * from get_iis_site_info('" + (server.ServiceKey ?? "").Replace("'", "''") + "')", 30000).TableData;
				ArrayList aList = new ArrayList();
				arrobj obj;
				foreach (DataRow row in dt.Rows) {
					obj = new arrobj();
					obj.name = row["SiteName"].ToString();
					obj.val = string.Format("siteID={0} siteName={1} defaultDocs={2} logPath={3} hostHeaders={4}", 
						row["SiteID"].ToString(), row["SiteName"].ToString(), row["DefaultDocs"].ToString(), row["LogPath"].ToString(), row["HostHeaders"].ToString());
					aList.Add(obj);
				}
				// ArrayList.Sort orders the items through arrobj.CompareTo, which compares by site
				// name.
				aList.Sort();
				foreach (arrobj item in aList)
					this.iisSiteListBox.Items.Add(new System.Web.UI.WebControls.ListItem(item.name, item.val));
			} catch { }
		}
		public class arrobj: System.IComparable {
			public string name = "";
			public string val = "";
			public int CompareTo(object obj) {
				arrobj ths = this;
				arrobj other = obj as arrobj;
				// Comparing with anything that is not an arrobj returns 0, so it ranks as equal.
				if (ths == null || other == null) return 0;
				return ths.name.CompareTo(other.name);
			}
		}
		


		#region Web Form Designer generated code
		override protected void OnInit(EventArgs e) {
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
		/// <summary>
		///		Required method for Designer support - do not modify
		///		the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {
			this.OKImageButton.Click += new System.EventHandler(this.OKImageButton_Click);
			this.CancelTextImageButton.Click += new System.EventHandler(this.CancelTextImageButton_Click);
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion

		private void OKImageButton_Click(object sender, System.EventArgs e) {
			string value = "";
			if (iisSiteListBox.SelectedIndex != -1) value = iisSiteListBox.SelectedItem.Value;
			// Backslashes are escaped first so the backslashes added for quotes are not doubled
			// again; C:\a"b becomes C:\\a\"b. With no selection, okClicked receives an empty
			// string.
			value = value.Replace("\\", "\\\\").Replace("\"", "\\\"").Replace("'","\\'");

			jsLabel.InnerHtml = startJS + "okClicked(\"" + value + "\",true);" + endJS;
		}

		private void CancelTextImageButton_Click(object sender, System.EventArgs e) {
			jsLabel.InnerHtml = startJS + "this.close();" + endJS;
		}
	}
}
