using System;
using System.Collections;
using System.Globalization;
using System.Security;
using System.Web;


namespace EvbeDex.Licensing
{
	public enum LicensePurchaseType
	{
		Owned = 1,
		Leased = 2,
		Trial = 3
	}

	public delegate void ActivationLogDelegate(string operationLog);

	public class License
	{
		private byte[] Key = {0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00 } ;
		private byte[] IV = {0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00 } ;
		public bool activationException = false;
		public string activationExceptionText = "";
		public ActivationKey activationKey = null;
		public static ActivationLogDelegate logDelegate = null;

		public static void LogActivationOperation(string operationType, string operationResult, string[] keyVals)
		{
			string logString = String.Format("{3}:License operation '{0}' occured.\r\nResult={1}\r\n{2}\r\n", operationType, operationResult, String.Join("\r\n", keyVals), DateTime.Now.ToString());

			// If the delegate is not null, then log it to the delegate receiver.
			if (logDelegate != null)
				logDelegate(logString);
		}

		/// <summary>
		/// Activate this license against the activation web service.
		/// 
		/// From within your software, make a logic call with the call to activate
		/// the license.  If the return value is not blank, it should be an error, and
		/// can be recorded right then.
		/// 
		/// Also, if License.activationException is true, there was an error in the web service
		/// and you can record License.activationExceptionText as a detailed error message 
		/// about why it did not succeed.
		/// 
		/// </summary>
		/// <param name="ActivationServiceURL">The URL of the activation web service</param>
		/// <param name="CustomerPassword">The customer password</param>
		/// <returns>The error text or empty string.</returns>
		public string Activate(string ActivationServiceURL, string CustomerPassword)
		{
			ArrayList logVals = new ArrayList();
			ActivationService.Activation activationService = new ActivationService.Activation();
			activationService.Url = ActivationServiceURL;
            logVals.Add("URL=" + activationService.Url);
			// Generate an encryptor/decryptor object
			EvbeDex.Common.CryptographyHelper encryptor = new EvbeDex.Common.CryptographyHelper(0); 
			encryptor.SetKey(this.Key, this.IV);

			ArrayList queries = new ArrayList();

			queries.Add(encryptor.EncodeToBase64("Email=" + this.CustomerEmail));
            logVals.Add("Email=" + this.CustomerEmail);

			queries.Add(encryptor.EncodeToBase64("LicenseKey=" + this.LicenseKey));
            logVals.Add("LicenseKey=" + this.LicenseKey);

			queries.Add(encryptor.EncodeToBase64("MachineName=" + System.Environment.MachineName.ToUpper(System.Globalization.CultureInfo.InvariantCulture)));
            logVals.Add("MachineName=" + System.Environment.MachineName.ToUpper(System.Globalization.CultureInfo.InvariantCulture));

			if (this["sqlserver"] != null)
				queries.Add(encryptor.EncodeToBase64("sqlserver=" + this["sqlserver"]));

			queries.Add(encryptor.EncodeToBase64("Password=" + CustomerPassword));

			queries.Add(encryptor.EncodeToBase64("PID=" + this.ProductID));
            logVals.Add("PID=" + this.ProductID);

			queries.Add(encryptor.EncodeToBase64("MasterProductName=" + MasterProductName));
            logVals.Add("MasterProductName=" + MasterProductName);

			queries.Add(encryptor.EncodeToBase64("MasterVersion=" + MasterVersion));
            logVals.Add("MasterVersion=" + MasterVersion);

			// Convert to string[]
			string[] queryArray = (string[])queries.ToArray(typeof(System.String));

			string resultString = "";
			// Try to execute the web service.
			try
			{
				resultString = activationService.Activate(queryArray);
				
				// Try to decrypt the string
                this.activationKey = new ActivationKey(encryptor.DecodeFromBase64(resultString));

                LogActivationOperation("ActivationQuery", "Success", (string[])logVals.ToArray(typeof(System.String)));
				this.activationException = false;
                return "";
			}
			catch(Exception ex)
			{
                LogActivationOperation("ActivationQuery", "Exception", (string[])logVals.ToArray(typeof(System.String)));

				this.activationException = true;
				this.activationExceptionText = ex.Message;
                this.activationKey = new ActivationKey("");
				return resultString;
			}
		}



		public License(string activationString)
		{
			try
			{
				this.activationKey = new ActivationKey(activationString);
			}
			catch
			{
                this.activationKey = new ActivationKey("");
			}
		}

		public string this[string fieldName]
		{
			get
			{
				return this.activationKey[fieldName];
			}
			set
			{
				this.activationKey[fieldName] = value;
			}
		}

		#region Public Properties

		/// <summary>
		/// Get or set the description
		/// </summary>
		public string Description
		{
			get
			{
				return this.activationKey["description"];
			}
			set
			{
				this.activationKey["description"] = value;
			}
		}

