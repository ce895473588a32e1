/*
 * Activate builds an ActivationRequest from the caller's license key, email and password, adds
 * this machine's name and a fixed product name and version, trims the text fields, and passes the
 * request to LicensingManager.Activate. On an OK result it copies the returned license data into
 * the shared Licensing state and returns true. For any other result it returns false and sets
 * ErrorText to a string specific to that result code, and the caller also receives the full
 * result.
 */
using System;
using System.Reflection;
using System.Security.Cryptography;
using EvbeDex.Common;
using SSWeb.HelperClasses;

namespace SSWeb.HelperClasses.Licensing
{
    /// <summary>
    /// Helper class to simplify rendering of pages relating to activation.
    /// </summary>
    public class ActivationHelper
    {
        /// <summary>
        /// Default no argument constructor
        /// </summary>
        public ActivationHelper()
        {
        }

        /// <summary>
        /// Activate with the specified parameters
        /// </summary>
        /// <param name="emailAddress"></param>
        /// <param name="licenseKey"></param>
        /// <param name="password"></param>
        /// <param name="ErrorText"></param>
        /// <param name="result"></param>
        /// <returns></returns>
        public static bool Activate(string licenseKey, string emailAddress, string password, out string ErrorText, out ActivationResult result)
        {
            LicensingManager manager = new LicensingManager();
            ActivationRequest request = new ActivationRequest();
            request.Email = emailAddress;
            request.LicenseKey = licenseKey;
            // The machine name is sent upper-cased, so a host named web01 is reported as WEB01.
            request.MachineName = Environment.MachineName.ToUpper();
            request.MasterProductName = "RalveLia";
            request.MasterProductVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString(1);
            request.Password = password;
            // Trimming runs only after every field has been set, so leading and trailing
            // whitespace typed around the key, email or password never reaches the manager; a
            // field assigned after this call would not be trimmed.
            request.VerifyAndClean();

            // An out parameter must be assigned on every path, so it is set here first; it stays
            // empty on success and for any result code that has no case below.
            ErrorText = "";

            result = manager.Activate(request);
            switch (result.ResultCode)
            {
                // Only on success is the returned license data written into the shared Licensing
                // state that the rest of the application reads; failed attempts leave that state
                // as it was.
                case ActivationResult.ResultCodes.OK:
                    Licensing.CurrentLicenseKey = result.LicenseData.LicenseKey;
                    Licensing.ProductLicense.CustomerEmail = result.LicenseData.CustomerEmail;
                    Licensing.ProductLicense.LicenseKey = result.LicenseData.LicenseKey;
                    Licensing.ProductLicense.ProductID = result.LicenseData.ProductID;
                    Licensing.ProductLicense.LicensePurchaseType = result.LicenseData.LicensePurchaseType;
                    Licensing.ProductLicense.ExpirationDate = result.LicenseData.ExpirationDate;
                    Licensing.CurrentActivationKey = result.LicenseData.ActivationString;
                    return true;
                case ActivationResult.ResultCodes.CommunicationProblem:
                    ErrorText = "ActivationErrorCommunicationProblem";
                    break;
                case ActivationResult.ResultCodes.EmailAddressInvalid:
                    ErrorText = "ActivationErrorEmailAddressInvalid";
                    break;
                case ActivationResult.ResultCodes.LicenseKeyDisabled:
                    ErrorText = "ActivationErrorLicenseKeyDisabled";
                    break;
                case ActivationResult.ResultCodes.LicenseKeyExpired:
                    ErrorText = "ActivationErrorLicenseKeyExpired";
                    break;
                case ActivationResult.ResultCodes.LicenseKeyInvalid:
                    ErrorText = "ActivationErrorLicenseKeyInvalid";
                    break;
                case ActivationResult.ResultCodes.LicenseKeyWrongVersion:
                    ErrorText = "ActivationErrorLicenseKeyWrongVersion";
                    break;
                case ActivationResult.ResultCodes.NoLicenseKey:
                    ErrorText = "ActivationErrorNoLicenseKey";
                    break;
                case ActivationResult.ResultCodes.NoMoreActivations:
                    ErrorText = "ActivationErrorNoMoreActivations";
                    break;
                case ActivationResult.ResultCodes.Other:
                    ErrorText = "ActivationErrorOther";
                    break;
                case ActivationResult.ResultCodes.OverServerLimit:
                    ErrorText = "ActivationErrorOverServerLimit";
                    break;
                case ActivationResult.ResultCodes.OverSiteLimit:
                    ErrorText = "ActivationErrorOverSiteLimit";
                    break;
                case ActivationResult.ResultCodes.OverUserLimit:
                    ErrorText = "ActivationErrorOverUserLimit";
                    break;
                case ActivationResult.ResultCodes.PasswordInvalid:
                    ErrorText = "ActivationErrorPasswordInvalid";
                    break;
                case ActivationResult.ResultCodes.WrongProduct:
                    ErrorText = "ActivationErrorWrongProduct";
                    break;
                case ActivationResult.ResultCodes.WrongVersion:
                    ErrorText = "ActivationErrorWrongVersion";
                    break;
            }

            // Every result other than OK ends here with false; callers tell the failures apart by
            // ErrorText or result.ResultCode.
            return false;
        }
    }
}
