using System;
using System.Linq;
using System.Reflection;
using System.Threading;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Utility.Logging;
using EvbeDex.Common;
using EvbeDex.Common.Licensing;
using EvbeDex.Common.Licensing.Models;
using SSWeb.HelperClasses.Files;

namespace SSWeb.HelperClasses.Licensing
{
    /// <summary>
    /// Helper class for licensing in SSWeb.
    /// </summary>
    public static class LicensingHelper
    {
        private static License _productLicenseCache;
        /// <summary>
        /// The cached keys start with a value the config is not expected to hold, so the first read
        /// does not match and the license is built once.
        /// </summary>
        private static string _productLicenseCacheLicenseKey = "1494a2aa-0e78-4062-96af-d60ab19069e4";
        private static string _productLicenseCacheActivationKey = "1494a2aa-0e78-4062-96af-d60ab19069e4";
        private static string _productLicenseCacheActivationSignature = "1494a2aa-0e78-4062-96af-d60ab19069e4";
        /// <summary>
        /// Writers take this lock so that only one thread rebuilds the license at a time; the fast
        /// path reads without it.
        /// </summary>
        private static readonly ReaderWriterLockSlim LicenseLocker = new ReaderWriterLockSlim();

        static LicensingHelper()
        {
            IsStatsCallbackEnabled = true;
        }

        /// <summary>
        /// A property to turn off Stats.aspx callbacks; primarily used for load testing (since no execution is performed)
        /// </summary>
        public static bool IsStatsCallbackEnabled { get; set; }

        /// <summary>
        /// The result of a license check on the in-memory license key, activation key, and signature.
        /// [The result of the check is cached until the license key, activation key or signature changes.]
        /// </summary>
        public static License ProductLicense
        {
            get
            {
                // Check for license cache
                var cache = _productLicenseCache;
                // The cache is used only while all three config values still equal the values it
                // was built from.
                if (cache != null &&
                    CurrentLicenseKey == _productLicenseCacheLicenseKey && CurrentActivationKey == _productLicenseCacheActivationKey && CurrentActivationSignature == _productLicenseCacheActivationSignature)
                {
                    return cache;
                }

                using (LicenseLocker.WriteLock())
                {
                    // The cache is read again under the lock, because another thread may have
                    // rebuilt it while this one waited.
                    cache = _productLicenseCache;

                    // If another thread beat us to it while waiting on the lock
                    if (cache != null &&
                    CurrentLicenseKey == _productLicenseCacheLicenseKey && CurrentActivationKey == _productLicenseCacheActivationKey && CurrentActivationSignature == _productLicenseCacheActivationSignature)
                    {
                        return cache;
                    }

                    // If activation is missing then return a "free" license
                    if (string.IsNullOrEmpty(CurrentActivationKey) || string.IsNullOrEmpty(CurrentActivationSignature))
                    {
                        // Without an activation key or signature, a one-site free license is built
                        // locally and cached like a real one.
                        cache = new License("", null, "", null)
                        {
                            Details = new ActivationKeyContents
                            {
                                Product = new ActivationKeyContents.ProductDetails
                                {
                                    MaxDomains = 1,
                                    MaxUsers = -1,
                                    ProductID = 3,
                                    DisplayName = "RalveLia",
                                    MasterProductName = "RalveLia",
                                    BuyNowUrl = ConfigFileLoader.ContentBuyNowUrl,
                                    InformationUrl = ConfigFileLoader.ContentBuyNowUrl,
                                    LicenseFunctionality = "FREE",
                                    LicenseType = "OWNED",
                                    MaxVersion = Assembly.GetExecutingAssembly().GetName(false).Version,
                                    InternalLicenseKey = "",
                                    ExpiresUtc = null
                                }
                            }
                        };

                        // The license and its keys are stored as a group so that later reads
                        // compare against the same snapshot.
                        _productLicenseCache = cache;
                        _productLicenseCacheLicenseKey = CurrentLicenseKey; 
                        _productLicenseCacheActivationKey = CurrentActivationKey;
                        _productLicenseCacheActivationSignature = CurrentActivationSignature;

                        return cache;
                    }

                    var license = new License(CurrentActivationKey, CurrentActivationKeyMethod, CurrentActivationSignature, CurrentActivationSignatureMethod);
                    _productLicenseCache = license;
                    _productLicenseCacheLicenseKey = CurrentLicenseKey;
                    _productLicenseCacheActivationKey = CurrentActivationKey;
                    _productLicenseCacheActivationSignature = CurrentActivationSignature;

                    return license;
                }
            }
        }

