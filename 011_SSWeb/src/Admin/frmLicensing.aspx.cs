/*
 * Drives the licensing admin page through its views: the free-version table, the paid-license
 * summary, step 1 (key entry) and step 2 (e-mail and password), plus a success banner. Each button
 * handler calls HideAll and then turns one view back on, so only one view shows at a time. Every
 * activation attempt runs through Activate, which calls ActivationHelper and then either redraws
 * the intro view or turns the failure code into ErrorText. For leased licenses the last activation
 * outcome is written to AppConfigFile.Settings.LastActivationResult, and ShowIntroPage reads it
 * back on a later visit.
 */
namespace SSWeb.Admin {
	using System;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using EvbeDex.Licensing;
	using System.Text;
	using SSWeb.HelperClasses.Licensing;
	using SSWeb.HelperClasses;
	using System.Reflection;
	using RalveLia.Config;


	public class frmLicensing : CustomPage {
		protected EvbeDex.Web.Controls.CustomPageTitle Custompagetitle2;
		protected SSWeb.Skins._controls.SkinTextImageButton ActivateImageButton;
		protected System.Web.UI.WebControls.Literal FreeVersionInfo;
		protected SSWeb.Skins._controls.SkinTextImageButton ReactivateImageButton;
		protected System.Web.UI.WebControls.Label lblLicenseKey;
		protected System.Web.UI.WebControls.Label lblStatus;
		protected System.Web.UI.WebControls.Label lblLimits;
		protected System.Web.UI.WebControls.TextBox txtLKey;
		protected System.Web.UI.WebControls.TextBox txtEAddress;
		protected System.Web.UI.WebControls.TextBox txtPassword;
		protected System.Web.UI.HtmlControls.HtmlTable ShowLicenseFreeVersionTable;
		protected System.Web.UI.HtmlControls.HtmlTable ShowLicensePaidVersionTable;
		protected System.Web.UI.HtmlControls.HtmlTable ActivateNowTable;
		protected SSWeb.Skins._controls.SkinTextImageButton ActivateNowCancelButton;
		protected System.Web.UI.WebControls.Literal ActivateSuccessfullyMessage;
		protected EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel1;
		protected EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel2;
		protected EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel3;
		protected EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel4;
		protected EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel5;
		protected EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel6;
		protected EvbeDex.Web.Controls.GlobalizedLabel GlobalizedLabel7;
		protected EvbeDex.Web.Controls.GlobalizedLabel GLOBALIZEDLABEL1;
		protected EvbeDex.Web.Controls.GlobalizedLabel GLOBALIZEDLABEL2;
		protected EvbeDex.Web.Controls.GlobalizedLabel GLOBALIZEDLABEL3;
		protected EvbeDex.Web.Controls.GlobalizedLabel GLOBALIZEDLABEL5;
		protected EvbeDex.Web.Controls.GlobalizedLabel GLOBALIZEDLABEL6;
		protected EvbeDex.Web.Controls.GlobalizedLabel GLOBALIZEDLABEL7;
		protected SSWeb.Skins._controls.SkinTextImageButton EnterNewKeyButton;
		protected SSWeb.Skins._controls.IconBarSeparator Iconbarseparator2;
		protected SSWeb.Skins._controls.SkinTextImageButton Skintextimagebutton1;
		protected SSWeb.Skins._controls.SkinTextImageButton Skintextimagebutton2;
		protected SSWeb.Skins._controls.SkinTextImageButton GoToStep2Button;
		protected System.Web.UI.HtmlControls.HtmlTable ActivateNowTableStep2;
		protected SSWeb.Skins._controls.SkinTextImageButton BackToStep1Button;
		protected SSWeb.Skins._controls.IconBarSeparator Iconbarseparator1;
		protected SSWeb.Skins._controls.SkinTextImageButton ActivateNowButton;
		protected SSWeb.Skins._controls.SkinTextImageButton CancelButton;
		protected EvbeDex.Web.Controls.GlobalizedLabel Globalizedlabel4;
		protected System.Web.UI.WebControls.Label lblLicenseType;
		protected System.Web.UI.HtmlControls.HtmlTableRow ActivatedSuccessfully;

		public frmLicensing() {
			SkinPart = "SystemAdmin";
		}