		/// <summary>
		/// Get or set the MasterProductName
		/// </summary>
		public string MasterProductName
		{
			get
			{
				return this.activationKey["masterproductname"];
			}
			set
			{
				this.activationKey["masterproductname"] = value;
			}
		}

		/// <summary>
		/// Get or set the MasterVersion
		/// </summary>
		public string MasterVersion
		{
			get
			{
				return this.activationKey["masterversion"];
			}
			set
			{
				this.activationKey["masterversion"] = value;
			}
		}

		/// <summary>
		/// Get or set the functionality key if there is one, otherwise an empty string.
		/// </summary>
		public string FunctionalityKey
		{
			get
			{
				return this.activationKey["functionalitykey"];
			}
			set
			{
				this.activationKey["functionalitykey"] = value;
			}
		}

		/// <summary>
		/// Get or set the machinename
		/// </summary>
		public string MachineName
		{
			get
			{
				return this.activationKey["machinename"];
			}
			set
			{
				this.activationKey["machinename"] = value;
			}
		}

		/// <summary>
		/// Get or set the licenseKey
		/// </summary>
		public string LicenseKey
		{
			get
			{
				return this.activationKey["licenseKey"];
			}
			set
			{
				this.activationKey["licenseKey"] = value;
			}
		}

		/// <summary>
		/// Get or set the CustomerEmail
		/// </summary>
		public string CustomerEmail
		{
			get
			{
				return this.activationKey["customeremail"];
			}
			set
			{
				this.activationKey["customeremail"] = value;
			}
		}

		/// <summary>
		/// Get or set the ProductName
		/// </summary>
		public string ProductName
		{
			get
			{
				return this.activationKey["productName"];
			}
			set
			{
				this.activationKey["productName"] = value;
			}
		}

		/// <summary>
		/// Get or set ProductKeyID
		/// </summary>
		public int ProductKeyID
		{
			get
			{
				int tmpInt = -1;
				try
				{
					tmpInt = Convert.ToInt32(this.activationKey["productKeyID"]);
				}
				catch
				{
					tmpInt = -1;
				}
				return tmpInt;
			}
			set
			{
				this.activationKey["productKeyID"] = value.ToString();
			}
		}

		/// <summary>
		/// Gets is activated key validity.
		/// </summary>
		public bool IsActivated
		{
			get
			{
				// The key is only activated if it is not expired.
				return !this.IsExpired;
			}
		}

		/// <summary>
		/// Get if the key is expired.
		/// </summary>
		public bool IsExpired
		{
			get
			{
				return (ExpirationDate < DateTime.Now);
			}
		}

		/// <summary>
		/// Get or set the IsTrialKey
		/// </summary>
		public bool IsTrialKey
		{
			get
			{
				string trialText = this.activationKey["isTrialKey"].ToLower(System.Globalization.CultureInfo.InvariantCulture);
				if (trialText == "true")
					return true;
				else
					return false;
			}
			set
			{
				this.activationKey["isTrialKey"] = value.ToString();
			}
		}

		/// <summary>
		/// Get or set the LicensePurchaseType
		/// </summary>
		public LicensePurchaseType LicensePurchaseType
		{
			get
			{
				switch (this.activationKey["licensePurchaseType"].ToUpper())
				{
					case "OWNED":
                        return LicensePurchaseType.Owned;
					case "TRIAL":
                        return LicensePurchaseType.Trial;
					case "LEASED":
                        return LicensePurchaseType.Leased;
				}

				// Anything unrecognized is treated as owned.
				return LicensePurchaseType.Owned;
			}
			set
			{
				this.activationKey["licensePurchaseType"] = value.ToString();
			}
		}

		/// <summary>
		/// Get or set CustomerID
		/// </summary>
		public int CustomerID
		{
			get
			{
				int tmpInt = -1;
				try
				{
					tmpInt = Convert.ToInt32(this.activationKey["customerID"]);
				}
				catch
				{
					tmpInt = -1;
				}
				return tmpInt;
			}
			set
			{
				this.activationKey["customerID"] = value.ToString();
			}
		}

		/// <summary>
		/// Get or set the ValidationCode
		/// </summary>
		public string ValidationCode
		{
			get
			{
				return this.activationKey["validationCode"];
			}
			set
			{
				this.activationKey["validationCode"] = value;
			}
		}

		/// <summary>
		/// Get or set ProductID
		/// </summary>
		public int ProductID
		{
			get
			{
				int tmpInt = -1;
				try
				{
					tmpInt = Convert.ToInt32(this.activationKey["productID"]);
				}
				catch
				{
					tmpInt = -1;
				}
				return tmpInt;
			}
			set
			{
				this.activationKey["productID"] = value.ToString();
			}
		}