        /// <summary>
        /// Gets if the in-memory license has Enterprise functionality or is limited to a single site
        /// </summary>
        public static bool HasEnterpriseFunctionality
        {
            get
            {
                // A license limited to a single site also counts as having Enterprise
                // functionality here.
                return Edition == EditionType.Enterprise || ProductLicense.MaxSites == 1;
            }
        }

        /// <summary>
        /// Determines the edition of the product based on the license key and the license key returned [if any]
        /// </summary>
        public static EditionType Edition
        {
            get
            {
                // A free license key always means the Free edition, without building the product
                // license.
                if (IsFreeKey(CurrentLicenseKey))
                    return EditionType.Free;

                License productLicense = ProductLicense;

                // Anything other than "ent" or "pro", including a missing functionality value,
                // falls back to Free.
                EditionType edition = EditionType.Free;
                if (productLicense != null)
                {
                    // ReSharper disable once TooManyChainedReferences
                    if (productLicense.Details?.Product?.LicenseFunctionality.HasValue() == true)
                    {
                        // Set edition based on Functionality Key
                        switch (productLicense.FunctionalityKey.ToLowerInvariant())
                        {
                            case "ent":
                                edition = EditionType.Enterprise;
                                break;
                            case "pro":
                                edition = EditionType.Professional;
                                break;
                        }
                    }
                }

                return edition;
            }
        }

        /// <summary>
        /// License Key currently in the AppConfig.
        /// </summary>
        public static string CurrentLicenseKey
        {
            get
            {
                return AppConfigFile.Settings.LicenseKey;
            }
            set
            {
                var cs = AppConfigFile.Settings;

                cs.LicenseKey = value;
                // The whole settings object is written back and the cache is dropped, so the next
                // ProductLicense read rebuilds it.
                AppConfigFile.Settings = cs;
                _productLicenseCache = null;

            }
        }

        /// <summary>
        /// Activation Key currently in the AppConfig.
        /// </summary>
        public static string CurrentActivationKey
        {
            get
            {
                return AppConfigFile.Settings.ActivationKey;
            }
            set
            {
                var cs = AppConfigFile.Settings;

                cs.ActivationKey = value;
                AppConfigFile.Settings = cs;

                _productLicenseCache = null;
            }
        }

        /// <summary>
        /// Activation Signature currently in the AppConfig.
        /// </summary>
        public static string CurrentActivationSignature
        {
            get
            {
                return AppConfigFile.Settings.ActivationSignature;
            }
            set
            {
                var cs = AppConfigFile.Settings;

                cs.ActivationSignature = value;
                AppConfigFile.Settings = cs;

                _productLicenseCache = null;
            }
        }

        /// <summary>
        /// Activation Key Method currently in the AppConfig.
        /// </summary>
        public static string CurrentActivationKeyMethod
        {
            get
            {
                return AppConfigFile.Settings.ActivationKeyMethod;
            }
            set
            {
                var cs = AppConfigFile.Settings;

                cs.ActivationKeyMethod = value;
                AppConfigFile.Settings = cs;

                _productLicenseCache = null;
            }
        }

        /// <summary>
        /// Activation Signature Method currently in the AppConfig.
        /// </summary>
        public static string CurrentActivationSignatureMethod
        {
            get
            {
                return AppConfigFile.Settings.ActivationSignatureMethod;
            }
            set
            {
                var cs = AppConfigFile.Settings;

                cs.ActivationSignatureMethod = value;
                AppConfigFile.Settings = cs;
                _productLicenseCache = null;

            }
        }

        /// <summary>
        /// Returns if the license is still the free version
        /// </summary>
        public static bool IsFree
        {
            get
            {
                return IsFreeKey(CurrentLicenseKey);
            }
        }

