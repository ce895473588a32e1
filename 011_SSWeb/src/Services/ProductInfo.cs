/*
 * Exposes an ASMX web service through which an authenticated caller can read product and license
 * details and activate a license in two steps. Every web method first checks the auth user name
 * and password with ServiceFunctions.AuthenticateWithException, and turns a failed check into a
 * failed result instead of going on. SetLicenseKey verifies a key and stores it in
 * LicensingHelper.CurrentLicenseKey. ActivateLicenseKey later reads that stored key and sends it
 * with the account credentials to LicensingManager. On success it writes the returned key,
 * activation key, signature and their method values back into LicensingHelper. Each method returns
 * a small struct carrying Result, ResultCode and Message.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.Services;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.Interfaces;
using RalveLia.Config.Remoting.POCO;
using SSWeb.HelperClasses.Licensing;
using EvbeDex.Common.Attributes;
using Newtonsoft.Json;

namespace SSWeb.Services
{
    /// <summary>
    /// Product Info web service
    /// </summary>
    [WebService(Namespace = "http://www.vendor.example/stats/ProductInfo.asmx", Description = @"This web service contains methods that can be used to automatically activate a license key during automated installations.")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [ToolboxItem(false)]
    public class ProductInfo : WebService
    {
        /// <param name="authUserName">Authentication User Name</param>
        /// <param name="authPassword">Authentication Password</param>
        /// <param name="UserName">The email address of the user account associated with the license key.</param>
        /// <param name="Password">The password associated with the license key.</param>
        [WebMethod(Description = @"Activates the license key set by the SetLicenseKey function.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        [WebMethodInput("UserName", "The email address of the user account with Northwind Labs associated with the license key.")]
        [WebMethodInput("Password", "The password associated with the license key.")]
        public GenericResult ActivateLicenseKey(string authUserName, string authPassword, string UserName, string Password)
        {
            // GenericResult is a struct, so until the lines below set them, Message is null,
            // Result is false and ResultCode is 0.
            var result = new GenericResult();

            // A failed authentication returns at once with ResultCode -403 and the exception's
            // message, so no activation is attempted.
            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                result.Result = false;
                result.ResultCode = -403;
                result.Message = ex.Message;
                return result;
            }

            try
            {
                // The license key is not a parameter of this method: it is whatever SetLicenseKey
                // last stored in LicensingHelper.CurrentLicenseKey, so that call has to come
                // first. ProductVersion is the full version of the assembly running this service.
                var activationInputs = new EvbeDex.Common.Licensing.ActivationInputs
                {
                    AuthEmail = UserName, 
                    AuthPassword = Password, 
                    LicenseKey = LicensingHelper.CurrentLicenseKey,
                    MasterProductName = "RALVELIA",
                    ProductVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName(false).Version
                };
                var mgr = new LicensingManager();
                // The outcome of the activation is decided only by actResult.ResultCode in the
                // switch below.
                var actResult = mgr.Activate(activationInputs);
                switch (actResult.ResultCode)
                {
                    // Only an OK result writes anything back. The key returned in LicenseData
                    // replaces the key set earlier, and the activation key, signature and their
                    // method values are stored with it.
                    case SSWeb.HelperClasses.Licensing.ActivationResultCodes.OK:
                        {
                            LicensingHelper.CurrentLicenseKey = actResult.LicenseData.LicenseKey;
                            LicensingHelper.CurrentActivationKey = actResult.LicenseData.EncryptedActivationKey;
                            LicensingHelper.CurrentActivationKeyMethod = actResult.LicenseData.EncryptedActivationKeyMethod;
                            LicensingHelper.CurrentActivationSignature = actResult.LicenseData.ActivationSignature;
                            LicensingHelper.CurrentActivationSignatureMethod = actResult.LicenseData.ActivationSignatureMethod;
                            // This is called after all five license values have been written, and
                            // only when activation succeeded.
                            HelperClasses.CustomPage.RefreshApplicationFriendlyName();
                            result.Result = true;
                            result.Message = actResult.ResultMessage;
                            // On success the returned code is the integer value of
                            // ActivationResultCodes.OK, not the 1 that the other methods in this
                            // service use.
                            result.ResultCode = (int)ActivationResultCodes.OK;
                        }
                        break;
                    // Any other activation code is passed through as its integer value, together
                    // with the manager's message, and LicensingHelper is left unchanged.
                    default:
                        {
                            result.Result = false;
                            result.Message = actResult.ResultMessage;
                            result.ResultCode = (int)actResult.ResultCode;
                        }
                        break;
                }
                return result;
            }
            catch (Exception ex)
            {
                // Any exception, including one thrown while the OK branch is storing values, gives
                // ResultCode -1 and a fixed prefix before the exception message. Values already
                // written to LicensingHelper before the exception stay written.
                result.Result = false;
                result.ResultCode = -1;
                result.Message = "An error occurred while activating the license key. " + ex.Message;
                return result;
            }
        }

        /// <param name="authUserName">Authentication User Name</param>
        /// <param name="authPassword">Authentication Password</param>
        [WebMethod(Description = @"Returns information about the current product license.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        public LicenseInfoResult GetLicenseInfo(string authUserName, string authPassword)
        {
            // The result starts with LicenseKey null. It stays null on every failure path, because
            // only the success path assigns it.
            var result = new LicenseInfoResult();

            try
            {
                // A failed authentication here sets ResultCode -1, the same code used below when
                // reading the license fails. Only the message tells the two cases apart.
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                result.Result = false;
                result.ResultCode = -1;
                result.Message = ex.Message;
                return result;
            }

            try
            {
                // The success fields are set before ProductLicense is read. If that read throws,
                // the catch overwrites them with failure values.
                result.Result = true;
                result.ResultCode = 1;
                result.Message = string.Empty;
                result.LicenseKey = LicensingHelper.ProductLicense.LicenseKey;
                return result;
            }
            catch (Exception ex)
            {
                result.Result = false;
                result.ResultCode = -1;
                result.Message = "An error occurred while getting license information. " + ex.Message;
                return result;
            }
        }

        /// <param name="authUserName">Authentication User Name</param>
        /// <param name="authPassword">Authentication Password</param>
        [WebMethod(Description = @"Returns the product name, version, and edition of the RalveLia installation.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        public ProductInfoResult GetProductInfo(string authUserName, string authPassword)
        {
            // ProductName, ProductVersion and FeatureSet are filled one by one below. If one of
            // them throws, the fields set before it are still returned, with Result false.
            var result = new ProductInfoResult();

            try
            {
                // As in ActivateLicenseKey, a failed authentication returns ResultCode -403.
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                result.Result = false;
                result.ResultCode = -403;
                result.Message = ex.Message;
                return result;
            }

            try
            {
                result.ProductName = LicensingHelper.ProductLicense.ProductName;
                result.ProductVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName(false).Version.ToString(3);
                // FeatureSet is the text form of LicensingHelper.Edition.
                result.FeatureSet = LicensingHelper.Edition.ToString();
                result.Result = true;
                result.ResultCode = 1;
                result.Message = string.Empty;
                return result;
            }
            catch (Exception ex)
            {
                result.Result = false;
                result.ResultCode = -1;
                result.Message = "An error occurred while getting the Product information. " + ex.Message;
                return result;
            }
        }

        /// <param name="authUserName">Authentication User Name</param>
        /// <param name="authPassword">Authentication Password</param>
        /// <param name="key">The license key to set for the product.</param>
        [WebMethod(Description = @"Sets a license key to ready it for activation.  This should be followed with a call to ActivateLicenseKey.")]
        [WebMethodInput("authUserName", "")]
        [WebMethodInput("authPassword", "")]
        [WebMethodInput("key", "The license key to set for the product.")]
        public GenericResult SetLicenseKey(string authUserName, string authPassword, string key)
        {
            // This method only stores a key. Activation is a separate ActivateLicenseKey call,
            // which reads the stored key back.
            var result = new GenericResult();

            try
            {
                ServiceFunctions.AuthenticateWithException(authUserName, authPassword);
            }
            catch (Exception ex)
            {
                result.Result = false;
                result.ResultCode = -403;
                result.Message = ex.Message;
                return result;
            }
            // VerifyLicenseKey runs outside any try block, so an exception from it reaches the
            // caller as a service fault instead of a failed GenericResult. A key that fails
            // verification leaves the previously stored key in place.
            if (EvbeDex.Common.Licensing.License.VerifyLicenseKey(key))
            {
                LicensingHelper.CurrentLicenseKey = key;
                result.Result = true;
                result.ResultCode = 1;
                result.Message = string.Empty;
                return result;
            }
            else
            {
                result.Result = false;
                result.ResultCode = -1;
                result.Message = "License Key could not be verified.";
                return result;
            }
        }

        /// <summary>
        /// This is the result of ActivateLicenseKey and SetLicenseKey. Here -403 means failed
        /// authentication and -1 means another failure. Success is 1 from SetLicenseKey, or the OK
        /// activation code from ActivateLicenseKey, which also passes other activation codes
        /// through.
        /// </summary>
        public struct GenericResult
        {
            /// <summary>
            /// A text message explaining the results of the operation, including the reason for any failures.
            /// </summary>
            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            /// <summary>
            /// Returns true if the function call was successful.
            /// </summary>
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            /// <summary>
            /// A result code, which differs by function.
            /// </summary>
            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;
        }

        /// <summary>
        /// This is the result of GetLicenseInfo. Success is ResultCode 1, and every failure,
        /// including a failed authentication, is -1.
        /// </summary>
        public struct LicenseInfoResult
        {
            /// <summary>
            /// The license key currently active on this RalveLia installation.
            /// </summary>
            [WebServiceDescription("The license key currently active on this RalveLia installation.")]
            public string LicenseKey;

            /// <summary>
            /// A text message explaining the results of the operation, including the reason for any failures.
            /// </summary>
            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            /// <summary>
            /// Returns true if the function call was successful.
            /// </summary>
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            /// <summary>
            /// A result code, which differs by function.
            /// </summary>
            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;
        }

        /// <summary>
        /// This is the result of GetProductInfo. Success is ResultCode 1, a failed authentication
        /// is -403 and an error while reading product details is -1.
        /// </summary>
        public struct ProductInfoResult
        {
            /// <summary>
            /// Indicates what edition of the product is running on this installation.  Can be one of the following:<ul><li>Enterprise</li><li>Professional</li><li>Free</li></ul>
            /// </summary>
            [WebServiceDescription(@"Indicates what edition of the product is running on this installation.  Can be one of the following:<ul><li>Enterprise</li><li>Professional</li><li>Free</li></ul>")]
            public string FeatureSet;

            /// <summary>
            /// A text message explaining the results of the operation, including the reason for any failures.
            /// </summary>
            [WebServiceDescription("A text message explaining the results of the operation, including the reason for any failures.")]
            public string Message;

            /// <summary>
            /// The full product name.
            /// </summary>
            [WebServiceDescription(@"The full product name.")]
            public string ProductName;

            /// <summary>
            /// The 3 part version of the product, in the format ###.###.###.
            /// </summary>
            [WebServiceDescription("The 3 part version of the product, in the format ###.###.###.")]
            public string ProductVersion;

            /// <summary>
            /// Returns true if the function call was successful.
            /// </summary>
            [WebServiceDescription("Returns true if the function call was successful.")]
            public bool Result;

            /// <summary>
            /// A result code, which differs by function.
            /// </summary>
            [WebServiceDescription("A result code, which differs by function.")]
            public int ResultCode;
        }
    }
}
