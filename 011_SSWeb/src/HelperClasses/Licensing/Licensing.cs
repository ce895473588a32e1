using System;
using EvbeDex.Licensing;
using RalveLia.Config;

using System.Globalization;

namespace SSWeb.HelperClasses.Licensing
{
	/// <summary>
	/// Summary description for Licensing.
	/// </summary>
	public class Licensing
	{
	    public static bool BetaVersion;
        public static DateTime BetaExpiration;
        public static bool isBeta;
	    public static string FreeKey = "FREE_LICENSE_KEY_PLACEHOLDER";
	
		private static object licenseLocker = new object();
		private static License _instance = null;
		private static activationstate lastLicenseActivatedState;
		
		/// <summary>
		/// This gets the license object.  It is an instance.
		/// </summary>
		public static License ProductLicense
		{
			get
			{
				// All reads and rebuilds of _instance in this getter go through licenseLocker so
				// only one instance is built at a time; the setters below assign _instance without
				// taking this lock.
				lock(licenseLocker)
				{
					//build the instance first time IF license activiated.  second check if beta-instance expired and rebuild it.
					if(_instance == null || (isBeta && DateTime.Now > BetaExpiration))
					{
						//beta available 
					    if (BetaVersion && DateTime.Now <= BetaExpiration)
					    {
					        // The beta licence is built in code, not parsed from a key; -1 in the
					        // Max and Licenses fields means no limit, as GetLicenseSiteLimit and
					        // CheckIsOverLimit read it.
					        License l = new License("");
					        l.CustomerEmail = "freetrial@vendor.example";
					        l.CustomerID = 41;
					        l.ExpirationDate = DateTime.MaxValue;
					        l.FunctionalityKey = "ENT";
					        l.IsTrialKey = false;
					        l.LicenseKey = ""; //Disabled license key on purpose and by design.
					        l.MachineName = "";
					        l.MasterProductName = "RalveLia";
					        l.MasterVersion = "3";
                            l.MaxServers = -1;
                            l.MaxSites = -1;
                            l.MaxUsers = -1;
                            l.MaxUsersPerServer = -1;
					        l.MaxUsersPerSite = -1;
					        l.ProductID = 3;
					        l.ProductKeyID = 52;
					        l.ProductName = "RalveLia(tm) Enterprise Edition";
					        l.ProductVersion = "3.0";
					        l.ServerLicenses = -1;
                            l.SiteLicenses = -1;
                            l.UserLicenses = -1;
                            _instance = l;
					        // isBeta marks that this instance has an expiry, which the check above
					        // uses to rebuild it after BetaExpiration.
					        isBeta = true;
					    }
                        else
					    {
					    //Create license instance and return.
                            _instance = new License(Licensing.CurrentActivationKey);
					
					    //update beta status
					    isBeta = false;
					    }
					}
					return _instance;
				}
			}
		}