        /// <summary>
        /// Returns whether a license is activated.  Note that this only returns if the ProductLicense activation is valid, and so the
        /// in-memory license key which drives the License Key object will not match if the user has changed the license key but not gone to the activation page yet.
        /// [Consider using IsFreeKey to check if license has been switched to a free one but not activated yet.]
        /// </summary>
        public static bool IsLicenseActivated
        {
            get
            {
                var productLicense = ProductLicense;

                // A null license or a null license key means the license is not activated.
                if (productLicense == null || productLicense.LicenseKey == null)
                    return false;

                // Always valid until user switches out of free license
                if (IsFreeKey(productLicense.LicenseKey))
                    return true;

                // Once the user types a new key, the cached license no longer matches it and stays
                // unactivated until activation runs again.
                if (!productLicense.LicenseKey.EqualsInvariant(CurrentLicenseKey))
                    return false;

                if (!productLicense.IsActivated)
                    return false;

                if ((productLicense.IsTrialLicense) && productLicense.IsExpired)
                    return false;

                // An empty master product name is accepted; any other value must be RALVELIA,
                // compared without regard to case.
                if (productLicense.Details.Product.MasterProductName.HasValue() &&
                    !productLicense.Details.Product.MasterProductName.EqualsInvariant("RALVELIA"))
                    return false;

                // A license whose MaxVersion is lower than this assembly's version cannot run this
                // build.
                if (productLicense.Details.Product.MaxVersion < Assembly.GetExecutingAssembly().GetName(false).Version)
                    return false;

                return true;
            }
        }

        /// <summary>
        /// Checks to sees if key is in the list of hard-coded Free versions
        /// </summary>
        /// <param name="key">The key that should be checked</param>
        /// <returns></returns>
        private static bool IsFreeKey(string key)
        {
            // A null key, an empty key and the placeholder key all count as free.
            return key == null || 
                   key == "XXXXXX-XXXXXX-XXXXXX-XXXXXX-XXXXXX-XXXXXX" ||
                   key == "";
        }

        /// <summary>
        /// Checks to sees if internal string is in the list of hard-coded Free versions or the license is null or the key is unactivated
        /// </summary>
        /// <param name="licenseKeyStr">The key that should be checked</param>
        /// <param name="productLicense">The product license object (for the currently in-memory key) that should be checked</param>
        /// <returns>True if the license being checked is free; false otherwise</returns>
        private static bool CheckIsFreeVersion(string licenseKeyStr, License productLicense)
        {
            // Check for free key from webpage
            if (!licenseKeyStr.HasValue() || IsFreeKey(licenseKeyStr))
                return true;

            // Check for free product license object from cache
            if (productLicense == null)
                return true;

            // Check for free key library loaded object
            if (!productLicense.LicenseKey.HasValue()) 
                return true;

            // Check for expired key
            if (productLicense.IsExpired) 
                return true;

            // Otherwise, is not home version
            return false;
        }

        /// <summary>
        /// Writes an activation message to the SSWeb log
        /// </summary>
        /// <param name="operationLog">The String of the Activated License's information</param>
        public static void ActivationLogger(string operationLog)
        {
            try
            {
                // The timestamp is written as hours, minutes and seconds only, for example
                // "14:05:09 text" followed by two blank lines.
                Log.SSWeb.Add(string.Format("{0:HH}:{0:mm}:{0:ss} {1}\r\n\r\n", DateTime.Now, operationLog.Trim()), EvbeDex.Common.Logging.LogLevels.Unknown);
            }
            catch (Exception ex)
            {
                Log.SSWeb.AddException(ex);
            }
        }

        /// <summary>
        /// Checks to see if the current number of sites is over the license site limit
        /// </summary>
        /// <returns>True if there are 1 or more sites over their limit; false otherwise</returns>
        public static bool CheckIsOverLimit()
        {
            // The site limit is checked against the configured key and the cached product license.
            return CheckIsOverLimit(CurrentLicenseKey, ProductLicense);
        }

