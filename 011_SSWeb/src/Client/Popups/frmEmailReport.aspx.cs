/*
 * Lets a user email the report held in session to typed To and CC addresses, in a chosen format.
 * First load fills the format list and hides the format and chart choices when a Requestor is
 * passed. It also warns when neither the site nor the application config has a usable SMTP server
 * and sender address. Send validates the page, then DoSend checks the addresses and hands the form
 * values and session report data to EmailReportBase, which does the sending. Failures are logged
 * and shown; success closes the popup through client script.
 */
#region Using Directives

using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Utility.Logging;
using SSWeb.HelperClasses;
using Reports = SSWeb.HelperClasses.Reports;
using SSWeb.HelperClasses.Email;
using SSWeb.HelperClasses.Licensing;
using EvbeDex.Common.Utilities.Text;
using System;
using System.Web.UI.WebControls;
using System.Web.UI;
using EvbeDex.Web.Controls;
using EvbeDex.HyperControls;
using EvbeDex.Common.Licensing.Models;

#endregion

namespace SSWeb.Client.Popups
{
	public class frmEmailReport : HelperClasses.CustomPage
	{
		#region Controls

		protected ButtonBarIcon btnCancel;
		protected ButtonBarIcon btnSend;
		protected UpdatePanel Update1;
		protected TextSetting txtTo;
		protected TextSetting txtCC;
		protected TextSetting txtSubject;
		protected DropDownSetting lstEmailFormat;
		protected CheckBoxSetting chkCharts;
		protected MultiLineTextSetting txtMessage;

		#endregion

		#region Properties, new parameters

		private string _requestor;

		/// <summary>
		/// Cached on first read; a missing Requestor becomes an empty string, which keeps the
		/// format and chart options visible.
		/// </summary>
		private string Requestor => _requestor ?? (_requestor = Request.QueryString["Requestor"] ?? "");

		private string ReportId => ReportRequestData.TheReportSettings.ReportItemId;

		#region ReportRequestData

		/// <summary>
		/// Stored in session under a fixed key, so a first read with nothing stored creates and
		/// stores an empty request info; ReportId reads its settings from this object.
		/// </summary>
		public Reports.ReportRequestInfo ReportRequestData
		{
			get
			{
				if (Session["ClientReportRequestInfo"] == null)
				{
					Session["ClientReportRequestInfo"] = new Reports.ReportRequestInfo();
				}

				return (Reports.ReportRequestInfo)Session["ClientReportRequestInfo"];
			}
			set => Session["ClientReportRequestInfo"] = value;
		}

		#endregion

		#endregion

		#region Form events

		protected override void OnInit(EventArgs e)
		{
			lstEmailFormat.SelectedIndexChanged += lstEmailFormat_SelectedIndexChanged;
			btnSend.Click += btnSend_Click;
			Load += Page_Load;
			base.OnInit(e);
		}

		protected void Page_Load(object sender, EventArgs e)
		{
			Title = GlobalStrings.Email;

			// Any edition other than Professional is redirected away unless the license allows
			// exactly one site.
			if (LicensingHelper.Edition != EditionType.Professional && LicensingHelper.ProductLicense.MaxSites != 1)
				Response.Redirect("~/Default.aspx");

			if (!IsPostBack)
			{
				// DoSend parses these values and casts them to the email format enum, so each must
				// match one of its values.
				lstEmailFormat.Items.Add(new ListItem(GlobalStrings.EmailFormatHtml, "0"));
				lstEmailFormat.Items.Add(new ListItem(GlobalStrings.EmailFormatHtmlPlusPdf, "2"));
				lstEmailFormat.Items.Add(new ListItem(GlobalStrings.EmailFormatHtmlPlusCsv, "3"));

                if(Requestor.HasValue())
                {
                    lstEmailFormat.Visible = false;
                    chkCharts.Visible = false;
                }

				var siteSettings = ConfigSiteSettings.GetOne(Authentication.ActiveAccount.SiteID);
				var appSettings = AppConfigFile.Settings;
				// The site's settings are accepted when they have a server and a valid sender
				// address that isn't the sample placeholder. Only if they fail are the
				// application-wide defaults checked, and the warning shows when both fail; it only
				// warns and does not block sending.
				if (!siteSettings.SMTPServer.HasValue()
					|| !siteSettings.EmailReportFromAddress.VerifyEmailNoExceptions()
					|| siteSettings.EmailReportFromAddress.EqualsInvariant("someone@yourdomain.com"))
				{
					if (!appSettings.DefaultSMTPServer.HasValue()
						|| !appSettings.FromEmailAddress.VerifyEmailNoExceptions()
						|| appSettings.FromEmailAddress.EqualsInvariant("someone@yourdomain.com"))
					{
						ResultFailure = GlobalStrings.NoSMTPSettingsMessage;
					}
				}
			}
		}