		private void Page_Load(object sender, System.EventArgs e) {
			// Runs on every request, postbacks included, and fills the {0} placeholder of the
			// localized free-version intro with the vendor site link.
			FreeVersionInfo.Text = string.Format(PageString("FreeVersionIntro"), "http://www.vendor.example");
			if (!IsPostBack) {
				// Doing this here lets us allow the user to compare licensing options BEFORE
				// advancing to the stats site
				if (!AppConfigFile.Settings.LicensingScreenShown
					&& Request.QueryString["fromdefault"] != null
					&& Request.QueryString["fromdefault"] == "true") {
					// The settings are read into a local, changed, and assigned back through the
					// Settings setter; the same pattern is used wherever this page changes
					// LastActivationResult.
					ConfigSettings settings = AppConfigFile.Settings;
					settings.LicensingScreenShown = true;
					AppConfigFile.Settings = settings;
				}

				HideAll();
				ShowIntroPage();
			}
		}


		/// <summary>
		/// Hides all of the possible views. Does not take any database access or move
		/// to different view. This method is called when a view shift is desired.
		/// </summary>
		private void HideAll() {
			ShowLicenseFreeVersionTable.Visible = false;
			ShowLicensePaidVersionTable.Visible = false;
			ActivateNowTable.Visible = false;
			ActivatedSuccessfully.Visible = false;
			ActivateNowTableStep2.Visible = false;
		}


		/// <summary>
		/// Shows the intro page to the user.
		/// </summary>
		private void ShowIntroPage() {
			if (Licensing.CurrentLicenseKey == null
				|| Licensing.CurrentLicenseKey == ""
				|| Licensing.CurrentLicenseKey == Licensing.FreeKey
				|| Licensing.ProductLicense == null
				|| (Licensing.ProductLicense.MasterVersion != "*" && Licensing.ProductLicense.MasterVersion
					!= Assembly.GetExecutingAssembly().GetName().Version.ToString(1))) {
				ShowLicenseFreeVersionTable.Visible = true;
			} else {
				ShowLicensePaidVersionTable.Visible = true;
				CalcLicenseData();
				// Only allow the ability to change keys if the key type allows the changing of the key (like a Leased key)
				if (Licensing.ProductLicense.LicensePurchaseType != LicensePurchaseType.Leased) {
					ReactivateImageButton.Visible = false;
				} else {
					var settings = AppConfigFile.Settings;
					// Activate stores "Success" or the failure text here for leased keys, so a
					// stored failure is shown again each time the intro view is drawn.
					if (settings.LastActivationResult.Length > 0 && settings.LastActivationResult != "Success") {
						ErrorText = settings.LastActivationResult;
					}

					ReactivateImageButton.Visible = true;
				}
			}
		}


		#region Web Form Designer generated code
		/// <summary>
		/// InitializeComponent runs before base.OnInit, so the click handlers and Page_Load are
		/// wired before the page raises its Load event.
		/// </summary>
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
			ActivateImageButton.Click += new System.EventHandler(ActivateImageButton_Click);
			EnterNewKeyButton.Click += new System.EventHandler(EnterNewKeyButton_Click);
			ReactivateImageButton.Click += new System.EventHandler(ReactivateImageButton_Click);
			GoToStep2Button.Click += new System.EventHandler(GoToStep2Button_Click);
			ActivateNowCancelButton.Click += new System.EventHandler(ActivateNowCancelButton_Click);
			BackToStep1Button.Click += new System.EventHandler(BackToStep1Button_Click);
			ActivateNowButton.Click += new System.EventHandler(ActivateNowGoButton_Click);
			CancelButton.Click += new System.EventHandler(ActivateNowCancelButton_Click);
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion


		#region Activation Handlers
		/// <summary>
		/// Goes back to the step 1 view; txtLKey keeps whatever key was typed.
		/// </summary>
		private void BackToStep1Button_Click(object sender, System.EventArgs e) {
			HideAll();
			ActivateNowTable.Visible = true;
			ResultSuccess = "";
			ErrorText = "";
		}
		private void GoToStep2Button_Click(object sender, System.EventArgs e) {
			// Letters o and O are replaced by zero after trimming, so " AbCo-12 " is checked as
			// "AbC0-12".
			txtLKey.Text = txtLKey.Text.Trim().Replace('o', '0').Replace('O', '0');

			// An invalid key sets ResultFailure and changes no view.
			if (!License.VerifyLicenseKey(txtLKey.Text)) {
				ResultFailure = PageString("ActivationErrorLicenseKeyInvalid");
			} else {
				LicenseInfo li = new LicenseInfo();
				li.GetLicenseInformation(UrlHelper.ActivationUrl, txtLKey.Text);
				// Do not allow service licenses to not know their expiration or type, as that makes no sense
				if (li.purchaseType == LicensePurchaseType.Leased || li.purchaseType == LicensePurchaseType.Trial) {
					// Leased and trial keys skip step 2 and activate with the e-mail and password
					// boxes as they currently stand.
					Activate();
				} else {
					HideAll();
					ActivateNowTableStep2.Visible = true;
					ResultSuccess = "";
					ErrorText = "";
				}
			}
		}
		private void ActivateImageButton_Click(object sender, System.EventArgs e) {
			HideAll();
			ActivateNowTable.Visible = true;
			ResultSuccess = "";
			ErrorText = "";
		}
		/// <summary>
		/// Fills in the current key unless it is empty or the free key, then tries activation at
		/// once without showing step 2 first.
		/// </summary>
		private void ReactivateImageButton_Click(object sender, System.EventArgs e) {
			HideAll();
			ActivateNowTable.Visible = true;
			if (Licensing.CurrentLicenseKey != null
				&& Licensing.CurrentLicenseKey != ""
				&& Licensing.CurrentLicenseKey != Licensing.FreeKey) {
				txtLKey.Text = Licensing.CurrentLicenseKey;
			}
			ResultSuccess = "";
			ErrorText = "";
			Activate();
		}
		#endregion