		/// <summary>
		/// Get or set product version
		/// </summary>
		public string ProductVersion
		{
			get
			{
				return this.activationKey["productVersion"];
			}
			set
			{
				this.activationKey["productVersion"] = value;
			}
		}

		/// <summary>
		/// Get or set the LicenseType
		/// </summary>
		public string LicenseType
		{
			get
			{
				return this.activationKey["licenseType"];
			}
			set
			{
				this.activationKey["licenseType"] = value;
			}
		}

		/// <summary>
		/// Get or set ServerLicenses
		/// </summary>
		public int ServerLicenses
		{
			get
			{
				int tmpInt = 1;
				try
				{
					tmpInt = Convert.ToInt32(this.activationKey["serverLicenses"]);
				}
				catch
				{
					tmpInt = 1;
				}
				return tmpInt;
			}
			set
			{
				this.activationKey["serverLicenses"] = value.ToString();
			}
		}

		/// <summary>
		/// Get or set SiteLicenses
		/// </summary>
		public int SiteLicenses
		{
			get
			{
				int tmpInt = 1;
				try
				{
					tmpInt = Convert.ToInt32(this.activationKey["siteLicenses"]);
				}
				catch
				{
					tmpInt = 1;
				}
				return tmpInt;
			}
			set
			{
				this.activationKey["siteLicenses"] = value.ToString();
			}
		}

		/// <summary>
		/// Get or set UserLicenses
		/// </summary>
		public int UserLicenses
		{
			get
			{
				int tmpInt = -1;
				try
				{
					tmpInt = Convert.ToInt32(this.activationKey["userLicenses"]);
				}
				catch
				{
					tmpInt = -1;
				}
				return tmpInt;
			}
			set
			{
				this.activationKey["userLicenses"] = value.ToString();
			}
		}

		/// <summary>
		/// Get or set ExpirationDate
		/// </summary>
		public DateTime ExpirationDate
		{
			get
			{
				DateTime tmpDateTime = DateTime.MinValue;
				try
				{
					tmpDateTime = DateTime.Parse(this.activationKey["expirationDate"], System.Globalization.CultureInfo.InvariantCulture);
				}
				catch
				{
					tmpDateTime = DateTime.MinValue;
				}
				return tmpDateTime;
			}
			set
			{
				this.activationKey["expirationDate"] = value.ToString(System.Globalization.CultureInfo.InvariantCulture);
			}
		}

		/// <summary>
		/// Get or set the ActivationCode
		/// </summary>
		public string ActivationCode
		{
			get
			{
				return this.activationKey["activationCode"];
			}
			set
			{
				this.activationKey["activationCode"] = value;
			}
		}

		/// <summary>
		/// Get or set the UserName
		/// </summary>
		public string UserName
		{
			get
			{
				return this.activationKey["userName"];
			}
			set
			{
				this.activationKey["userName"] = value;
			}
		}

		/// <summary>
		/// Get or set MaxUsersPerServer
		/// </summary>
		public int MaxUsersPerServer
		{
			get
			{
				int tmpInt = -1;
				try
				{
					tmpInt = Convert.ToInt32(this.activationKey["maxUsersPerServer"]);
				}
				catch
				{
					tmpInt = -1;
				}
				return tmpInt;
			}
			set
			{
				this.activationKey["maxUsersPerServer"] = value.ToString();
			}
		}

		/// <summary>
		/// Get or set MaxUsersPerSite
		/// </summary>
		public int MaxUsersPerSite
		{
			get
			{
				int tmpInt = -1;
				try
				{
					tmpInt = Convert.ToInt32(this.activationKey["maxUsersPerSite"]);
				}
				catch
				{
					tmpInt = -1;
				}
				return tmpInt;
			}
			set
			{
				this.activationKey["maxUsersPerSite"] = value.ToString();
			}
		}

		/// <summary>
		/// Get or set MaxUsers
		/// </summary>
		public int MaxUsers
		{
			get
			{
				int tmpInt = -1;
				try
				{
					tmpInt = Convert.ToInt32(this.activationKey["maxUsers"]);
				}
				catch
				{
					tmpInt = -1;
				}
				return tmpInt;
			}
			set
			{
				this.activationKey["maxUsers"] = value.ToString();
			}
		}

		/// <summary>
		/// Get or set MaxSites
		/// </summary>
		public int MaxSites
		{
			get
			{
				int tmpInt = 1;
				try
				{
					tmpInt = Convert.ToInt32(this.activationKey["maxSites"]);
				}
				catch
				{
					tmpInt = 1;
				}
				return tmpInt;
			}
			set
			{
				this.activationKey["maxSites"] = value.ToString();
			}
		}

