using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Mail;
using EvbeDex.Events;
using RalveLia.Config;
using RalveLia.Config.Events;

namespace RalveLia.Data.Events
{
	/// <summary>
	/// What registered actions do when a hook's event fires (see EventRegistration.RegisterActions).
	/// </summary>
	public static class EventActions
	{
		/// <summary>
		/// Alerts through the notification profile the action names: a reminder in the alerts popup
		/// of the profile's owner, a mail to its e-mail address, the short text to its SMS address.
		/// MSN messaging no longer exists, so a profile's MSN address gets nothing.
		/// </summary>
		public static void AlertAction(EventHook hook, EventAction action, List<EventArgument> arguments)
		{
			EventProfileEntity profile = EventProfileHandler.GetByGuid(GetInput(action, "alertprofileguid"));
			if (profile == null)
			{
				throw new InvalidOperationException("No notification profile " + GetInput(action, "alertprofileguid"));
			}

			string subject = GetInput(action, "alertsubject");
			if (profile.DoPopup)
			{
				EventReminderEntity reminder = new EventReminderEntity { Username = profile.Owner, Subject = subject, BodyText = GetInput(action, "alertbody") };
				EventReminderHandler.Save(reminder, true);
			}
			if (profile.DoEmail && profile.EmailAddress.Trim().Length > 0)
			{
				SendMail(GetInput(action, "alertfrom"), profile.EmailAddress, subject, GetInput(action, "alertbody"));
			}
			if (profile.DoSms && profile.SmsAddress.Trim().Length > 0)
			{
				SendMail(GetInput(action, "alertfrom"), profile.SmsAddress, subject, GetInput(action, "alertshortbody"));
			}
		}

		private static string GetInput(EventAction action, string key)
		{
			ActionInput input = action.Inputs.Find(i => string.Equals(i.Key, key, StringComparison.OrdinalIgnoreCase));
			return input == null ? "" : input.Value;
		}

		/// <summary>
		/// Sends through the SMTP server of the app settings.
		/// </summary>
		private static void SendMail(string from, string to, string subject, string body)
		{
			ConfigSettings settings = AppConfigFile.Settings;
			using (MailMessage message = new MailMessage(from, to.Replace(';', ','), subject, body))
			using (SmtpClient client = new SmtpClient(settings.DefaultSMTPServer, settings.SmtpPort))
			{
				client.EnableSsl = settings.EnableSmtpSsl;
				if (settings.EnableSmtpAuth)
				{
					client.Credentials = new NetworkCredential(settings.SmtpAuthUsername, settings.SmtpAuthPassword);
				}
				client.Send(message);
			}
		}
	}
}
