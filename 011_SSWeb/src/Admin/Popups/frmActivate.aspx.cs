/*
 * Walks an administrator through license activation in a popup with two panels, the license key
 * panel and the login panel, whose visibility tells the Next handler which step to run. The first
 * step normalizes and checks the key locally, then asks the activation API about it. Keys whose
 * purchase type is not "owned" are activated at once with fixed credentials, while owned keys
 * switch to the login panel so the second step can activate with the entered email and password. A
 * successful activation stores the returned license data in LicensingHelper and turns the popup
 * into a finish note; every failure path sets ResultFailure.
 */
namespace SSWeb.Admin.Popups
{
    using System;
    using System.Reflection;
    using System.Web.UI.WebControls;
    using EvbeDex.Common.Licensing;
    using EvbeDex.Common.Licensing.Models;
    using SSWeb.HelperClasses;
    using static HelperClasses.Strings;
    using SSWeb.HelperClasses.Licensing;
    using static SSWeb.HelperClasses.Strings.Admin.Popups;
    using Errors = SSWeb.HelperClasses.Strings.Errors;
    using Strings = SSWeb.HelperClasses.Strings;

    /// <summary>
    /// Web page that activates a license
    /// </summary>
    public class frmActivate : CustomPage
    {
        protected EvbeDex.Web.Controls.ButtonBarIcon btnCancel;
        protected EvbeDex.Web.Controls.ButtonBarIcon btnNext;
        protected EvbeDex.HyperControls.SettingsContainer scLicenseKey;
        protected EvbeDex.HyperControls.TextSetting txtLicenseKey;
        protected EvbeDex.HyperControls.SettingsContainer scLogin;
        protected EvbeDex.HyperControls.TextSetting txtEmailAddress;
        protected EvbeDex.HyperControls.PasswordSetting txtPassword;
        protected Literal lblNote;

        /// <summary>
        /// Advances to the next activation step
        /// </summary>
        protected void btnNext_Click(object sender, EventArgs e)
        {
            // The visible panel marks the current step; after a successful activation both panels
            // are hidden, so a further server click runs neither step.
            if (this.scLicenseKey.Visible)
            {
                PerformPage1();
            }
            else if (this.scLogin.Visible)
            {
                PerformPage2();
            }
        }

        /// <summary>
        /// Called when view is instantiated, used to wire event handlers
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            this.btnNext.Click += this.btnNext_Click;

            base.OnInit(e);
        }

