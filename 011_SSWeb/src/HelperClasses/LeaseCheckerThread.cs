using System;
using System.Linq;
using System.Threading;
using System.Net.Mail;
using RalveLia.Config;
using SSWeb.HelperClasses.Licensing;
using System.Reflection;
using EvbeDex.Common.Licensing;

namespace SSWeb.HelperClasses
{
	/// <summary>
	/// Periodically renews the lease activation of team licenses in the background.
	/// </summary>
	public class LeaseCheckerThread
	{

		#region Member Variables
		/// <summary>
		/// Set true only inside Run after its startup sleep, so a Stop call made in that first 100
		/// ms is overwritten and the loop still runs.
		/// </summary>
		private bool isRunning = false;
		private Thread runThread;
		/// <summary>
		/// MinValue makes the first pass check at once when no saved time loads.
		/// </summary>
		private DateTime nextCheckTime = DateTime.MinValue;
		#endregion Member Variables

		#region Member Functions
		#region Public
		/// <summary>
		/// Starts this lease checker up.
		/// </summary>
		public void Start()
		{
			// A second Start is ignored while a thread object exists; a stopped checker is never
			// restarted, because runThread is never cleared.
			if (runThread == null)
			{
				runThread = new Thread(Run);
				runThread.Start();
			}
		}//Start

		/// <summary>
		/// Stops this lease checker.
		/// </summary>
		public void Stop()
		{
			isRunning = false;
		}//Stop
		#endregion Public


		#region Private
		private void Run()
		{
			//Sleep for 100 miliseconds (to allow this thread to actually get created and for the web page to start the thread)
			Thread.Sleep(100);
			isRunning = true;

			LoadNextCheckTime();

			while (isRunning)
			{
				// Check lease status
				bool isTeamUser = (LicensingHelper.ProductLicense.LicensePurchaseType == LicensePurchaseType.Team);
				// Non-team licences skip the check but the loop keeps polling, so a later switch
				// to Team is picked up within five minutes.
				if (isTeamUser && nextCheckTime <= DateTime.Now)
				{
					bool leaseIsValid = CheckLeaseStatus();
					if (leaseIsValid)
					{
						// Success pushes the next check a day out; failure retries after one hour
						// and tries to notify.
						nextCheckTime = DateTime.Now.AddHours(24);
					}
					else
					{
						nextCheckTime = DateTime.Now.AddHours(1);

						// Send lease expiration notification (if possible)
						SendNotification();
					}

					// Persisted after every check so a restart resumes the schedule instead of
					// checking immediately.
					SaveNextCheckTime();
				}

				// Sleep for 5 minutes while checking periodically for the ending of this thread
				for (int counter = 0; counter < 300; counter++)
				{
					// Sleeping one second at a time lets Stop end the loop within about a second
					// instead of waiting out five minutes.
					if (isRunning)Thread.Sleep(1000);
				}
			}//while
		}//Run

		private void LoadNextCheckTime()
		{
			try
			{
				ConfigSettings settings = AppConfigFile.Settings;
				string nextCheckTimeString = settings.NextLeaseAutomaticActivation;

				// An empty setting keeps the in-memory time; a parse failure is swallowed by the
				// catch, so a bad value also means check now.
				if (nextCheckTimeString.Length > 0)
				{
					nextCheckTime = DateTime.Parse(nextCheckTimeString);
				}

				AppConfigFile.Settings = settings;
			}
			catch
			{
				// Do Nothing
			}
		}

		private void SaveNextCheckTime()
		{
			try
			{
				ConfigSettings settings = AppConfigFile.Settings;
				// Short date and time formats drop seconds and depend on the server culture, which
				// must match the one DateTime.Parse uses when loading.
				settings.NextLeaseAutomaticActivation = nextCheckTime.ToShortDateString() + " " + nextCheckTime.ToShortTimeString();
				AppConfigFile.Settings = settings;
			}
			catch
			{
				// Do Nothing
			}
		}

