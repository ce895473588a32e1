using System;
using System.Net.Mail;

namespace EvbeDex.Common.MAIL
{
	/// <summary>
	/// Sends a plain text message in one call.
	/// </summary>
	public static class QuickMail
	{
		/// <summary>
		/// smtpServer is "host" (port 25) or "host:port"; to may hold several addresses separated
		/// by ',' or ';'. Waits at most timeoutSeconds.
		/// </summary>
		public static void Send(string smtpServer, string from, string to, string subject, string body, int timeoutSeconds)
		{
			string host = smtpServer.Trim();
			int port = 25;
			int colon = host.LastIndexOf(':');
			if (colon > 0)
			{
				port = int.Parse(host.Substring(colon + 1));
				host = host.Substring(0, colon);
			}
			using (MailMessage message = new MailMessage())
			using (SmtpClient client = new SmtpClient(host, port))
			{
				message.From = new MailAddress(from);
				message.To.Add(to.Replace(';', ','));
				message.Subject = subject;
				message.Body = body;
				client.Timeout = timeoutSeconds * 1000;
				client.Send(message);
			}
		}
	}
}