		/// <summary>
		/// Get or set MaxServers
		/// </summary>
		public int MaxServers
		{
			get
			{
				int tmpInt = 1;
				try
				{
					tmpInt = Convert.ToInt32(this.activationKey["maxServers"]);
				}
				catch
				{
					tmpInt = 1;
				}
				return tmpInt;
			}
			set
			{
				this.activationKey["maxServers"] = value.ToString();
			}
		}

		/// <summary>
		/// Get the activation string
		/// </summary>
		public string ActivationString
		{
			get
			{
				return this.activationKey.ToEncryptedString();
			}
		}
		#endregion

		#region Legacy Functions

		/// <summary>
		/// Validate the license with the current productID.
		/// </summary>
		/// <param name="productID"></param>
		/// <returns></returns>
		public bool Validate(int productID)
		{
			return (this.ProductID == productID);
		}
		#endregion

		// Generates a license key of 41 characters
		public static string CreateLicenseKey()
		{
			string returnString = "";

			// New guid to generate the key
			Guid newGuid = System.Guid.NewGuid();
			byte[] guidBytes = newGuid.ToByteArray();

			// Next: generate two checksum type values
			//  First is any bit that was turned on, will be on here
			byte bitsGot = 0;
			//  Second will be, xor-all-the-values-together type thing.
			byte xorValue = 0;

			// Loop through the guid
			int bitTester = 1;
			foreach(byte tmpByte in guidBytes)
			{
				bitsGot |= (byte)(tmpByte & bitTester);
				xorValue = (byte)(xorValue ^ tmpByte);
				bitTester *= 2;
				if (bitTester == System.Math.Pow(2, 8))
					bitTester = 1;
			}
			
            returnString = String.Format("{1:X2}{0:N}{2:X2}", newGuid, bitsGot, xorValue);

            returnString = returnString.ToUpper(System.Globalization.CultureInfo.InvariantCulture);


			returnString = String.Format("{0}-{1}-{2}-{3}-{4}-{5}",
				returnString.Substring(0, 6),
				returnString.Substring(6, 6),
				returnString.Substring(12, 6),
				returnString.Substring(18, 6),
				returnString.Substring(24, 6),
				returnString.Substring(30, 6)) ;
			
			return returnString;
		}

		/// <summary>
		/// Verify the license key is in proper format
		/// </summary>
		/// <param name="licenseKey"></param>
		/// <returns></returns>
		public static bool VerifyLicenseKey(string licenseKey)
		{
			try
			{
				if (licenseKey.Length != 41)
					return false;

				licenseKey = licenseKey.ToUpper(System.Globalization.CultureInfo.InvariantCulture);

				// First, strip hyphens and spaces.
				string tmpKeyString = licenseKey.Replace("-", "").Replace(" ", "").ToUpper(System.Globalization.CultureInfo.InvariantCulture);
				byte bitsGot = 0;
				byte xorValue = 0;
				byte expectedBitsGot = 0;
				byte expectedXor = 0;
						

				// Get the Guid part
				string guidPart = tmpKeyString.Substring(2, tmpKeyString.Length - 2);
				guidPart = String.Format("{0}-{1}-{2}-{3}-{4}",
					guidPart.Substring(0, 8),
					guidPart.Substring(8, 4),
					guidPart.Substring(12, 4),
					guidPart.Substring(16, 4),
					guidPart.Substring(20, 12));

				Guid testGuid = new Guid(guidPart);
				
				expectedBitsGot = Byte.Parse(tmpKeyString.Substring(0, 2), System.Globalization.NumberStyles.HexNumber);
				expectedXor = Byte.Parse(tmpKeyString.Substring(tmpKeyString.Length - 2, 2), System.Globalization.NumberStyles.HexNumber);
				
				// Loop through the guid, attempting to recreate that, otherwise - not valid
				byte[] guidBytes = testGuid.ToByteArray();
				int bitTester = 1;
				foreach(byte tmpByte in guidBytes)
				{
					bitsGot |= (byte)(tmpByte & bitTester);
					xorValue = (byte)(xorValue ^ tmpByte);
					bitTester *= 2;
					if (bitTester == System.Math.Pow(2, 8))
						bitTester = 1;
				}

				// Now, see if the Guid matches
				string guidString = testGuid.ToString("N").ToUpper(System.Globalization.CultureInfo.InvariantCulture);

				guidString = String.Format("{1:X2}{0}{2:X2}", guidString, bitsGot, xorValue);

				guidString = String.Format("{0}-{1}-{2}-{3}-{4}-{5}",
					guidString.Substring(0, 6),
					guidString.Substring(6, 6),
					guidString.Substring(12, 6),
					guidString.Substring(18, 6),
					guidString.Substring(24, 6),
					guidString.Substring(30, 6));

				if (guidString == licenseKey)
					return true;

				return false;
			}
			catch
			{
				return false;
			}
			
		}
	}
}