		/// <summary>
		/// Attempts to send a notification email once for each lease expiration date
		/// </summary>
		private void SendNotification()
		{
			try
			{
				ConfigSettings settings = AppConfigFile.Settings;
				DateTime leaseExpirationDate = LicensingHelper.ProductLicense.ExpirationDate;
				string lastNotificationDateString = settings.LastLeaseExpirationNotificationDate;
				DateTime lastNotificationDate = DateTime.MinValue;
				if (lastNotificationDateString.Length > 0)
				{
					lastNotificationDate = DateTime.Parse(lastNotificationDateString);
				}

				// Only the calendar day is compared, so at most one email is sent per distinct
				// expiration date, even though checks retry hourly.
				if (!(leaseExpirationDate.Year == lastNotificationDate.Year && leaseExpirationDate.Month == lastNotificationDate.Month && leaseExpirationDate.Day == lastNotificationDate.Day))
				{
					string smtpServer = settings.ProblemSMTPServer;
					string recipient = settings.ProblemEmailAddress;

					// With no SMTP server configured nothing is sent or saved, so the next failed
					// check tries again.
					if (smtpServer.Length > 0)
					{
						bool sentEmail = SendLeaseExpirationNotification(smtpServer, recipient, leaseExpirationDate);

						if (sentEmail)
						{
							// Recorded only after a send succeeds, so a failed send is retried on
							// the next hourly failure.
							settings.LastLeaseExpirationNotificationDate = leaseExpirationDate.ToShortDateString() + " " + leaseExpirationDate.ToShortTimeString();
						}

						AppConfigFile.Settings = settings;
					}
				}
			}
			catch
			{
				// Do Nothing
			}
		}

		/// <summary>
		/// Any exception from the SMTP send is turned into false.
		/// </summary>
		private bool SendLeaseExpirationNotification(string smtpServer, string recipient, DateTime expirationDate)
		{
			try
			{
				SmtpClient emailClient = new SmtpClient(smtpServer);
				string sender = "noreply@mailer.example";
				string subject = "Lease expiration notification";
				string body = string.Format("The lease for RalveLia is set to expire on {0}", expirationDate.ToShortDateString());

				emailClient.Send(sender, recipient, subject, body);
			}
			catch
			{
				return false;
			}

			return true;
		}

		/// <summary>
		/// Attempts to authenticate with the authentication server
		/// </summary>
		/// <returns>True if authentication succeeded, otherwise False</returns>
		private bool CheckLeaseStatus()
		{
			bool retVal = false;
			ConfigSettings settings = AppConfigFile.Settings;
			// Up to three attempts, but only exceptions retry; a definite failure result breaks at
			// once and success breaks through the trailing break.
			for (int count = 0; count < 3; count++)
			{
				// Try to renew auth key three times since it is important to keep it valid
				try
				{
					ActivationInputs activationInputs = new ActivationInputs();

					// WARNING!!!
					// ==========
					// Changes to the anonymous automatic activation account will
					// very likely orphan activation keys from the master license server.
					activationInputs.AuthEmail = "activation@account.example";
					activationInputs.AuthPassword = "ACTIVATION_PASSWORD";
					// ==========

					activationInputs.LicenseKey = LicensingHelper.ProductLicense.LicenseKey;
					activationInputs.MasterProductName = "RALVELIA";
					// Upper-cased so the same machine always presents one name to the activation
					// server.
					activationInputs.MachineName = Environment.MachineName.ToUpper();
					activationInputs.ProductVersion = Assembly.GetExecutingAssembly().GetName().Version;

					LicensingManager licensingManager = new LicensingManager();

					ActivationResult result = licensingManager.Activate(activationInputs);
					if (result.ResultCode == ActivationResult.ResultsCode.Success)
					{
						retVal = true;
						settings.LastActivationResult = "Success";
						LicensingHelper.CurrentLicenseKey = result.LicenseData.LicenseKey;
						LicensingHelper.CurrentActivationKey = result.LicenseData.EncryptedActivationKey;
						LicensingHelper.CurrentActivationSignature = result.LicenseData.ActivationSignature;
						CustomStatsPage.RefreshApplicationFriendlyName();
					}
					else
					{
						settings.LastActivationResult = "Error: " + result.ResultMessage;
						break;
					}
				}
				catch (Exception ex)
				{
					settings.LastActivationResult = string.Format("Error: {0}", ex.Message);
					continue;
				}
				break;
			}
			// The last attempt's outcome is always saved, whether it succeeded, failed or threw.
			AppConfigFile.Settings = settings;

			return retVal;
		}
		#endregion Private
		#endregion Member Functions

	}
}