		#region Utility Functions
		/// <summary>
		/// Builds the HTML summary for lblLimits; if the license is not activated, the builder
		/// stays empty and the limits text is cleared. A license limit of -1 means unlimited.
		/// Because ErrorText is assigned in order, a site-limit warning replaces a server-limit
		/// warning, and TrialExpired replaces both.
		/// </summary>
		private void CalcLicenseData() {
			ErrorText = "";
			StringBuilder sb = new StringBuilder();
			lblLicenseKey.Text = Licensing.CurrentLicenseKey;
			if (Licensing.IsLicenseActivated) {
				string numservers = "0";
				string numsites = "0";
				int numservercount;
				int numsitecount;
				// If ConfigServer.GetAll throws, the count stays "0" and no warning is set; the
				// site count below works the same way.
				try {
					numservercount = ConfigServer.GetAll().Length;
					// For example, ServerLicenses 2 with 3 configured servers gives "<font
					// color=red>3</font>" and the TooManyServers error.
					if (Licensing.ProductLicense.ServerLicenses != -1 && Licensing.ProductLicense.ServerLicenses < numservercount) {
						numservers = "<font color=red>" + numservercount.ToString("N0") + "</font>";
						ErrorText = PageString("TooManyServers");
					} else numservers = numservercount.ToString("N0");
				} catch {
				}
				try {
					numsitecount = ConfigSite.GetAll().Length;
					if (Licensing.ProductLicense.SiteLicenses != -1 && Licensing.ProductLicense.SiteLicenses < numsitecount) {
						numsites = "<font color=red>" + numsitecount.ToString("N0") + "</font>";
						ErrorText = PageString("TooManySites");
					} else numsites = numsitecount.ToString("N0");
				} catch {
				}
				lblStatus.Text = PageString("StatusActive");
				// An unexpired beta build shows the Beta label whatever the purchase type.
				if (Licensing.BetaVersion && DateTime.Now <= Licensing.BetaExpiration) lblLicenseType.Text = GlobalString("@Beta");
				else {
					switch (Licensing.ProductLicense.LicensePurchaseType) {
						case LicensePurchaseType.Leased: lblLicenseType.Text = PageString("Leased"); break;
						case LicensePurchaseType.Purchased: lblLicenseType.Text = PageString("Purchased"); break;
						default: lblLicenseType.Text = PageString("Trial"); break;
					}
				}

				// An expiration date equal to DateTime.MaxValue.Date means no expiry, and no
				// expiry lines are printed. Otherwise, non-leased keys get the TrialKey line, a
				// future date is shown plainly, and a past date is shown in red with TrialExpired.
				if (Licensing.ProductLicense.ExpirationDate.Date != DateTime.MaxValue.Date) {
					if (Licensing.ProductLicense.LicensePurchaseType != LicensePurchaseType.Leased)
						sb.AppendFormat("{0}<br>", PageString("TrialKey"));
					if (Licensing.ProductLicense.ExpirationDate.Date == DateTime.MaxValue.Date)
						sb.AppendFormat(PageString("Expires"), PageString("Never"));
					else if (Licensing.ProductLicense.ExpirationDate > DateTime.Now)
						sb.AppendFormat(PageString("Expires"), Licensing.ProductLicense.ExpirationDate.ToString("d"));
					else {
						ErrorText = PageString("TrialExpired");
						sb.AppendFormat(PageString("Expires"), "<font color=red>" + Licensing.ProductLicense.ExpirationDate.ToString("d") + "</font>");
					}
					sb.Append("<br>");
				}
				sb.AppendFormat(PageString("Product") + "<br>", Licensing.ProductLicense.ProductName);
				sb.AppendFormat(PageString("Version") + "<br>", Licensing.ProductLicense.ProductVersion);
				// The Servers and Sites strings take the limit as {0} and the current count as
				// {1}; Users takes only the limit.
				if (Licensing.ProductLicense.ServerLicenses == -1) sb.AppendFormat(PageString("Servers") + "<br>", PageString("Unlimited"), numservers);
				else sb.AppendFormat(PageString("Servers") + "<br>", Licensing.ProductLicense.ServerLicenses.ToString("N0"), numservers);
				if (Licensing.ProductLicense.SiteLicenses == -1) sb.AppendFormat(PageString("Sites") + "<br>", PageString("Unlimited"), numsites);
				else sb.AppendFormat(PageString("Sites") + "<br>", Licensing.ProductLicense.SiteLicenses.ToString("N0"), numsites);
				if (Licensing.ProductLicense.UserLicenses == -1) sb.AppendFormat(PageString("Users") + "<br>", PageString("Unlimited"));
				else sb.AppendFormat(PageString("Users") + "<br>", Licensing.ProductLicense.UserLicenses.ToString("N0"));
			}
			lblLimits.Text = sb.ToString();
		}
		/// <summary>
		/// ActivationHelper.Activate reports success as its return value; on failure, debug holds a
		/// page-string key. On success the intro view is redrawn from the new license, the skin is
		/// reloaded, and the local host is added as a server.
		/// </summary>
		private void Activate() {
			string debug = "";
			ActivationResult result = null;
			if (ActivationHelper.Activate(txtLKey.Text.Trim(), txtEAddress.Text.Trim(), txtPassword.Text.Trim(), out debug, out result)) {
				HideAll();
				ShowIntroPage();
				// The banner is turned on after ShowIntroPage, because HideAll hides it.
				ActivatedSuccessfully.Visible = true;

				// Display right message depending on the functionality key
				if (result.LicenseData.FunctionalityKey == "PRO")
					ActivateSuccessfullyMessage.Text = PageString("ActivatedSuccessfullyPro");
				else
					ActivateSuccessfullyMessage.Text = PageString("ActivatedSuccessfullyEnt");

				// Only allow the ability to change keys if the key type allows the changing of the key (like a Leased key)
				if (Licensing.ProductLicense.LicensePurchaseType == LicensePurchaseType.Leased) {
					var settings = AppConfigFile.Settings;
					settings.LastActivationResult = "Success";
					AppConfigFile.Settings = settings;
				}

				Global.LoadSkin();
				ConfigServer.AddLocalHost();
			} else {
				// Just show what the user will understand
				if (debug == "ActivationErrorOther")
					ErrorText = string.Format(PageString(debug), result.ResultMessage);
				else
					ErrorText = PageString(debug);

				// This checks the purchase type of the license loaded now, not of the key just
				// tried.
				if (Licensing.ProductLicense.LicensePurchaseType == LicensePurchaseType.Leased) {
					var settings = AppConfigFile.Settings;
					settings.LastActivationResult = ErrorText;
					AppConfigFile.Settings = settings;
				}
			}
		}