		private void btnSend_Click(object sender, EventArgs e)
		{
			Log.EmailReports.Add(string.Format("Attempting to send manual e-mail report to: {0}", txtTo.Text), EvbeDex.Common.Logging.LogLevels.Normal);
			// Page validation runs first; the address checks happen later, inside DoSend.
			if (!ValidateSettingsAndResize())
				return;

			string errorText;
			if (!DoSend(out errorText))
			{
				Log.EmailReports.Add($"Unable to send email report!", EvbeDex.Common.Logging.LogLevels.Critical);
				Log.EmailReports.Add(errorText, EvbeDex.Common.Logging.LogLevels.Critical);
				ResultFailure = errorText;
				return;
			}

			ScriptManager.RegisterStartupScript(Page, GetType(), "OkWindow", "ClosePopup();", true);
		}

		private void lstEmailFormat_SelectedIndexChanged(object sender, EventArgs e)
		{
			// Charts are offered only for plain HTML ("0"); any other format also clears the
			// check, so no charts are sent.
			if (lstEmailFormat.SelectedValue == "0")
				chkCharts.Visible = true;
			else
			{
				chkCharts.Visible = false;
				chkCharts.Checked = false;
			}
		}

		#endregion

		public bool DoSend(out string errorText)
		{
			var currentUser = Authentication.CurrentUser;
			var currentSite = ConfigSite.GetOne(currentUser.SiteID);

			// Checked before the sender is built; on failure the text also goes to ResultFailure
			// here, ahead of the caller.
			if (!ValidateInput(out errorText))
			{
				Log.EmailReports.Add(string.Format("ERROR: Invalid inputs provided for email report!"), EvbeDex.Common.Logging.LogLevels.Critical);
				Log.EmailReports.Add(errorText, EvbeDex.Common.Logging.LogLevels.Critical);
				ResultFailure = errorText;
				return false;
			}

			var emailSender = new EmailReportBase
			{
				ShowCharts = chkCharts.Checked,
				ToAddress = txtTo.Text,
				CcAddress = txtCC.Text,
				Subject = txtSubject.Text,
				Message = txtMessage.Text,
				EmailFormat = (ConfigScheduledReport.EmailFormats) int.Parse(lstEmailFormat.SelectedValue),
				ReportRequestData = ReportRequestData,
				ActiveAccount = Authentication.ActiveAccount,
				CurrentUser = currentUser,
				CurrentSite = currentSite,
				Renderer = new HelperClasses.Reports.ReportRenderer(currentUser, currentSite)
			};

			// For interactive reports the question text is looked up from the report id with "INT"
			// replaced, e.g. "INTSales" becomes "@QuerySales".
			if (ReportRequestData.ReportType == Reports.ReportTypes.Interactive)
				emailSender.Question = GlobalString(ReportId.Replace("INT", "@Query"));

			// A false return and a thrown exception both give the same user text; only the
			// exception path logs details.
			try
			{
				if (!emailSender.DoSend())
				{
					errorText = GlobalStrings.Error_SendFailed;
					return false;
				}
			}
			catch (Exception ex)
			{
				Log.EmailReports.Add("Exception: Email failed to send to " + emailSender.ToAddress + ".  Actual exception was " + ex, EvbeDex.Common.Logging.LogLevels.Critical);
				Log.EmailReports.AddException(ex, EvbeDex.Common.Logging.LogLevels.Critical);
				errorText = GlobalStrings.Error_SendFailed;
				return false;
			}

			return true;
		}

		private bool ValidateInput(out string errorText)
		{
			errorText = "";
			var validTo = false;

			// Addresses may be separated by commas or semicolons and empty pieces are skipped, so
			// "a, ,b" counts as two; the first invalid one stops validation.
			foreach (var t in txtTo.Text.Split(',', ';'))
			{
				var tempAddr = t.Trim();
				if (tempAddr.Length > 0)
				{
					if (!tempAddr.VerifyEmail())
					{
						errorText = GlobalStrings.Error_InvalidEmail;
						return false;
					}
					validTo = true;
				}
			}

			foreach (var t in txtCC.Text.Split(',', ';'))
			{
				var tempAddr = t.Trim();
				if ((tempAddr.Length > 0) && (!(tempAddr.VerifyEmail())))
				{
					errorText = GlobalStrings.Error_InvalidEmailCC;
					return false;
				}
			}

			// At least one non-empty To address is required, while CC may be left empty.
			if (!validTo)
			{
				errorText = GlobalStrings.Error_InvalidEmail;
				return false;
			}

			return true;
		}
	}
}
