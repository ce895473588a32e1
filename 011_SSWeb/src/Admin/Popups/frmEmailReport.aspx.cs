/*
 * Email popup that sends the session's current report request to an address typed by the user.
 * OnInit wires the format list, the send button and the Load handler. Page_Load checks licensing,
 * fills the format list on the first request and warns when the SMTP settings are incomplete.
 * Clicking send runs DoSend, which checks both addresses and builds an EmailReportBase from the
 * form fields and the session request. It then either closes the popup or shows the error text.
 */
#region Using Directives
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Utility.Logging;
using EvbeDex.Common.Utilities.Text;
using EvbeDex.Web;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Email;
using SSWeb.HelperClasses.Licensing;
using SSWeb.HelperClasses.Reports;
using static SSWeb.HelperClasses.Strings.Client.Popups;
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
#endregion

namespace SSWeb.Admin.Popups
{
	public partial class frmEmailReport : CustomPage
	{
		#region Fields (2) 

		/// <summary>
		/// The ReportRequestInfo for the current session

		/// </summary>
		public ReportRequestInfo ReportRequestData
		{
			get
			{
				// Reads the request stored under the same session key that frmExportReport uses;
				// when none exists, a new empty ReportRequestInfo is stored so later reads in this
				// session return that same object.
				var masterReportRequestData = Session["ServerReportRequestInfo"] as ReportRequestInfo;
				if (masterReportRequestData == null)
				{
					Session["ServerReportRequestInfo"] = masterReportRequestData = new ReportRequestInfo();
				}
				return masterReportRequestData;
			}
		}
		#endregion Fields 

		#region Methods (7) 
		#region Constructors (1) 

		// OnInit
		/// <summary>
		/// OnInit events for this page

		/// </summary>
		/// <param name="e">Event Arguments</param>
		protected override void OnInit(EventArgs e)
		{
			// Handlers are attached before base.OnInit so they are in place for this request's
			// Load and postback event stages.
			lstEmailFormat.SelectedIndexChanged += lstEmailFormat_SelectedIndexChanged;
			btnSend.Click += btnSend_Click;
			Load += Page_Load;
			base.OnInit(e);
		}
		#endregion Constructors 

		#region Public Methods (1) 


		// DoSend
		public bool DoSend(out string errorText)
		{
			// Returns true only when the send completes without an exception; every false return
			// sets errorText to a display string and sends nothing.
			errorText = "";
			if (!Parser.VerifyEmail(txtTo.Text))
			{
				errorText = GlobalStrings.Error_InvalidEmail;
				return false;
			}
			// The configured sender address is checked again on every send, because Page_Load only
			// shows a warning and does not block the button.
			if (!Parser.VerifyEmail(AppConfigFile.Settings.FromEmailAddress))
			{
				errorText = HelperClasses.Strings.Client.Popups.frmEmailReport.Error_BadFromEmail;
				return false;
			}

			// EmailFormat comes from the list values added in Page_Load (0, 2 or 3), cast straight
			// to the enum; ShowCharts is false for formats 2 and 3 because the list handler clears
			// the checkbox.
			var emailReport = new EmailReportBase
			{
				ReportRequestData = ReportRequestData,
				ShowCharts = chkCharts.Checked,
				ToAddress = txtTo.Text,
				CcAddress = txtCC.Text,
				Subject = txtSubject.Text,
				Message = txtMessage.Text,
				EmailFormat = (ConfigScheduledReport.EmailFormats)int.Parse(lstEmailFormat.SelectedValue),
				ActiveAccount = Authentication.ActiveAccount,
				Renderer = new ServerReportRenderer()
			};

			try
			{
				emailReport.DoSend();
			}
			catch (Exception ex)
			{
				// The failure is logged twice, once as a message naming the recipient and once as
				// the exception itself, while the user sees only the generic send-failure text.
				Log.EmailReports.Add("Exception: Email failed to send to " + emailReport.ToAddress + ".  Actual exception was " + ex, EvbeDex.Common.Logging.LogLevels.Error);
				Log.EmailReports.AddException(ex, EvbeDex.Common.Logging.LogLevels.Error);
				errorText = GlobalStrings.Error_SendFailed;
				return false;
			}
			return true;
		}
		#endregion Public Methods 

		#region Event Handlers (3) 


		// btnSend_Click
		private void btnSend_Click(object sender, EventArgs e)
		{
			string errorText;
			if (DoSend(out errorText))
			{
				// On success the popup closes itself through client script; on failure it stays
				// open and shows the error.
				ScriptManager.RegisterStartupScript(Page, GetType(), "OkWindow", "ClosePopup();", true);
			}
			else
			{
				ResultFailure = errorText;
			}
		}

		// lstEmailFormat_SelectedIndexChanged
		private void lstEmailFormat_SelectedIndexChanged(object sender, EventArgs e)
		{
			// Charts are offered only for the HTML-only format (value 0); for the PDF and CSV
			// formats the box is hidden and unchecked, so DoSend does not request charts.
			if (lstEmailFormat.SelectedValue == "0")
				chkCharts.Visible = true;
			else
			{
				chkCharts.Visible = false;
				chkCharts.Checked = false;
			}
		}

		// Page_Load
		protected void Page_Load(object sender, EventArgs e)
		{
			Title = GlobalStrings.Email;

			#region Licensing Check

			// The page is only usable on the NonCommercial edition or with a license limited to
			// one site; otherwise the user is redirected to the application's Default.aspx.
			if (LicensingHelper.Edition != EvbeDex.Common.Licensing.Models.EditionType.NonCommercial && LicensingHelper.ProductLicense.MaxSites != 1)
				Response.Redirect(WebPath.VirtualAppPath + "Default.aspx");

			#endregion Licensing Check

			if (!IsPostBack)
			{
				// The values 0, 2 and 3 are what DoSend later parses into the email format; items
				// are added only on the first request.
				lstEmailFormat.Items.Add(GlobalStrings.EmailFormatHtml, 0);
				lstEmailFormat.Items.Add(GlobalStrings.EmailFormatHtmlPlusPdf, 2);
				lstEmailFormat.Items.Add(GlobalStrings.EmailFormatHtmlPlusCsv, 3);

				// Check settings to see if appropriate values are there before user tries to send an email
				ConfigSettings settings = AppConfigFile.Settings;
				// A missing SMTP server, an invalid from address, or a from address equal to this
				// fixed literal shows a warning; the send button stays active and DoSend repeats
				// the address check.
				if (!settings.DefaultSMTPServer.HasValue() || !Parser.VerifyEmail(settings.FromEmailAddress) || settings.FromEmailAddress.EqualsInvariant("someone@yourdomain.com"))
				{
					ResultFailure = GlobalStrings.NoSMTPSettingsMessage;
					return;
				}
			}
		}
		#endregion Event Handlers 
		#endregion Methods 
	}
}
