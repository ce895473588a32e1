/*
 * Validates activation inputs locally, then activates through License.Activate and maps the
 * outcome to an ActivationResult. Activate rejects missing or malformed inputs before any
 * activation call, runs DoActivation, and retries once on CommunicationProblem. DoActivation
 * checks product name, version and trial expiry on the activated license, and
 * ParseActivationResult turns failure messages into result codes.
 */
using System;
using EvbeDex.Common;
using EvbeDex.Common.Licensing;
using EvbeDex.Common.Licensing.Models;

namespace SSWeb.HelperClasses.Licensing
{
    /// <summary>
    /// Manager for processing license requests.
    /// </summary>
    public class LicensingManager
    {
        /// <summary>
        /// Public method to accept inputs and return results for an activation attempt.
        /// </summary>
        /// <param name="inputs">The collection of inputs to use when activating.</param>
        /// <returns>Result of the activation attempt.</returns>
        public ActivationResult Activate(ActivationInputs inputs)
        {
            // Checks run in this order and the first failure decides the code, so an empty key
            // gives NoLicenseKey even when the email is also missing.
            if (inputs.LicenseKey.IsNullOrEmpty())
                return new ActivationResult(ActivationResultCodes.NoLicenseKey);

            if (!License.VerifyLicenseKey(inputs.LicenseKey))
                return new ActivationResult(ActivationResultCodes.LicenseKeyInvalid);

            // A token stands in for email and password: with AuthToken set, both may be empty;
            // without it, both are required.
            if (inputs.AuthEmail.IsNullOrEmpty() && inputs.AuthToken.IsNullOrEmpty())
                return new ActivationResult(ActivationResultCodes.EmailAddressInvalid);

            if (inputs.AuthPassword.IsNullOrEmpty() && inputs.AuthToken.IsNullOrEmpty())
                return new ActivationResult(ActivationResultCodes.PasswordInvalid);

            var result = DoActivation(inputs);

            // Only one retry: a second CommunicationProblem is returned as it is. Exceptions
            // inside DoActivation also come back as CommunicationProblem, so they are retried too.
            if (result.ResultCode == ActivationResultCodes.CommunicationProblem)
                result = DoActivation(inputs);

            return result;
        }

        private ActivationResult DoActivation(ActivationInputs ai)
        {
            try
            {
                var result = new ActivationResult(ActivationResultCodes.OK);

                // The blank License is filled in by Activate; only the OK result returned at the
                // end carries it in LicenseData, since every failure returns a new result without
                // it.
                var license = new License("", null, "", null);
                result.LicenseData = license;

                var ar = license.Activate(ai);

                // A null response counts as a communication problem, which makes Activate retry.
                if (ar == null)
                    return new ActivationResult(ActivationResultCodes.CommunicationProblem);

                if (!ar.Result)
                    return ParseActivationResult(ar);

                if (!ai.MasterProductName.EqualsInvariant(license.Details.Product.MasterProductName))
                    return new ActivationResult(ActivationResultCodes.WrongProduct);

                // A requested version above MaxVersion fails and an equal one passes; 3.2 against
                // a maximum of 3.1 gives WrongVersion.
                if (ai.ProductVersion > license.Details.Product.MaxVersion)
                    return new ActivationResult(ActivationResultCodes.WrongVersion);

                // Only trial licenses are rejected for expiry here; an expired non-trial license
                // still yields OK.
                if (license.IsTrialLicense && license.IsExpired)
                    return new ActivationResult(ActivationResultCodes.LicenseKeyExpired);

                return result;
            }
            catch (Exception e)
            {
                // The exception text becomes the custom message, so the user sees it rather than
                // the text for the code.
                return new ActivationResult(ActivationResultCodes.CommunicationProblem, e.Message);
            }
        }

        private static ActivationResult ParseActivationResult(ActivationApiOutputs result)
        {
            // The whole message is compared without regard to case, so "Trial Expired" gives
            // LicenseKeyExpired; two different messages both map to EmailAddressInvalid.
            switch (result.Message.ToLowerInvariant())
            {
                case "wrong version":
                    return new ActivationResult(ActivationResultCodes.WrongVersion);
                case "wrong product":
                    return new ActivationResult(ActivationResultCodes.WrongProduct);
                case "email not sent":
                case "customer not found":
                    return new ActivationResult(ActivationResultCodes.EmailAddressInvalid);
                case "bad boy":
                    return new ActivationResult(ActivationResultCodes.PasswordInvalid);
                case "no key matches":
                    return new ActivationResult(ActivationResultCodes.LicenseKeyInvalid);
                case "no key":
                    return new ActivationResult(ActivationResultCodes.NoLicenseKey);
                case @"no activations remaining":
                    return new ActivationResult(ActivationResultCodes.NoMoreActivations);
                case @"key disabled":
                    return new ActivationResult(ActivationResultCodes.LicenseKeyDisabled);
                case @"trial expired":
                    return new ActivationResult(ActivationResultCodes.LicenseKeyExpired);
                default:
                    // Unrecognised messages become Other, with the returned text passed on as the
                    // custom message.
                    return new ActivationResult(ActivationResultCodes.Other, result.Message);
            }
        }
    }
}