        /// <summary>
        /// Page loads
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            this.Title = GlobalStrings.Activate;
        }

        private void PerformPage1()
        {
            if (!this.ValidateSettings())
                return;

            // Normalizes the key in place, e.g. " ab-O1o " becomes "ab-010"; writing it back to
            // the text box matters because Activate reads the key from txtLicenseKey, including on
            // the second step's postback.
            this.txtLicenseKey.Text = this.txtLicenseKey.Text.Trim().Replace("o", "0").Replace("O", "0");

            // ValidityCheck receives the negated result, so it records the error and returns true
            // only when the local format check rejects the key.
            if (ValidityCheck(!License.VerifyLicenseKey(this.txtLicenseKey.Text), Errors.Activation.InvalidLicenseKey))
                return;

            LicenseTypeInfoOutputs info = ActivationApiClient.GetLicenseInformation(this.txtLicenseKey.Text);
            // A null answer is reported as a general activation problem, separately from a key the
            // service says does not exist.
            if (info == null)
            {
                this.ResultFailure = Errors.Activation.ProblemActivating;
                return;
            }

            if (!info.Exists)
            {
                this.ResultFailure = Errors.Activation.InvalidLicenseKey;
                return;
            }

            // The comparison ignores case; the same product name is sent in the activation inputs.
            if (!info.MasterProductName.Equals("RALVELIA", StringComparison.OrdinalIgnoreCase))
            {
                this.ResultFailure = Errors.Activation.KeyForWrongProduct;
                return;
            }

            // Any purchase type other than "owned", compared ignoring case, skips the login panel
            // entirely.
            if (!info.LicensePurchaseType.Equals("owned", StringComparison.OrdinalIgnoreCase))
            {
                //leased, licensee or freebie, no login required.
                Activate("xxxxxx@xxxxxx.com", "xxxxxx");
                return;
            }

            // Switching panels makes the next click run PerformPage2 instead of PerformPage1.
            this.scLicenseKey.Visible = false;
            this.scLogin.Visible = true;
        }

        private void PerformPage2()
        {
            if (!this.ValidateSettings())
                return;

            Activate(this.txtEmailAddress.Text, this.txtPassword.Text);
        }

        private void ShowNote(string functionality)
        {
            this.scLicenseKey.Visible = false;
            this.scLogin.Visible = false;
            this.btnCancel.Visible = false;
            // Repurposes Next as a Finish button that closes the popup on the client.
            this.btnNext.ResourceIDGlobal = "@Finish";
            this.btnNext.ClientSideScriptOnClick = "ClosePopup();";
            // Exact, case-sensitive comparison; any other functionality key, including null, shows
            // the Pro message.
            if (functionality == "ENT")
            {
                this.lblNote.Text = Strings.Admin.Popups.frmActivate.ActivatedSuccessfullyEnt;
            }
            else
            {
                this.lblNote.Text = Strings.Admin.Popups.frmActivate.ActivatedSuccessfullyPro;
            }
        }

        private void Activate(string emailAddress, string password)
        {
            LicensingManager lm = new LicensingManager();
            // The key comes from the text box, so it is the normalized key from the first step;
            // the version is that of the executing assembly.
            ActivationInputs parameters = new ActivationInputs
            {
                AuthEmail = emailAddress,
                AuthPassword = password,
                LicenseKey = this.txtLicenseKey.Text,
                MasterProductName = "RALVELIA",
                ProductVersion = Assembly.GetExecutingAssembly().GetName(false).Version
            };

            ActivationResult result = lm.Activate(parameters);
            var resultCode = result.ResultCode;
            if (resultCode == ActivationResultCodes.OK)
            {
                // All five pieces of returned license data are stored before the note is shown and
                // the application name is refreshed.
                LicensingHelper.CurrentLicenseKey = result.LicenseData.LicenseKey;
                LicensingHelper.CurrentActivationKey = result.LicenseData.EncryptedActivationKey;
                LicensingHelper.CurrentActivationKeyMethod = result.LicenseData.EncryptedActivationKeyMethod;
                LicensingHelper.CurrentActivationSignature = result.LicenseData.ActivationSignature;
                LicensingHelper.CurrentActivationSignatureMethod = result.LicenseData.ActivationSignatureMethod;

                this.ShowNote(result.LicenseData.FunctionalityKey);

                CustomPage.RefreshApplicationFriendlyName();
            }
            else
            {
                // The page stays on its current panel, so the user can correct input and click
                // Next again.
                this.ResultFailure = ActivationResultFriendlyString(result.ResultCode, result.ResultMessage);
            }
        }

        /// <summary>
        /// Maps result codes to error strings, grouping related codes; for Other the service
        /// message is appended after a space, e.g. "&lt;ProblemActivating text&gt;
        /// &lt;message&gt;", and any unlisted code, OK included, falls back to ProblemActivating.
        /// </summary>
        internal static string ActivationResultFriendlyString(SSWeb.HelperClasses.Licensing.ActivationResultCodes code, string customMessage)
        {
            switch (code)
            {
                case ActivationResultCodes.Other:
                    return string.Format("{0} {1}", Errors.Activation.ProblemActivating, customMessage);
                case ActivationResultCodes.LicenseKeyWrongVersion:
                case ActivationResultCodes.WrongVersion:
                    return Errors.Activation.KeyForWrongVersion;
                case ActivationResultCodes.EmailAddressInvalid:
                case ActivationResultCodes.PasswordInvalid:
                    return Errors.Activation.InvalidCredentials;
                case ActivationResultCodes.NoLicenseKey:
                case ActivationResultCodes.LicenseKeyInvalid:
                case ActivationResultCodes.LicenseKeyDisabled:
                    return Errors.Activation.InvalidLicenseKey;
                case ActivationResultCodes.LicenseKeyExpired:
                    return Errors.Activation.LicenseExpired;
                case ActivationResultCodes.NoMoreActivations:
                    return Errors.Activation.NoMoreActivations;
                case ActivationResultCodes.OverServerLimit:
                    return Errors.Activation.OverServerLimit;
                case ActivationResultCodes.OverSiteLimit:
                    return Errors.Activation.OverSiteLimit;
                case ActivationResultCodes.OverUserLimit:
                    return Errors.Activation.OverUserLimit;
                case ActivationResultCodes.WrongProduct:
                    return Errors.Activation.KeyForWrongProduct;
                default:
                    return Errors.Activation.ProblemActivating;
            }
        }

        /// <summary>
        /// Returns the condition unchanged and records the error only when it is true, so callers
        /// can simply return on true.
        /// </summary>
        private bool ValidityCheck(bool condition, string error)
        {
            if (condition)
            {
                this.ResultFailure = error;
            }
            return condition;
        }
    }
}
