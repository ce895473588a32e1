using System;
using System.Configuration;
using System.Security.Cryptography;
using EvbeDex.Common.Licensing.Models;

namespace EvbeDex.Common.Licensing
{
	/// <summary>
	/// The product licence held as a signed activation key (and the methods it was encrypted and
	/// signed with), as the activation server hands it out.
	/// </summary>
	public class License
	{
		public License(string encryptedActivationKey, string encryptedActivationKeyMethod, string activationSignature, string activationSignatureMethod)
		{
			Load(encryptedActivationKey, encryptedActivationKeyMethod, activationSignature, activationSignatureMethod);
		}

		public ActivationKeyContents Details { get; set; }

		public string EncryptedActivationKey { get; private set; }
		public string EncryptedActivationKeyMethod { get; private set; }
		public string ActivationSignature { get; private set; }
		public string ActivationSignatureMethod { get; private set; }

		/// <summary>
		/// An activation counts only when its signature verifies against the vendor's public key,
		/// which is not part of this tree: no activation key is accepted, so this is always false.
		/// </summary>
		public bool IsActivated
		{
			get { return false; }
		}

		public string LicenseKey
		{
			get { return Details.Product.InternalLicenseKey; }
		}

		public string ProductName
		{
			get { return Details.Product.DisplayName; }
		}

		public string FunctionalityKey
		{
			get { return Details.Product.LicenseFunctionality ?? ""; }
		}

		public int MaxSites
		{
			get { return Details.Product.MaxDomains; }
		}

		public string MachineName
		{
			get { return Details.MachineName ?? ""; }
		}

		public DateTime ExpirationDate
		{
			get { return Details.Product.ExpiresUtc ?? DateTime.MaxValue; }
		}

		public DateTime UpgradeProtectionExpiresUtc
		{
			get { return Details.UpgradeProtectionExpiresUtc ?? DateTime.MaxValue; }
		}

		public bool IsExpired
		{
			get { return ExpirationDate < DateTime.UtcNow; }
		}

		public bool IsOwnedLicense
		{
			get { return "OWNED".Equals(Details.Product.LicenseType, StringComparison.OrdinalIgnoreCase); }
		}

		public bool IsLeasedLicense
		{
			get { return "LEASED".Equals(Details.Product.LicenseType, StringComparison.OrdinalIgnoreCase); }
		}

		public bool IsTrialLicense
		{
			get { return "TRIAL".Equals(Details.Product.LicenseType, StringComparison.OrdinalIgnoreCase); }
		}

		/// <summary>
		/// Asks the activation server to activate the licence key of the inputs. Null when the
		/// server cannot be reached; an accepted activation replaces this licence's key.
		/// </summary>
		public ActivationApiOutputs Activate(ActivationInputs inputs)
		{
			ActivationApiOutputs outputs = ActivationApiClient.Activate(inputs);
			if (outputs != null && outputs.Result)
				Load(outputs.ActivationKey, outputs.ActivationKeyMethod, outputs.ActivationSignature, outputs.ActivationSignatureMethod);
			return outputs;
		}

		private void Load(string encryptedActivationKey, string encryptedActivationKeyMethod, string activationSignature, string activationSignatureMethod)
		{
			EncryptedActivationKey = encryptedActivationKey;
			EncryptedActivationKeyMethod = encryptedActivationKeyMethod;
			ActivationSignature = activationSignature;
			ActivationSignatureMethod = activationSignatureMethod;
			// The key's contents are read only from a verified activation (see IsActivated).
			Details = new ActivationKeyContents { Product = new ActivationKeyContents.ProductDetails() };
		}

		/// <summary>The licence key format check (checksummed GUID) of EvbeDex.Licensing.</summary>
		public static bool VerifyLicenseKey(string licenseKey)
		{
			return EvbeDex.Licensing.License.VerifyLicenseKey(licenseKey);
		}

		/// <summary>
		/// The activation server's address: the setting ActivationServerUrl (ActivationServerUrl2
		/// for the backup server), this machine when unset. The domain the server names stands
		/// in for is not used.
		/// </summary>
		public static string GetActivationUrl(bool primary, string domain)
		{
			string url = primary ? null : ConfigurationManager.AppSettings["ActivationServerUrl2"];
			url = url ?? ConfigurationManager.AppSettings["ActivationServerUrl"] ?? "http://localhost/activation/";
			return url.EndsWith("/") ? url : url + "/";
		}

		/// <summary>Checks that the ciphers activation keys are encrypted and signed with can be made here.</summary>
		public static bool AreEncryptionMethodsAvailable(out string error)
		{
			try
			{
				using (Aes.Create())
				using (new RSACryptoServiceProvider())
				using (SHA256.Create())
				{
				}
				error = "";
				return true;
			}
			catch (Exception e)
			{
				error = e.Message;
				return false;
			}
		}
	}
}
