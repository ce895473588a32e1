/*
 * Lets the signed-in account change its own password. On Save it loads that account's stored user
 * record and checks the old password. It then checks that the new password is non-empty and typed
 * the same twice. If all checks pass it saves the record and reports success; otherwise it shows a
 * localized failure message.
 */
namespace SSWeb.Client
{
	using System;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using SSWeb.HelperClasses;

	public class frmChangePW : CustomPage
	{
		protected EvbeDex.Web.Controls.CustomPageTitle Custompagetitle1;
		protected SSWeb.Skins._controls.SkinTextImageButton SaveTextImageButton;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel6;
		protected System.Web.UI.WebControls.TextBox txtPass1;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel7;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel1;
		protected System.Web.UI.WebControls.TextBox OldPassword;
		protected System.Web.UI.WebControls.TextBox txtPass2;

		public frmChangePW()
		{
			SkinPart = "Standard";
		}

		private void Page_Load(object sender, System.EventArgs e)
		{
		}

		protected override void OnInit(EventArgs e)
		{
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
		private void InitializeComponent()
		{    
			this.SaveTextImageButton.Click += new System.EventHandler(this.SaveTextImageButton_Click);
			this.Load += new System.EventHandler(this.Page_Load);

		}

		/// <summary>
		/// Checks run in order and stop at the first failure, so only one message is shown. The old
		/// password is compared as typed, but both new entries are trimmed before they are compared
		/// and saved, so "abc " and "abc" count as a match.
		/// </summary>
		private void SaveTextImageButton_Click(object sender, System.EventArgs e)
		{
			RalveLia.Config.ConfigUser cu=null;
			cu=RalveLia.Config.ConfigUser.GetOne(Authentication.ActiveAccount.SiteID,Authentication.ActiveAccount.Username, false);

			if(cu==null)
				ResultFailure = string.Format(PageString("ErrorCouldNotLoad"),Authentication.ActiveAccount.Username);
			else if (cu.Password!=OldPassword.Text)
				ResultFailure = PageString("ErrorOldPWIncorrect");
			else if (txtPass1.Text.Trim().Length==0)
				ResultFailure = PageString("ErrorPWNeedsEntered");
			else if (txtPass1.Text.Trim()!=txtPass2.Text.Trim())
				ResultFailure = PageString("ErrorPWsNoMatch");
			else
			{
				// Any exception from setting the password or saving is reported as the
				// could-not-save message with the username filled in.
				try
				{
					cu.Password=txtPass1.Text.Trim();
					cu.Save();
					ResultSuccess = GlobalString(GLOBAL_SettingsSaved);
				}
				catch
				{
					ResultFailure = string.Format(PageString("ErrorCouldNotSave"),Authentication.ActiveAccount.Username);
				}
			}

		}
	}
}