		/// <summary>
		/// This is the current activation key stored in the configuration.  It is stored whether or not anything in the license checks.
		/// </summary>
		public static string CurrentActivationKey
		{
			get
			{
				//Attempt to use the configuration key
				ConfigSettings settings = AppConfigFile.Settings;
				// Returns whatever is stored, whether or not it forms a valid licence; callers
				// must not treat a value here as proof of activation.
				string actKey = settings.ActivationKey;
				
				return actKey;
			}
			set
			{
				//Update the activation key in the configuration
				ConfigSettings settings = AppConfigFile.Settings;
				settings.ActivationKey = value;
				// The settings are assigned back so the change is stored before the cached licence
				// is replaced.
				AppConfigFile.Settings = settings;

				//reset instance
                    if (BetaVersion && DateTime.Now <= BetaExpiration)
                    {
                        License l = new License("");
                        l.CustomerEmail = "freetrial@vendor.example";
                        l.CustomerID = 41;
                        l.ExpirationDate = DateTime.MaxValue;
                        l.FunctionalityKey = "ENT";
                        l.IsTrialKey = false;
                        // Unlike the ProductLicense getter, this beta instance carries the stored
                        // licence key.
                        l.LicenseKey = settings.LicenseKey;
                        l.MachineName = "";
                        l.MasterProductName = "RalveLia";
                        l.MasterVersion = "3";
                        l.MaxServers = -1;
                        l.MaxSites = -1;
                        l.MaxUsers = -1;
                        l.MaxUsersPerServer = -1;
                        l.MaxUsersPerSite = -1;
                        l.ProductID = 3;
                        l.ProductKeyID = 52;
                        l.ProductName = "RalveLia(tm) Enterprise Edition";
                        l.ProductVersion = "3.0";
                        l.ServerLicenses = -1;
                        l.SiteLicenses = -1;
                        l.UserLicenses = -1;
                        _instance = l;
                        isBeta = true;
                    }
                    else if (Licensing.FreeKey == settings.LicenseKey)
                    {
                        // The free licence is Professional with one server and one site, matching
                        // the limit of 1 that GetLicenseSiteLimit gives to a free version.
                        License l = new License("");
                        l.CustomerEmail = "freetrial@vendor.example";
                        l.CustomerID = 41;
                        l.ExpirationDate = DateTime.MaxValue;
                        l.FunctionalityKey = "PRO";
                        l.IsTrialKey = false;
                        l.LicenseKey = Licensing.FreeKey; //Disabled license key on purpose and by design.
                        l.MachineName = "";
                        l.MasterProductName = "RalveLia";
                        l.MasterVersion = "3";
                        l.MaxServers = 1;
                        l.MaxSites = 1;
                        l.MaxUsers = -1;
                        l.MaxUsersPerServer = -1;
                        l.MaxUsersPerSite = -1;
                        l.ProductID = 3;
                        l.ProductKeyID = 52;
                        l.ProductName = "RalveLia(tm) Professional Edition";
                        l.ProductVersion = "3.0";
                        l.ServerLicenses = 1;
                        l.SiteLicenses = 1;
                        l.UserLicenses = -1;
                        _instance = l;
                        isBeta = false;
                    }
                    else
                    {
                        // Built from the new activation key in value; validity is judged later by
                        // IsLicenseActivated.
                        _instance = new License(value);

					//update beta status
					isBeta = false;
				}
			}
		}
		
		/// <summary>
		/// This gets the current functionality key and maps it to the enumeration.
		/// </summary>
		public static FunctionalityKeyType Functionality
		{
			get
			{
				try
				{
                    // Beta and the free key decide the edition before the licence is read, so
                    // neither needs a parsed functionality key.
                    if (BetaVersion && DateTime.Now <= BetaExpiration) return FunctionalityKeyType.Enterprise;
                    else if (Licensing.FreeKey == Licensing.CurrentLicenseKey) return FunctionalityKeyType.Professional;
					//in building 3.0, we're only using enterprise or professional
					switch(ProductLicense.FunctionalityKey.ToUpper(CultureInfo.InvariantCulture).Trim()) 
						{
							default:
								return FunctionalityKeyType.Professional;
							case "ENT":
								return FunctionalityKeyType.Enterprise;
						}
				}
				catch
				{
					//either running as enterprise on /beta or running with massive error.  either way, default behavior is professional
					return FunctionalityKeyType.Professional;
				}
			}
		}
		
		
		/// <summary>
        /// Returns whether or not the license is activated.
        /// </summary>
        public static bool IsLicenseActivated
        {
            get
            {
                // Checks run in order and the first match wins; each failure logs only when the
                // state changes, so repeated calls do not flood the activation log.
                if (BetaVersion && DateTime.Now <= BetaExpiration)
                    return true;
                else if (Licensing.FreeKey == Licensing.CurrentLicenseKey)
                {
                    // The free key counts as activated, but only logs once per switch into the
                    // free state.
                    if (Licensing.lastLicenseActivatedState != activationstate.free)
                    {
                        Licensing.lastLicenseActivatedState = activationstate.free;
                        SSWeb.HelperClasses.Utility.ActivationLogger.Log("Running as free version.  Key is empty or equal to free key.");
                    }
                    return true;
                }
                else if (ProductLicense.LicenseKey.ToLower(CultureInfo.InvariantCulture) != CurrentLicenseKey.ToLower(CultureInfo.InvariantCulture))
                {
                    if (Licensing.lastLicenseActivatedState != activationstate.licensefallback)
                    {
                        Licensing.lastLicenseActivatedState = activationstate.licensefallback;
                        SSWeb.HelperClasses.Utility.ActivationLogger.Log("Running as free version.  License in activation string not equal to license key field.");
                    }
                    return false;
                }
                else if (!ProductLicense.IsActivated)
                {
                    if (Licensing.lastLicenseActivatedState != activationstate.licensefallback)
                    {
                        Licensing.lastLicenseActivatedState = activationstate.licensefallback;
                        SSWeb.HelperClasses.Utility.ActivationLogger.Log("Running as free version.  License is expired");
                    }
                    return false;
                }
                else if (ProductLicense.IsExpired)
                {
                    if (Licensing.lastLicenseActivatedState != activationstate.licensefallback)
                    {
                        Licensing.lastLicenseActivatedState = activationstate.licensefallback;
                        SSWeb.HelperClasses.Utility.ActivationLogger.Log("Running as free version.  License is trial and is expired");
                    }
                    return false;
                }
			//check machine name, unless it is a machine or server key
			else if(EvbeDex.Web.WebPath.MachineName.ToUpper(CultureInfo.InvariantCulture) != ProductLicense.MachineName.ToUpper(CultureInfo.InvariantCulture) && EvbeDex.Web.WebPath.MachineName != "NOMACHINENAMEAVAILABLE" && ProductLicense.MachineName != "NOMACHINENAMEAVAILABLE")
			{
				if(Licensing.lastLicenseActivatedState != activationstate.licensefallback)
				{
					Licensing.lastLicenseActivatedState = activationstate.licensefallback;
					SSWeb.HelperClasses.Utility.ActivationLogger.Log("Running as free version.  Machine Name Mismatch");
				}
                    return false;
                }
                //check product name, if it isn't RalveLia, then fail
                else if (ProductLicense.MasterProductName.Trim().ToUpper(CultureInfo.InvariantCulture) != "RALVELIA")
                {
                    if (Licensing.lastLicenseActivatedState != activationstate.licensefallback)
                    {
                        Licensing.lastLicenseActivatedState = activationstate.licensefallback;
                        SSWeb.HelperClasses.Utility.ActivationLogger.Log("Running as free version.  License not for RalveLia, but for " + ProductLicense.MasterProductName);
                    }
                    return false;
                }
                //check product version, if it isn't this version or isn't *, fail
                else if (ProductLicense.MasterVersion != "*" && ProductLicense.MasterVersion != System.Reflection.Assembly.GetExecutingAssembly().GetName(false).Version.ToString(1))
                {
                    if (Licensing.lastLicenseActivatedState != activationstate.licensefallback)
                    {
                        Licensing.lastLicenseActivatedState = activationstate.licensefallback;
                        SSWeb.HelperClasses.Utility.ActivationLogger.Log("Running as free version.  License Version Mismatch License is for RalveLia Version " + ProductLicense.MasterVersion);
                    }
                    return false;
                }

                // Reached only when every check above passes.
                return true;
			}
		}
		
