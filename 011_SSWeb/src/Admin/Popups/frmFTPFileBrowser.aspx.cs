/*
 * Admin-only popup that shows the root of a remote FTP directory as a tree node, taking the
 * connection details from the query string. Page_Load turns away anyone who is not a system
 * administrator, publishes a localized prompt to client script, then calls LoadTree. LoadTree asks
 * FTPResource.GetDirectoryElements for the listing and, on an empty result or any exception, hides
 * the OK button and the tree and shows a failure message instead. Child levels are loaded later by
 * the tree through a callback URL that carries the same connection details.
 */
using System;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using RalveLia;

namespace SSWeb.Admin.Popups {
	/// <summary>
	/// Summary description for FTPFileBrowser.
	/// </summary>
	public class frmFTPFileBrowser : SSWeb.HelperClasses.CustomPage {
		protected SSWeb.Skins._controls.SkinTextImageButton OKImageButton;
		protected SSWeb.Skins._controls.SkinTextImageButton CancelTextImageButton;
		protected ComponentArt.Web.UI.TreeView TreeView1;
		protected System.Web.UI.WebControls.TextBox SelectedNode;
		protected System.Web.UI.WebControls.Literal TipTextPlaceholder;
		protected System.Web.UI.HtmlControls.HtmlGenericControl jsLabel;

		public frmFTPFileBrowser() {
			SkinPart = "Plain";
		}

		private void Page_Load(object sender, System.EventArgs e) {
			if (SSWeb.HelperClasses.Authentication.SystemAdminLoggedIn == false) Response.Redirect(EvbeDex.Web.WebPath.VirtualAppPath);
			// Double quotes in the localized text are backslash-escaped so the value stays inside
			// the JavaScript string literal.
			this.RegisterClientScriptBlock("PleaseSelectAFileString", "<script language=javascript>\r\n<!--\r\nvar PleaseSelectAFileString = \"" + this.PageString("PleaseSelectAFile").Replace("\"", "\\\"") + "\";\r\n//-->\r\n</script>");

			LoadTree();
		}

		private void LoadTree() {
			//Load Tree...
			string FtpServer = Request["s"];
			// The port must parse as an integer; this runs before the try block, so a missing or
			// malformed value escapes LoadTree instead of producing the failure message.
			int FtpPort = int.Parse(Request["pt"]);
			string FtpUsername = Request["u"];
			string FtpPassword = Request["p"];
			// Starts empty so the server's starting directory is used; GetDirectoryElements writes
			// the actual path back into it.
			string FtpDirectory = "";
			string FtpFileMask = Request["w"];

			TreeView1.LineImagesFolderUrl = SSWeb.Global.SelectedSkinVPath + "Images/Tree";
			TreeView1.CollapseImageUrl = SSWeb.Global.SelectedSkinVPath + "Images/Tree/exp.gif";
			TreeView1.ExpandImageUrl = SSWeb.Global.SelectedSkinVPath + "Images/Tree/col.gif";
			TreeView1.ParentNodeImageUrl = SSWeb.Global.SelectedSkinVPath + "Images/Tree/folders.gif";
			TreeView1.LeafNodeImageUrl = SSWeb.Global.SelectedSkinVPath + "Images/Tree/folder.gif";

			try {
				FTPResource[] FtpResources = FTPResource.GetDirectoryElements(FtpServer, FtpPort, FtpUsername, FtpPassword, ref FtpDirectory, FtpFileMask);

				// An empty listing is reported the same way as a failed connection, but the root
				// node is still built on the hidden tree.
				if (FtpResources == null || FtpResources.Length == 0) {
					OKImageButton.Visible = false;
					TreeView1.Visible = false;
					ResultFailure = PageString("ErrorUnableToConnect");
					TipTextPlaceholder.Visible = true;
					TipTextPlaceholder.Text = "<table border='0' cellpadding='10' cellspacing='0'><tr><td class='popuptiptextfailure'>" + ResultFailure + "</td></tr></table>";
				}
			
				//Get the base level...
				ComponentArt.Web.UI.TreeViewNode node;
				node = new ComponentArt.Web.UI.TreeViewNode();
				node.Text = System.Web.HttpUtility.HtmlEncode(FtpDirectory) + " <i>" + string.Format(PageString("root"), System.Web.HttpUtility.HtmlEncode(FtpServer)) + "</i>";
				TreeView1.Nodes.Add(node);
				// Clicking the root passes its URL-encoded path to the client-side Store function.
				node.ClientSideCommand = string.Format("Store(\"{0}\")", System.Web.HttpUtility.UrlEncode(FtpDirectory));
				// The callback page receives the same server, port, credentials and mask plus the
				// resolved directory so it can list the next level; username, password and
				// directory are URL-encoded, while server and mask are passed as given.
				node.ContentCallbackUrl
					= string.Format("XmlForFTPFileBrowser.aspx?s={0}&pt={1}&u={2}&p={3}&d={4}&w={5}", FtpServer, FtpPort, System.Web.HttpUtility.UrlEncode(FtpUsername), System.Web.HttpUtility.UrlEncode(FtpPassword), System.Web.HttpUtility.UrlEncode(FtpDirectory), FtpFileMask);
			} catch(Exception ex) {
				OKImageButton.Visible = false;
				TreeView1.Visible = false;
				// The exception message is HTML-encoded before it is placed in the markup.
				ResultFailure = PageString("ErrorUnableToConnect") + "<br><br>" + System.Web.HttpUtility.HtmlEncode(ex.Message);
				TipTextPlaceholder.Visible = true;
				TipTextPlaceholder.Text = "<table border='0' cellpadding='10' cellspacing='0'><tr><td class='popuptiptextfailure'>" + ResultFailure + "</td></tr></table>";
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
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {
			this.Load += new System.EventHandler(this.Page_Load);
		}

		#endregion
	}
}
