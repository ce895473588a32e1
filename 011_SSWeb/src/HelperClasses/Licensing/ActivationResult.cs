using EvbeDex.Common.Licensing;

namespace SSWeb.HelperClasses.Licensing
{
    /// <summary>
    /// Represents the results of an activation attempt.
    /// </summary>
    public class ActivationResult
    {
        /// <summary>
        /// The code that indicates success or failure
        /// </summary>
        public ActivationResultCodes ResultCode = ActivationResultCodes.NoLicenseKey; 
        
        /// <summary>
        /// Message to display to the user (in the UI).
        /// </summary>
        public string ResultMessage = ""; 
        
        /// <summary>
        /// License data for the license key and activation attempted.
        /// </summary>
        public License LicenseData;

        /// <summary>
        /// Constructor that indicates the result code and no message [The UI will look up the appropriate message for the result code]
        /// </summary>
        /// <param name="code">The result code of this attempt</param>
        public ActivationResult(ActivationResultCodes code)
        {
            // ResultMessage stays empty, so the UI picks the message from the result code.
            ResultCode = code;
        }

        /// <summary>
        /// Constructor that indicates the result code and a custom message to display to the user 
        /// [WARNING: This is currently only used for communication problems or isolated situations.  
        /// The result code is the preferred way to display activation problems.  New codes can be added
        /// as new problems are encountered.  New custom messages can be added, but they will be unsupported
        /// and will not be picked up on future product updates.]
        /// </summary>
        /// <param name="code">The result code of this attempt</param>
        /// <param name="message">The custom message to display to the user.</param>
        public ActivationResult(ActivationResultCodes code, string message)
        {
            ResultCode = code;
            ResultMessage = message;
        }
    }
}