		/// <summary>
        /// This gets the current licensing key stored in the configuration.
        /// </summary>
        public static string CurrentLicenseKey
        {
            get
            {
                //Attempt to use the configuration key
                ConfigSettings settings = AppConfigFile.Settings;
                string licKey = settings.LicenseKey;
                
                return licKey;
            }
            set
            {
                //Update the license key in the configuration
                ConfigSettings settings = AppConfigFile.Settings;
                settings.LicenseKey = value;
                // Only the free key replaces the cached instance here; any other licence key takes
                // effect through the activation key.
                AppConfigFile.Settings = settings;
				
				//if special free key being set, reset instance
				if (Licensing.FreeKey == value)
				{

                    License l = new License("");
                    l.CustomerEmail = "freetrial@vendor.example";
                    l.CustomerID = 41;
                    l.ExpirationDate = DateTime.MaxValue;
                    l.FunctionalityKey = "PRO";
                    l.IsTrialKey = false;
                    l.LicenseKey = Licensing.FreeKey; //Disabled license key on purpose and by design.
                    l.MachineName = "";
                    l.MasterProductName = "RalveLia";
                    l.MasterVersion = "3";
                    l.MaxServers = 1;
                    l.MaxSites = 1;
                    l.MaxUsers = -1;
                    l.MaxUsersPerServer = -1;
                    l.MaxUsersPerSite = -1;
                    l.ProductID = 3;
                    l.ProductKeyID = 52;
                    l.ProductName = "RalveLia(tm) Professional Edition";
                    l.ProductVersion = "3.0";
                    l.ServerLicenses = 1;
                    l.SiteLicenses = 1;
                    l.UserLicenses = -1;
                    _instance = l;
                }
            }
        }
        
		/// <summary>
		/// This returns, based on a check of the license, whether or not this is a free version or not.
		/// </summary>
		public static bool IsFreeVersion
		{
			get
			{
				//default is always to be free version.
				try
				{
					return CheckIsFreeVersion(CurrentLicenseKey, ProductLicense);
				}
				catch
				{
					return true;
				}
			}
		}
		
