/*
 * Lets an administrator or site owner view, test and save the SMTP settings used for emailed
 * reports. The Smtp property converts between the site's stored settings and an SmtpAccount.
 * Reading it builds a fresh account from those settings, and assigning it copies the values back
 * and saves them. On first load the SMTP form control is filled from Smtp, and a notice appears
 * when the application config has a default server or a valid from address. Save checks the
 * license edition and the user's role before assigning the account read from the form to Smtp.
 */
using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Licensing;
using EvbeDex.Common.Licensing.Models;
using EvbeDex.Common.Utilities.Text;
using System;
using System.Web.UI;
using Email = SSWeb.HelperClasses.Email;
using EmailReportSettingsStrings = SSWeb.HelperClasses.Strings.Client.frmEmailReportSettings;

namespace SSWeb.Client
{
    public class frmEmailReportSettings : CustomPage
    {
        protected EvbeDex.Web.WebControls.MenuBar menuItems;
        protected EvbeDex.Web.WebControls.MenuItem btnSave;
        protected EvbeDex.Web.WebControls.MenuItem btnTest;
        protected System.Web.UI.WebControls.Literal lblDefaultMessage;
        protected UpdatePanel UpdatePanel1;
        protected SSWeb.UserControls.SMTPForm SMTP;

        #region Properties

        /// <summary>
        /// Every read loads the site settings again, so the result reflects what is stored and
        /// never unsaved form input.
        /// </summary>
        public Email.SmtpAccount Smtp
        {
            get
            {
                Authentication auth = Authentication.ActiveAccount;

                Email.SmtpAccount smtp = new Email.SmtpAccount();
                
                ConfigSiteSettings config = ConfigSiteSettings.GetOne(auth.SiteID);
                smtp.FromAddress = config.EmailReportFromAddress;
                smtp.FromFriendlyName = config.SmtpFriendlyName;
                smtp.ServerName = config.SMTPServer;
                smtp.ServerPort = config.SmtpPort;
                smtp.UseAuthentication = config.EnableSmtpAuth;
                smtp.UseSSL = config.EnableSmtpSsl;
                smtp.LoginName = config.SmtpAuthUsername;
                smtp.Password = config.SmtpAuthPassword;

                return smtp;
            }
            // Assigning this property is the persist step: all eight values are copied and
            // config.Save() runs right away.
            set
            {
                ConfigSiteSettings config = ConfigSiteSettings.GetOne(Authentication.ActiveAccount.SiteID);
                config.EmailReportFromAddress = value.FromAddress;
                config.SmtpFriendlyName = value.FromFriendlyName;
                config.SMTPServer = value.ServerName;
                config.SmtpPort = value.ServerPort;
                config.EnableSmtpAuth = value.UseAuthentication;
                config.EnableSmtpSsl = value.UseSSL;
                config.SmtpAuthUsername = value.LoginName;
                config.SmtpAuthPassword = value.Password;
                config.Save();
            }
        }
        #endregion

        #region Constructors
        #endregion

        #region Methods
        #endregion

        #region Events
        protected override void OnInit(EventArgs e)
        {
            btnTest.Click += btnTest_Click;
            btnSave.Click += btnSave_Click;
            this.Load += Page_Load;
            base.OnInit(e);
        }
        #endregion

        #region EventHandlers
        protected void Page_Load(Object sender, EventArgs e)
        {
            //handle the page title
            Title = GlobalStrings.EmailSettings;

            if (!IsPostBack)
            {
                SetFields();
                ConfigSettings settings = AppConfigFile.Settings;
                // Either a default server or a valid from address in the application settings is
                // enough to show the shared-configuration notice.
                if (settings.DefaultSMTPServer.HasValue() || Parser.VerifyEmailNoExceptions(settings.FromEmailAddress))
                {
                    ShowShareInfo = true;
                    lblDefaultMessage.Text = EmailReportSettingsStrings.ServerSmtpConfigured;
                }
            }
       }

        private void btnSave_Click(object sender, EventArgs e)
        {
            Save();
        }

        private void SetFields()
        {
            try
            {
                // If the stored settings cannot be loaded into the form, the error is shown
                // instead of breaking the page.
                SMTP.SetupForm(Smtp);
            }
            catch
            {
                ResultFailure = GlobalStrings.Error_LoadingFailed;
            }
        }

        private void btnTest_Click(object sender, EventArgs e)
        {
            if (SMTP.TestSmtpSettings(""))
                ResultSuccess = GlobalStrings.SMTPSuccess;
            else
                ResultFailure = GlobalStrings.SMTPFailure;
        }

        /// <summary>
        /// Saves our configuration
        /// </summary>
        private void Save()
        {
            if (!ValidateSettings())
                return;

            // Saving continues only on the free edition or when the license allows exactly one
            // site; in any other case the method returns without a message.
            if (LicensingHelper.Edition != EditionType.Free && LicensingHelper.ProductLicense.MaxSites != 1)
                return;

            Authentication auth = Authentication.ActiveAccount;
            ConfigUser currentUser = ConfigUser.GetOne(auth.SiteID, auth.Username, Authentication.IsImpersonating);

            try
            {
                // Only a security level of exactly "Admin" or the site owner can save; other users
                // get no success or failure message.
                if (currentUser.SecurityLevel == "Admin" || currentUser.IsSiteOwner)
                {
                    Smtp = SMTP.LoadSmtpAccount();
                    ResultSuccess = GlobalStrings.SettingsSaved;
                }
            }
            catch
            {
                // Any exception while reading the form or saving the settings is reduced to a
                // generic save-failed message.
                ResultFailure = GlobalStrings.Error_SaveFailed;
            }
        }
        #endregion
    }
}
