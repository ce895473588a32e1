using System;
using System.Net;
using System.Net.Mail;

namespace EvbeDex.Common.Network.SmtpClient
{
	public class SmtpClientSessionSettings
	{
		public string smtpServer = "";
		public int smtpServerPort = 25;
		public bool useSSL;
		public bool authenticate;
		public string authUserName = "";
		public string authPassword = "";
		public string senderAddress = "";
	}

	/// <summary>
	/// Delivers through an SMTP server with the session settings.
	/// </summary>
	public class SmtpDeliverySession
	{
		/// <summary>
		/// Tests the settings by sending a short message from the sender address to itself;
		/// true when the server took it. On failure returns false, or throws if throwOnError.
		/// </summary>
		public bool TestSmtpConnection(SmtpClientSessionSettings settings, bool throwOnError)
		{
			try
			{
				using (MailMessage message = new MailMessage(settings.senderAddress, settings.senderAddress, "SMTP settings test", "This message tests the SMTP settings."))
				using (System.Net.Mail.SmtpClient client = new System.Net.Mail.SmtpClient(settings.smtpServer, settings.smtpServerPort))
				{
					client.EnableSsl = settings.useSSL;
					if (settings.authenticate)
					{
						client.Credentials = new NetworkCredential(settings.authUserName, settings.authPassword);
					}
					client.Send(message);
				}
				return true;
			}
			catch (Exception)
			{
				if (throwOnError)
				{
					throw;
				}
				return false;
			}
		}
	}
}
