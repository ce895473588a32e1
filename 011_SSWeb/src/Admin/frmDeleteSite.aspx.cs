/*
 * Confirmation page for deleting a site. On first load it labels the "remove files" checkbox and
 * shows the site named by the SiteID query string. OK first sends a delete statement for the site
 * through ServiceCommunication, against config_sites when the box is checked and
 * config_sites_no_delete when it is not. It then removes the site's configuration record and
 * returns to frmSites.aspx. Cancel returns to the list without changes.
 */
using System;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using RalveLia.Config;

namespace SSWeb.Admin
{	
	public class frmDeleteSite : SSWeb.HelperClasses.CustomPage
	{
		/// <summary>
		/// Resource keys for PageString: the checkbox caption, the page name and two error
		/// messages.
		/// </summary>
		private const string PAGE_DeleteSmarterLogFiles="DeleteSmarterLogFiles";
		private const string PAGE_DeleteSite="DeleteSite";

		private const string ERROR_FailedToLoadSiteSettings="Error_FailedToLoadSiteSettings";
		private const string ERROR_DeletionFailed="Error_DeletionFailed";

		protected System.Web.UI.WebControls.Label Label6;
		protected System.Web.UI.WebControls.Label lblSiteID;
		protected System.Web.UI.WebControls.Label lblUserName;
		protected System.Web.UI.WebControls.Label lblSiteName;
		protected System.Web.UI.WebControls.CheckBox RemoveFilesBox;
		protected System.Web.UI.WebControls.LinkButton btnYes;
		protected EvbeDex.Web.Controls.CustomPageTitle CustomPageTitle1;
		protected EvbeDex.Web.Controls.CustomPageTitle Custompagetitle2;
		protected SSWeb.Skins._controls.SkinTextImageButton OKButton;
		protected SSWeb.Skins._controls.SkinTextImageButton CancelButton;
		protected System.Web.UI.WebControls.LinkButton btnNo;

		public frmDeleteSite()
		{
			// modify to this skin
			SkinPart = "SystemAdmin";
		}
		
		private void Page_Load(object sender, System.EventArgs e)
		{
			if(!IsPostBack)
			{
				RemoveFilesBox.Text = PageString(PAGE_DeleteSmarterLogFiles);

				if(Request.QueryString["SiteID"] != null && Request.QueryString["SiteID"] != "")
					ShowSite(Convert.ToInt32(Request.QueryString["SiteID"]));				
			}
		}

		private void ShowSite(int SiteID)
		{
			ConfigSite configSite = ConfigSite.GetOne(SiteID);

			// Unlike the server delete page, an unknown site stays on this page with an error and
			// blank labels.
			if (configSite == null)
			{
				ErrorText = PageString(ERROR_FailedToLoadSiteSettings);
			}
			else
			{
				lblSiteID.Text = configSite.ID.ToString();
				lblSiteName.Text = configSite.Name;
			}
		}
		
		#region Web Form Designer generated code
		override protected void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			OKButton.Click += new System.EventHandler(OKButton_Click);
			CancelButton.Click += new System.EventHandler(CancelButton_Click);
			this.Load += new System.EventHandler(this.Page_Load);

		}

		private void CancelButton_Click(object sender, System.EventArgs e)
		{
			Response.Redirect("frmSites.aspx");
		}
		private void OKButton_Click(object sender, System.EventArgs e)
		{
			try
			{
                // The statement text holds the ID after Convert.ToInt32, so a label of "12" gives
                // "delete from config_sites where siteID=12". An empty label throws into the
                // catch.
                if(RemoveFilesBox.Checked)
				    SSWeb.HelperClasses.ServiceCommunication.ExecuteQueryOnSite(lblSiteID.Text,"delete from config_sites where siteID=" + Convert.ToInt32(lblSiteID.Text));
                else
                    SSWeb.HelperClasses.ServiceCommunication.ExecuteQueryOnSite(lblSiteID.Text, "delete from config_sites_no_delete where siteID=" + Convert.ToInt32(lblSiteID.Text));
				// Runs only after the service call succeeds; if that call throws, the
				// configuration record is left in place.
				ConfigSite.Delete(Convert.ToInt32(lblSiteID.Text));
				
			}
			catch(Exception ex)
			{
				// Messages containing "Site ID" are shown as they are; others get the localized
				// deletion failure text.
				if(ex.Message.IndexOf("Site ID") > -1)
					ErrorText=ex.Message;
				else
					ErrorText = PageString(ERROR_DeletionFailed);
				return;
			}
			// Outside the try, so the redirect's exception is not handled as a failed delete.
			Response.Redirect("frmSites.aspx");
		}
		#endregion
	}
}
