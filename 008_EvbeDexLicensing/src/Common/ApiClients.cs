using System;
using System.Net;
using System.Web.Script.Serialization;

namespace EvbeDex.Common.Licensing
{
	public class ActivationInputs
	{
		public string LicenseKey { get; set; }
		public string AuthEmail { get; set; }
		public string AuthPassword { get; set; }
		public string AuthToken { get; set; }
		public string MasterProductName { get; set; }
		public string MachineName { get; set; }
		public Version ProductVersion { get; set; }
		public bool IsReactivation { get; set; }
	}

	/// <summary>
	/// The activation server's answer: Result is false with a Message ("no key matches", "bad boy",
	/// ...) when it refuses; an accepted activation carries the signed activation key.
	/// </summary>
	public class ActivationApiOutputs
	{
		public bool Result { get; set; }
		public string Message { get; set; }
		public string ActivationKey { get; set; }
		public string ActivationKeyMethod { get; set; }
		public string ActivationSignature { get; set; }
		public string ActivationSignatureMethod { get; set; }
	}

	public class LicenseTypeInfoOutputs
	{
		public bool Exists { get; set; }
		public string MasterProductName { get; set; }
		public string LicensePurchaseType { get; set; }
	}

	public class DailyCallbackInputs
	{
		public string LicenseKey { get; set; }
		public string MachineName { get; set; }
		public int Servers { get; set; }
		public int Domains { get; set; }
		public string ActivationString { get; set; }
		public string Version { get; set; }
		public string MasterProduct { get; set; }
	}

	public class DailyCallbackOutputs
	{
		public bool Result { get; set; }
		public DailyCallbackReminder[] Reminders { get; set; }
	}

	public class DailyCallbackReminder
	{
		public int ReminderId { get; set; }
		public string Subject { get; set; }
		public string Body { get; set; }
	}

	/// <summary>
	/// Client of the activation server's JSON API. The server is a setting (see
	/// License.GetActivationUrl); each call returns null when the server cannot be reached or
	/// answers with an error.
	/// </summary>
	public static class ActivationApiClient
	{
		public static ActivationApiOutputs Activate(ActivationInputs inputs)
		{
			return Post<ActivationApiOutputs>(License.GetActivationUrl(true, null) + "activate", inputs);
		}

		public static LicenseTypeInfoOutputs GetLicenseInformation(string licenseKey)
		{
			return Post<LicenseTypeInfoOutputs>(License.GetActivationUrl(true, null) + "licenseinfo", new { LicenseKey = licenseKey });
		}

		public static bool IsLicenseRevoked(string licenseKey)
		{
			ActivationApiOutputs outputs = Post<ActivationApiOutputs>(License.GetActivationUrl(true, null) + "revoked", new { LicenseKey = licenseKey });
			return outputs != null && outputs.Result;
		}

		public static bool IsLicenseWarnedOfConflict(string licenseKey)
		{
			ActivationApiOutputs outputs = Post<ActivationApiOutputs>(License.GetActivationUrl(true, null) + "conflict", new { LicenseKey = licenseKey });
			return outputs != null && outputs.Result;
		}

		/// <summary>Checks that activation server 1 (primary) or 2 (backup) answers.</summary>
		public static bool VerifyActivationEcho(int server, out string notes)
		{
			try
			{
				using (WebClient client = new WebClient())
					client.DownloadString(License.GetActivationUrl(server == 1, null) + "echo");
				notes = "";
				return true;
			}
			catch (Exception e)
			{
				notes = e.Message;
				return false;
			}
		}

		internal static T Post<T>(string url, object inputs) where T : class
		{
			try
			{
				using (WebClient client = new WebClient())
				{
					client.Headers[HttpRequestHeader.ContentType] = "application/json";
					JavaScriptSerializer serializer = new JavaScriptSerializer();
					return serializer.Deserialize<T>(client.UploadString(url, serializer.Serialize(inputs)));
				}
			}
			catch (Exception)
			{
				return null;
			}
		}
	}

	/// <summary>
	/// The daily call to the activation server: reports the installation's size and fetches
	/// reminders for its administrator.
	/// </summary>
	public static class CallbackApiClient
	{
		public static DailyCallbackOutputs PerformCallback(DailyCallbackInputs inputs, string url = null)
		{
			return ActivationApiClient.Post<DailyCallbackOutputs>(url ?? License.GetActivationUrl(true, null) + "callback", inputs);
		}
	}
}
