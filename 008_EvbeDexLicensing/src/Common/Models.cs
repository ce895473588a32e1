using System;

namespace EvbeDex.Common.Licensing.Models
{
	/// <summary>
	/// The edition the licence grants. Free is the default value.
	/// </summary>
	public enum EditionType
	{
		Free = 0,
		Express,
		Standard,
		NonCommercial,
		Professional,
		Enterprise
	}

	/// <summary>
	/// What an activation key holds: the product the licence is for and its limits.
	/// </summary>
	public class ActivationKeyContents
	{
		public ProductDetails Product { get; set; }

		/// <summary>Token an owned licence is reactivated with, in place of the account login.</summary>
		public string ReactivationToken { get; set; }

		public string MachineName { get; set; }

		public DateTime? UpgradeProtectionExpiresUtc { get; set; }

		public class ProductDetails
		{
			public int MaxDomains { get; set; }
			public int MaxUsers { get; set; }
			public int ProductID { get; set; }
			public string DisplayName { get; set; }
			public string MasterProductName { get; set; }
			public string BuyNowUrl { get; set; }
			public string InformationUrl { get; set; }
			/// <summary>FREE, PRO or ENT.</summary>
			public string LicenseFunctionality { get; set; }
			/// <summary>OWNED, LEASED or TRIAL.</summary>
			public string LicenseType { get; set; }
			public Version MaxVersion { get; set; }
			public string InternalLicenseKey { get; set; }
			public DateTime? ExpiresUtc { get; set; }
		}
	}
}