        /// <summary>
        /// Checks to see if the current number of sites is over the license site limit, the keys are for comparing Free vs Enterprise responses
        /// </summary>
        /// <param name="licenseKeyStr">The key that should be checked</param>
        /// <param name="productLicense">The product license object (for the currently in-memory key) that should be checked</param>
        /// <returns>True if there are 1 or more sites over their limit; false otherwise, always false for enterprise keys</returns>
        private static bool CheckIsOverLimit(string licenseKeyStr, License productLicense)
        {
            var maxSites = GetLicenseSiteLimit(licenseKeyStr, productLicense);

            // Enterprise
            if (maxSites == -1)
                return false;

            // Sites beyond the limit count as over, for example 3 sites with a limit of 2; exactly
            // 2 sites is not over.
            return ConfigSite.GetAll().Length > maxSites;
        }

        /// <summary>
        /// Checks to see if the current number of sites is at or over the license site limit
        /// </summary>
        /// <returns>True if there are 1 or more sites at or over their limit; false otherwise</returns>
        public static bool CheckIsAtOrOverLimit()
        {
            return CheckIsAtOrOverLimit(CurrentLicenseKey, ProductLicense);
        }

        /// <summary>
        /// Checks to see if the current number of sites is at or over the license site limit, the keys are for comparing Free vs Enterprise responses
        /// </summary>
        /// <param name="licenseKeyStr">The key that should be checked</param>
        /// <param name="productLicense">The product license object (for the currently in-memory key) that should be checked</param>
        /// <returns>True if there are 1 or more sites at or over their limit; false otherwise, always false for enterprise keys</returns>
        private static bool CheckIsAtOrOverLimit(string licenseKeyStr, License productLicense)
        {
            var maxSites = GetLicenseSiteLimit(licenseKeyStr, productLicense);

            // Enterprise
            if (maxSites == -1)
                return false;

            // Reaching the limit also counts, so with a limit of 1 a single site returns true;
            // this is used to stop further sites being added.
            return ConfigSite.GetAll().Length >= maxSites;
        }

        /// <summary>
        /// Gets the number of sites the license is authorized for
        /// </summary>
        /// <returns>MaxSites - 1=default, -1=unlimited</returns>
        public static int GetLicenseSiteLimit()
        {
            return GetLicenseSiteLimit(CurrentLicenseKey, ProductLicense);
        }

        /// <summary>
        /// Gets the number of sites the license is authorized for
        /// </summary>
        /// <param name="licenseKeyStr">The key that should be checked</param>
        /// <param name="productLicense">The product license object (for the currently in-memory key) that should be checked</param>
        /// <returns>MaxSites - 1=default, -1=unlimited</returns>
        private static int GetLicenseSiteLimit(string licenseKeyStr, License productLicense)
        {
            // First setup license site max to be 1
            int maxSites = 1;

            // Verify that it is a valid license
            if (!CheckIsFreeVersion(licenseKeyStr, productLicense))
                maxSites = productLicense.MaxSites;

            // Free keys, missing licenses and expired licenses all get a limit of 1; otherwise the
            // license's MaxSites is returned, where -1 means unlimited.
            return maxSites;
        }

        /// <summary>
        /// Attempts to refresh the current activation using the reactivation token and the original license key.
        /// </summary>
        /// <returns>Returns a result that indicates if the refresh/reactivation was successful...if not, then the CannotAutomaticallyRefresh code means the user is a trial user and should manually reactivate.</returns>
        public static ActivationResult RefreshActivation()
        {
            var lic = ProductLicense;
            // An owned license can only be refreshed with its reactivation token; without one the
            // user must reactivate by hand.
            if (lic.IsOwnedLicense && lic.Details.ReactivationToken.IsNullOrEmpty())
            {
                return new ActivationResult(ActivationResultCodes.CannotAutomaticallyRefresh);
            }

            var lm = new LicensingManager();
            var inputs = new ActivationInputs
            {
                LicenseKey = lic.LicenseKey,
                MasterProductName = "RALVELIA",
                ProductVersion = Assembly.GetExecutingAssembly().GetName(false).Version,
                IsReactivation = true
            };

            if (lic.IsOwnedLicense)
            {
                inputs.AuthToken = lic.Details.ReactivationToken;
            }
            else
            {
                inputs.AuthEmail = "xxxxxx@xxxxxx.com";
                inputs.AuthPassword = "xxxxxx";
            }

            // The refresh goes through the same validation and retry path as a normal activation.
            return lm.Activate(inputs);
        }
    }
}