		/// <summary>
		/// This returns, based on a check of the license, whether or not this is a free version or not.
		/// </summary>
		public static bool CheckIsFreeVersion()
		{
			return CheckIsFreeVersion(CurrentLicenseKey, ProductLicense);
		}
		
		/// <summary>
		/// This checks whether or not the passed keystring and productlicense is going to be free version or not.
		/// False positives on beta and free key
		/// </summary>
		/// <param name="licenseKeyStr"></param>
		/// <param name="productLicense"></param>
		/// <returns></returns>
		public static bool CheckIsFreeVersion(string licenseKeyStr, License productLicense)
		{
			// During beta this reports not free, although the beta licence carries no licence key.
			if (BetaVersion && DateTime.Now <= BetaExpiration) return false;
			
			//empty condition, free version always
			bool b = licenseKeyStr != null && licenseKeyStr.Length > 0;
			if (!b || licenseKeyStr == Licensing.FreeKey) return true;
			
			//no license, free version
			if(productLicense == null) return true;
			
			//license for bad version, grace period, free version
			string smVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName(false).Version.ToString(1);
			// A licence for another major version is treated as free, the same major-number
			// comparison IsLicenseActivated uses.
			if(productLicense.MasterVersion != smVersion && productLicense.MasterVersion != "*") return true;
			
			//expired, free version
			if(productLicense.IsExpired) return true;

			//must have a key and a product license in 2.0 or later, not expired, good to go.  Free is over if licensekeystr == "" or null
			return false;
		}
		
		/// <summary>
		/// This checks if the current site count is over the site limit for the current activated license.
		/// </summary>
		/// <returns></returns>
		public static bool CheckIsOverLimit()
		{
			return CheckIsOverLimit(CurrentLicenseKey, ProductLicense);
		}
		
		/// <summary>
		/// This checks if the current site count is over the site limit for the current activated license or the 
		/// passed keystring and productlicense.  This could be used instead of CheckIsFreeVersion(), but mostly used
		/// for site count checks and free version special rules.
		/// </summary>
		public static bool CheckIsOverLimit(string licenseKeyStr, License productLicense)
		{
			//get license site limit and return false if no site limit (-1)
			int siteLimit = GetLicenseSiteLimit(licenseKeyStr, productLicense);
			// -1 means unlimited, so no site count can exceed it.
			if(siteLimit == -1) return false;
			
			//get the number of current sites in the configuration stores
			int configCount = ConfigSite.GetAll().GetLength(0);
			
			//check if current site count larger than the limit
			return (configCount > siteLimit);
		}
		
		/// <summary>
		/// This checks whether or not the current site count had met the site limit for the current activated license.  This could be used instead of
		/// CheckIsFreeVersion(), but mostly used for site count checks and free version special rules
		/// </summary>
		public static bool CheckIsAtOrOverLimit()
		{
			return CheckIsAtOrOverLimit(CurrentLicenseKey, ProductLicense);
		}
		
		/// <summary>
		/// This checks whether or not the current site count had met the site limit for the current activated license.  This could be used instead of
		/// CheckIsFreeVersion, but mostly used for site count checks and free version special rules
		/// </summary>
		public static bool CheckIsAtOrOverLimit(string licenseKeyStr, License productLicense)
		{
			//get license site limit and return false if no site limit (-1)
			int siteLimit = GetLicenseSiteLimit(licenseKeyStr, productLicense);
			if(siteLimit == -1) return false;
			
			//get the number of current sites in the configuration stores
			int configCount = ConfigSite.GetAll().GetLength(0);
			
			//check if current site count equals than the limit
			return (configCount >= siteLimit);
		}
		
		/// <summary>
		/// This checks the license that is passed to return the site limit.  -1 is unlimited.  A free version returns 1.
		/// </summary>
		public static int GetLicenseSiteLimit(string licenseKeyStr, License productLicense)
		{
			// Free versions keep 1; a licensed version uses MaxSites as stored, where -1 means
			// unlimited.
			int maxSites = 1;
			if(!CheckIsFreeVersion(licenseKeyStr, productLicense))
			{
				//have limit only if licensed version
				maxSites = productLicense.MaxSites;
			}
			
			return maxSites;
		}
		
        private Licensing()
        {
        }

        /// <summary>
        /// Holds the last logged activation state so log messages are written only on a change.
        /// </summary>
        private enum activationstate
        {
            notset = 0,
            free = 1,
            licensegood = 2,
            licensefallback = 3
        }
	}
}
