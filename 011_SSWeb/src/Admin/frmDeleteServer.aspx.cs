/*
 * Confirmation page for deleting a server. On first load it reads ServerID from the query string
 * and shows that server's ID, IP and name. OK deletes the server whose ID is held in lblServerID
 * and returns to frmServers.aspx; a failure keeps the page open with an error. Cancel returns to
 * the list unchanged.
 */
using System;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using RalveLia.Config;

namespace SSWeb.Admin
{	
	public class frmDeleteServer : SSWeb.HelperClasses.CustomPage
	{
		/// <summary>
		/// Resource key passed to PageString for the page title.
		/// </summary>
		private const string PAGE_DeleteServer="DeleteServer";

		/// <summary>
		/// Resource key for the generic delete failure message.
		/// </summary>
		private const string ERROR_DeleteServerFailed="Error_DeleteServerFailed";

		protected System.Web.UI.WebControls.Label lblUserName;
		protected System.Web.UI.WebControls.Label lblServerID;
		protected System.Web.UI.WebControls.Label Label6;
		protected System.Web.UI.WebControls.Label lblServerIP;
		protected System.Web.UI.WebControls.Label lblFName;
		protected System.Web.UI.WebControls.Label lblServerName;
		protected System.Web.UI.WebControls.LinkButton btnYes;
		protected EvbeDex.Web.Controls.CustomPageTitle CustomPageTitle1;
		protected EvbeDex.Web.Controls.CustomPageTitle Custompagetitle2;
		protected SSWeb.Skins._controls.SkinTextImageButton OKButton;
		protected SSWeb.Skins._controls.SkinTextImageButton CancelButton;
		protected System.Web.UI.WebControls.LinkButton btnNo;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel1;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel2;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel3;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel4;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel5;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel6;
		
		public frmDeleteServer()
		{
			// modify to this skin
			SkinPart = "SystemAdmin";
		}
		
		private void Page_Load(object sender, System.EventArgs e)
		{
			// Set on every request, postbacks included.
			Title = PageString(PAGE_DeleteServer);
			if(!IsPostBack)
			{
				ErrorText = "";
				// A missing or empty ServerID leaves the labels blank; a non-numeric value throws
				// from Convert.ToInt32.
				if(Request.QueryString["ServerID"] != null && Request.QueryString["ServerID"] != "")
					ShowServer(Convert.ToInt32(Request.QueryString["ServerID"]));				
			}
		}

		private void ShowServer(int ServerID)
		{
			ConfigServer server = ConfigServer.GetOne(ServerID);
			// A server already deleted leaves nothing to confirm: back to the list.
			if (server == null)
			{
				Response.Redirect("frmServers.aspx");
				return;
			}
			lblServerID.Text = server.ID.ToString();
			lblServerIP.Text = server.IP;
			lblServerName.Text = server.Name;			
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
			Response.Redirect("frmServers.aspx");
		}
		private void OKButton_Click(object sender, System.EventArgs e)
		{
			try
			{
				// The ID comes back from the label's text across the postback. If the page was
				// opened without a ServerID, the text is empty, Convert.ToInt32("") throws, and
				// the generic error is shown.
				ConfigServer.Delete(Convert.ToInt32(lblServerID.Text));
			}
			catch(Exception ex)
			{
				// Messages containing "Server cannot" or "currently sites assigned" are shown as
				// they are; any other failure gets the localized generic text. The return keeps
				// the user on the page.
				if(ex.Message.IndexOf("Server cannot") > -1)
                    ErrorText = ex.Message;
                else if (ex.Message.IndexOf("currently sites assigned") > -1)
                    ErrorText = ex.Message;
                else
                    ErrorText = PageString(ERROR_DeleteServerFailed);
                return;
			}
			// Reached only after Delete succeeds, and it sits outside the try, so the redirect's
			// own exception is not caught as a failure.
			Response.Redirect("frmServers.aspx");
		}
		#endregion
	}
}
