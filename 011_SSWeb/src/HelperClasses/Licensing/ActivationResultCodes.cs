namespace SSWeb.HelperClasses.Licensing
{
    /// <summary>
    /// Result codes when attempting to activate a trial
    /// </summary>
    public enum ActivationResultCodes
    {
        /// <summary>
        /// The activation was done
        /// </summary>
        OK,
        /// <summary>
        /// The license key hasnt been entered
        /// </summary>
        NoLicenseKey,
        /// <summary>
        /// The license key isnt valid for anything
        /// </summary>
        LicenseKeyInvalid,
        /// <summary>
        /// The e-mail address is wrong for the login
        /// </summary>
        EmailAddressInvalid,
        /// <summary>
        /// The password is wrong for the login
        /// </summary>
        PasswordInvalid,
        /// <summary>
        /// There are no more activations left on this license key for this program
        /// </summary>
        NoMoreActivations,
        /// <summary>
        /// The authorization key is disabled
        /// </summary>
        LicenseKeyDisabled,
        /// <summary>
        /// The authorization key has expired
        /// </summary>
        LicenseKeyExpired,
        /// <summary>
        /// The current version doesnt match the version that the key was generated for
        /// </summary>
        LicenseKeyWrongVersion,
        /// <summary>
        /// There was a communication problem with the remote web service
        /// </summary>
        CommunicationProblem,
        /// <summary>
        /// There have been too many servers activated
        /// </summary>
        OverServerLimit,
        /// <summary>
        /// There have been too many sites activated
        /// </summary>
        OverSiteLimit,
        /// <summary>
        /// There have been too many users activated
        /// </summary>
        OverUserLimit,
        /// <summary>
        /// A license was provided that isn't for this product or version of RalveLia
        /// </summary>
        WrongVersion,
        /// <summary>
        /// A license was provided that isn't for RalveLia at all
        /// </summary>
        WrongProduct,
        /// <summary>
        /// Not specified, other situation
        /// </summary>
        Other,
        /// <summary>
        /// Doesn't allow automatic refreshes, the online portion must be done at least once per year
        /// </summary>
        CannotAutomaticallyRefresh
    }
}
