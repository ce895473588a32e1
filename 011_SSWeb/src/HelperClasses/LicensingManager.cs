/*
 * Activates a license key against a remote activation service and reports the outcome as one of a
 * fixed set of result codes. Activate checks the inputs locally first. It then calls DoActivation
 * with the URL from License.GetActivationUrl(true, …), and retries once with the false variant
 * only when the first attempt ends in CommunicationProblem. DoActivation asks a new License to
 * activate itself, maps a refused reply through ParseActivationResult's table of service messages,
 * and checks the product, version and trial expiry on the returned details.
 */
namespace SSWeb.HelperClasses
{
    using System;

    using EvbeDex.Common.ActivationService;
    using EvbeDex.Common.Licensing;

    /// <summary>
    /// Outcome of one activation attempt: a code, an optional message, and license data attached
    /// only on success.
    /// </summary>
    public class ActivationResult
    {
        public enum ResultCodes
        {
            OK,
            NoLicenseKey,
            LicenseKeyInvalid,
            EmailAddressInvalid,
            PasswordInvalid,
            NoMoreActivations,
            LicenseKeyDisabled,
            LicenseKeyExpired,
            LicenseKeyWrongVersion,
            CommunicationProblem,
            OverServerLimit,
            OverSiteLimit,
            OverUserLimit,
            WrongVersion,
            WrongProduct,
            Other,
            CannotAutomaticallyRefresh
        }

        public License LicenseData;
        /// <summary>
        /// Both constructors overwrite this default.
        /// </summary>
        public ResultCodes ResultCode = ResultCodes.NoLicenseKey;
        /// <summary>
        /// Stays empty unless a message was passed, which happens for caught exceptions and for
        /// unrecognised service messages.
        /// </summary>
        public string ResultMessage = "";

        public ActivationResult(ResultCodes code)
        {
            ResultCode = code;
        }

        public ActivationResult(ResultCodes code, string message)
        {
            ResultCode = code;
            ResultMessage = message;
        }
    }

    /// <summary>
    /// Management for licensing activations and checks
    /// </summary>
    public class LicensingManager
    {
        public ActivationResult Activate(ActivationInputs inputs)
        {
            // The first failing check decides the code. Email and password may be missing when an
            // auth token is given.
            if (inputs.LicenseKey.IsNullOrEmpty())
                return new ActivationResult(ActivationResult.ResultCodes.NoLicenseKey);
            if (!License.VerifyLicenseKey(inputs.LicenseKey))
                return new ActivationResult(ActivationResult.ResultCodes.LicenseKeyInvalid);
            if (inputs.AuthEmail.IsNullOrEmpty() && inputs.AuthToken.IsNullOrEmpty())
                return new ActivationResult(ActivationResult.ResultCodes.EmailAddressInvalid);
            if (inputs.AuthPassword.IsNullOrEmpty() && inputs.AuthToken.IsNullOrEmpty())
                return new ActivationResult(ActivationResult.ResultCodes.PasswordInvalid);

            // A communication failure on the first URL, including any exception in DoActivation,
            // leads to one retry on the second URL. The second result is returned whatever it is.
            ActivationResult result = DoActivation(inputs, License.GetActivationUrl(true, "licensing.example"));
            if (result.ResultCode == ActivationResult.ResultCodes.CommunicationProblem)
                result = DoActivation(inputs, License.GetActivationUrl(false, "licensing.example"));

            return result;
        }

        private ActivationResult DoActivation(ActivationInputs ai, string url)
        {
            try
            {
                // LicenseData is set only on this OK result. Every error path returns a new result
                // without it.
                var resultCode = new ActivationResult(ActivationResult.ResultCodes.OK);
                var licdata = new License(string.Empty, string.Empty);
                resultCode.LicenseData = licdata;

                EvbeDex.Common.ActivationService.ActivationResult ar = licdata.Activate(url, ai);
                // A null reply counts as a communication problem, so Activate retries it.
                if (ar == null)
                    return new ActivationResult(ActivationResult.ResultCodes.CommunicationProblem);

                // A refused activation is mapped by its message text.
                if (!ar.Result)
                    return ParseActivationResult(ar);

                if (!ai.MasterProductName.EqualsInvariant(licdata.Details.Product.MasterProductName))
                    return new ActivationResult(ActivationResult.ResultCodes.WrongProduct);

                // A version equal to MaxVersion is accepted; only a higher one is rejected.
                if (ai.ProductVersion > licdata.Details.Product.MaxVersion)
                    return new ActivationResult(ActivationResult.ResultCodes.WrongVersion);

                // Only trial keys are checked for expiry here.
                if (licdata.IsTrialKey && licdata.IsExpired)
                    return new ActivationResult(ActivationResult.ResultCodes.LicenseKeyExpired);

                return resultCode;
            }
            catch (System.Exception e)
            {
                // Any exception, including one from the product and version checks, becomes
                // CommunicationProblem with the exception text, which makes Activate retry.
                return new ActivationResult(ActivationResult.ResultCodes.CommunicationProblem, e.Message);
            }
        }

        private static ActivationResult ParseActivationResult(EvbeDex.Common.ActivationService.ActivationResult result)
        {
            // Messages are matched without regard to case, e.g. "Trial Expired" maps to
            // LicenseKeyExpired. Unlisted messages become Other and keep the service's text.
            switch (result.Message.ToLowerInvariant())
            {
                case "wrong version":
                    return new ActivationResult(ActivationResult.ResultCodes.WrongVersion);
                case "wrong product":
                    return new ActivationResult(ActivationResult.ResultCodes.WrongProduct);
                case "email not sent":
                case "customer not found":
                    return new ActivationResult(ActivationResult.ResultCodes.EmailAddressInvalid);
                case "bad boy":
                    return new ActivationResult(ActivationResult.ResultCodes.PasswordInvalid);
                case "no key matches":
                    return new ActivationResult(ActivationResult.ResultCodes.LicenseKeyInvalid);
                case "no key":
                    return new ActivationResult(ActivationResult.ResultCodes.NoLicenseKey);
                case "no activations remaining":
                    return new ActivationResult(ActivationResult.ResultCodes.NoMoreActivations);
                case "key disabled":
                    return new ActivationResult(ActivationResult.ResultCodes.LicenseKeyDisabled);
                case "trial expired":
                    return new ActivationResult(ActivationResult.ResultCodes.LicenseKeyExpired);
                default:
                    return new ActivationResult(ActivationResult.ResultCodes.Other, result.Message);
            }
        }
    }
}
