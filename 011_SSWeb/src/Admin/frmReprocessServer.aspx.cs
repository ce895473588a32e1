namespace SSWeb.Admin {
	using System;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using RalveLia.Config;
	using SSWeb.HelperClasses;


	/// <summary>
	/// Confirmation page that marks every site on a server for reprocessing, then returns to the
	/// server status page.
	/// </summary>
	public class frmReprocessServer : CustomPage {
		protected EvbeDex.Web.Controls.CustomPageTitle Custompagetitle2;
		protected SSWeb.Skins._controls.SkinTextImageButton OKButton;
		protected SSWeb.Skins._controls.SkinTextImageButton CancelButton;
		protected EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel1;
		protected EvbeDex.Web.Controls.GlobalizedLabel GLOBALIZEDLABEL2;
		protected EvbeDex.Web.Controls.GlobalizedLabel GLOBALIZEDLABEL3;
		protected EvbeDex.Web.Controls.GlobalizedLabel GLOBALIZEDLABEL4;
		protected System.Web.UI.WebControls.Label lblSiteName;
		protected EvbeDex.Web.Controls.GlobalizedLabel GLOBALIZEDLABEL5;
		protected System.Web.UI.WebControls.Label lblServerID;

		public frmReprocessServer() {
			SkinPart = "SystemAdmin";
		}


		private void Page_Load(object sender, System.EventArgs e) {
			if (!IsPostBack) {
				// A non-numeric ServerID makes Convert.ToInt32 throw before ShowSite runs, so its
				// catch does not cover that case.
				if (Request.QueryString["ServerID"] != null && Request.QueryString["ServerID"] != "")
					ShowSite(Convert.ToInt32(Request.QueryString["ServerID"]));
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
			OKButton.Click += new System.EventHandler(OKButton_Click);
			CancelButton.Click += new System.EventHandler(CancelButton_Click);
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion


		/// <summary>
		/// Populate the Form with an exisiting Database record.
		/// </summary>
		/// <param name="ServerID">The ServerID to use to find the site.</param>
		private void ShowSite(int ServerID) {
			try {
				ConfigServer svr = ConfigServer.GetOne(ServerID);
				lblSiteName.Text = svr.Name;
				// The ID is kept in a label so postbacks can read it, because the query string is
				// only used on the first request.
				lblServerID.Text = svr.ID.ToString();
			} catch {
				ErrorText = PageString("ErrorLoading");
				return;
			}
		}
		private void OKButton_Click(object sender, System.EventArgs e) {
			// The label holds the server ID that ShowSite loaded; it is empty when loading failed.
			if (lblServerID.Text == "") {
				ErrorText = PageString("ErrorLoading");
				return;
			}
			ConfigServer svr = ConfigServer.GetOne(Convert.ToInt32(lblServerID.Text));
			ConfigSite[] sites = svr.GetSites();
			foreach (ConfigSite site in sites) {
				ConfigSiteSettings siteSettings = site.GetSiteSettings();
				// Each site's settings are saved separately, so an exception partway through
				// leaves the earlier sites already marked.
				siteSettings.CurrentAction = "reprocessing";
				siteSettings.Save();
				// Sent at once: the next site list pass takes the service's status over the
				// saved one before it sends the list.
				ServiceCommunication.UpdateOneSite(site.ID);
			}
			Response.Redirect("frmServerStatus.aspx?ServerID=" + lblServerID.Text);
		}

		private void CancelButton_Click(object sender, System.EventArgs e) {
			Response.Redirect("frmServerStatus.aspx?ServerID=" + lblServerID.Text);
		}
	}
}