		/// <summary>
		/// Checks are made in order (key, then e-mail, then password), and only the first failure
		/// is reported.
		/// </summary>
		private void ActivateNowGoButton_Click(object sender, System.EventArgs e) {
			txtLKey.Text = txtLKey.Text.Trim().Replace("o", "0").Replace("O", "0");
			if (!License.VerifyLicenseKey(txtLKey.Text)) {
				ErrorText = PageString("ActivationErrorNoLicenseKey");
			} else if (txtEAddress.Text.Trim().Length == 0) {
				ErrorText = PageString("ActivationErrorNoEmail");
			} else if (txtPassword.Text.Trim().Length == 0) {
				ErrorText = PageString("ActivationErrorNoPW");
			} else {
				Activate();
			}
		}
		/// <summary>
		/// Wired to both CancelButton and ActivateNowCancelButton; it clears the failure text and
		/// redraws the intro view.
		/// </summary>
		private void ActivateNowCancelButton_Click(object sender, System.EventArgs e) {
			ResultFailure = "";
			HideAll();
			ShowIntroPage();
		}
		private void EnterNewKeyButton_Click(object sender, System.EventArgs e) {
			HideAll();
			ActivateNowTable.Visible = true;
			ResultSuccess = "";
			ErrorText = "";
		}
		#endregion
	}
}
