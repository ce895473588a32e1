/*
 * Edits one notification profile: its name, its email, SMS and MSN addresses, and which of these
 * channels, plus popups, are on. OnInit loads the profile named by the "edit" query value for the
 * current user and access level, or keeps a new empty one. Page_Load copies it into the controls
 * on first load. Save validates the form, copies the controls back, saves and returns to the
 * profile list.
 */
using System;
using SSWeb.HelperClasses;
using RalveLia.Config.Events;
using System.IO;
using EvbeDex.Web;

using EvbeDex.Common.Licensing;

namespace SSWeb.Alerts
{
	public partial class frmAlertProfile : CustomPage
	{
		/// <summary>
		/// Replaced in OnInit by the stored profile when "edit" is present; otherwise a new empty
		/// profile is saved.
		/// </summary>
		public EventProfileEntity TheProfile = new EventProfileEntity();
	
		protected override void OnInit(EventArgs e)
		{
			btnSave.Click += new EventHandler(btnSave_Click);
			btnCancel.Click += new EventHandler(btnCancel_Click);
			base.OnInit(e);
			if (!EventAccessHelper.VerifyAccess())
				Response.Redirect(EvbeDex.Web.WebPath.VirtualAppPath + "Default.aspx");
			if (Global.CurrentUser == null)
				Response.Redirect(EvbeDex.Web.WebPath.VirtualAppPath + "Default.aspx");
			// The profile is loaded during OnInit so it is ready for both Page_Load and the save
			// handler.
			if (Request.QueryString["edit"] != null)
				TheProfile = EventProfileHandler.Get(Global.CurrentUser, EventAccessHelper.AccessLevel, Request.QueryString["edit"]);


		}

		protected void Page_Load(object sender, System.EventArgs e)
		{
			base.Title = GlobalStrings.NotificationProfiles;
			if (!IsPostBack)
			{
				if (TheProfile != null)
				{
					// A default profile's name is a resource key, so it is shown localized and
					// cannot be edited.
					if (TheProfile.IsDefaultProfile)
					{
						txtProfileName.ReadOnly = true;
						txtProfileName.Text = this.GlobalString(TheProfile.ProfileName);
					}
					else
						txtProfileName.Text = TheProfile.ProfileName;
					txtEmail.Text = TheProfile.EmailAddress;
					txtSMS.Text = TheProfile.SmsAddress;
					txtMSN.Text = TheProfile.MsnAddress;
					chkPopup.Checked = TheProfile.DoPopup;
					txtEmail.Checked = TheProfile.DoEmail;
					txtSMS.Checked = TheProfile.DoSms;
					txtMSN.Checked = TheProfile.DoMsn;
				}
			}
		}

		protected void btnCancel_Click(object sender, EventArgs e)
		{
			Response.Redirect(EvbeDex.Web.WebPath.VirtualAppPath + "Alerts/frmAlertProfiles.aspx" + EventAccessHelper.GetAccessQueryString("?"));
		}

		protected void btnSave_Click(object sender, EventArgs e)
		{
			if (!ValidateSettings())
				return;
			// A name of only spaces counts as empty; the check is skipped when the name control is
			// hidden.
			if (txtProfileName.Text.Trim() == "" && txtProfileName.Visible)
			{
				ResultFailure = Strings.Alerts.frmAlertProfile.NoProfileName;
				return;
			}

			if (TheProfile == null)
				TheProfile = new EventProfileEntity() { IsDefaultProfile = false };
			TheProfile.EmailAddress = txtEmail.Text;
			TheProfile.SmsAddress = txtSMS.Text;
			TheProfile.MsnAddress = txtMSN.Text;
			TheProfile.DoPopup = chkPopup.Checked;
			TheProfile.DoEmail = txtEmail.Checked;
			TheProfile.DoSms = txtSMS.Checked;
			TheProfile.DoMsn = txtMSN.Checked;
			// A default profile always keeps its fixed resource-key name, whatever text the name
			// box holds.
			TheProfile.ProfileName = (!TheProfile.IsDefaultProfile ? txtProfileName.Text : "@DefaultNotificationProfile");

			TheProfile.Save(Global.CurrentUser, EventAccessHelper.AccessLevel);
			Response.Redirect(Path.Combine(EvbeDex.Web.WebPath.VirtualAppPath, "Alerts/frmAlertProfiles.aspx" + EventAccessHelper.GetAccessQueryString("?")));
		}
	}
}
