/*
 * Shows a highlighted license notification box, and only to a logged-in system admin. Render asks
 * GetNotificationInfo for text. A free version is handled by GetFreeVersionNotification; otherwise
 * the license purchase type picks the lease or trial check. Other purchase types produce no
 * notification. WriteNotification runs only when the chosen check returns true, so nothing is
 * written otherwise, and exceptions at both levels are swallowed.
 */
using System;
using System.Web.UI;
using System.Text;
using EvbeDex.Web;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Licensing;
using EvbeDex.Licensing;
using System.Globalization;
using RalveLia.Config;

namespace SSWeb.Skins._controls
{
	/// <summary>
	/// Summary description for SidebarNotification
	/// </summary>
	public class SidebarNotification : System.Web.UI.WebControls.WebControl
	{
		protected string PageString(string ID)
		{
			return SidebarCommon.GlobalString("Skins._controls.SidebarNotification_" + ID);
		}

		protected override void Render(HtmlTextWriter output)
		{
			try
			{
				if (Authentication.SystemAdminLoggedIn)
				{
					string notficationText = "";
					
					// WriteNotification writes straight to output; when the check returns false
					// the control renders nothing at all.
					if (this.GetNotificationInfo(out notficationText))
						this.WriteNotification(notficationText, output);
				}
			}
			catch
			{
				// Don't tell the user about the error
			}
			
		}

		private void WriteNotification(string notificationText, HtmlTextWriter output)
		{
			StringBuilder sb = new StringBuilder();
			sb.Append(SidebarCommon.GetPreTextHilite(PageString("Header")));
			sb.Append("<table class=\"lbitemhilite\" cellpadding=\"2\" cellspacing=\"0\" width=\"100%\">");

			// The notification text is inserted without HTML encoding.
			sb.AppendFormat("<tr><td class=\"lbitemhilite\" >{0}</td></tr>", notificationText);

			sb.Append("</table>");
			sb.Append(SidebarCommon.GetPostText());
						
			output.Write(sb.ToString());
		}

		private bool GetNotificationInfo(out string notificationText)
		{
			bool retVal = false;
			notificationText = "";

			try
			{
				if (Licensing.IsFreeVersion)
					return this.GetFreeVersionNotification(out notificationText);
				else
				{
					// Purchase types other than Lease and Trial match no case and fall through to
					// return retVal, which is still false.
					switch (Licensing.ProductLicense.LicensePurchaseType)
					{
						case LicensePurchaseType.Lease:
							return this.GetLeaseNotification(out notificationText);
						case LicensePurchaseType.Trial:
							return this.GetTrialNotification(out notificationText);
					}
				}
			}
			catch
			{
				// Don't tell the user about the error
			}
			return retVal;
		}


		private bool GetTrialNotification(out string notificationText)
		{
			DateTime expDate = Licensing.ProductLicense.ExpirationDate;
			// A trial license always produces a notification, with the date shown as abbreviated
			// month, two-digit day and four-digit year in the current culture.
			notificationText = string.Format("The trial license will expire on {0}.", expDate.ToString("MMM dd, yyyy"));
			return true;
		}

		private bool GetLeaseNotification(out string notificationText)
		{
			DateTime expDate = Licensing.ProductLicense.ExpirationDate;
			// The lease notice appears once expiration is less than two days away, including dates
			// already past; e.g. expiring in one day gives true, in three days false.
			if (expDate < DateTime.Now.AddDays(2))
			{
				notificationText = string.Format("The lease is set to expire on {0}.  See your leasing provider for help reactivating your lease.", expDate.ToString("MMM dd, yyyy"));
				return true;
			}
			else
			{
				notificationText = "";
				return false;
			}
		}

		/// <summary>
		/// Uses the ExpirationNotification setting as a record of the form "KEY date" to remember
		/// that a key's expiry was already found. A matching record means notify without contacting
		/// the activation server. A record for another key is cleared. With no record, the server
		/// is asked about the key, and a lease or trial found expired gets a new record.
		/// </summary>
		private bool GetFreeVersionNotification(out string notificationText)
		{
			ConfigSettings cs = AppConfigFile.Settings;
			string CurrentLicenseKey = Licensing.CurrentLicenseKey;
			bool retVal = false;
			notificationText = "";

			// A key that fails local verification ends the check with no notification and no
			// settings change.
			if (!License.VerifyLicenseKey(CurrentLicenseKey))
				return false;

			// Check if this license was already notified
			string data = cs.ExpirationNotification;
			// The record is split at its first space; a record without any space yields no
			// notification.
			if (data.Length > 0)
			{
				// Parse data
				int pos = data.IndexOf(' ');
				if (pos == -1)
					return false;

				string KeyFromConfig = data.Substring(0, pos).Trim();
				string whenFromConfig = data.Substring(pos).Trim();

				// An unparsable date throws here; the exception reaches the catch in
				// GetNotificationInfo, so no notification is shown.
				DateTime expFromConfig = DateTime.Parse(whenFromConfig);

				// This key needs to have been notified
				if(KeyFromConfig.ToUpper() == CurrentLicenseKey.ToUpper())
					retVal = true;
				else  // Diff key that needs to be notified
				{
					// A record for a different key is cleared (comparison ignores case via
					// ToUpper), so a later call falls into the else branch and queries the server
					// for the current key.
					cs.ExpirationNotification = "";
					retVal = false;
				}
			}
			else  // Check if expired
			{
				// With no record, the activation server is queried; a failed query returns false
				// without touching settings.
				LicenseInfo info = new LicenseInfo();
				info.GetLicenseInformation(UrlHelper.ActivationUrl, CurrentLicenseKey);

				if (info.error)
					return false;

				if (!info.exists)
				{
					// A key the server does not know is cleared from the current license, and the
					// check returns false.
					Licensing.CurrentLicenseKey = "";
					return false;
				}

				if (info.purchaseType == LicensePurchaseType.Lease || info.purchaseType == LicensePurchaseType.Trial)
					if (info.expirationDate < DateTime.Now)
					{
						// The record is the key, a space and the expiration in the invariant "u"
						// format, so the first-space split and DateTime.Parse above can read it
						// back as long as the key has no space.
						string dateStr = info.expirationDate.ToString("u", CultureInfo.InvariantCulture);
						string notificationStr = string.Format("{0} {1}", CurrentLicenseKey, dateStr);
						cs.ExpirationNotification = notificationStr;
						retVal = true;
					}
			}

			// retVal is true both for a stored record matching the current key and for a newly
			// detected expiry, so the same message shows on every render until the key changes.
			if (retVal)
				notificationText = "The license has expired.  SmarterTicket is now running in free mode with a limit of 1 agent.";

			// Persist change
			AppConfigFile.Settings = cs;

			// The settings are assigned back on every path that reaches the end, saving either a
			// cleared or a new record; the early returns above leave the stored settings as they
			// were.
			return retVal;
		}

		
	}
}
