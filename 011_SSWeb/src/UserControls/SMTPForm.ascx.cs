using System;
using EvbeDex.Common.Network.SmtpClient;
using EvbeDex.HyperControls;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Email;

namespace SSWeb.UserControls
{
    public class SMTPForm : System.Web.UI.UserControl
    {
        protected SettingsContainer EmailSettingsContainer;
        protected SettingsHeader DefaultEmailSetupHeader;
        protected TextSetting txtFromAddress;
        protected TextSetting txtFromFriendlyName;
        protected TextSetting txtServerName;
        protected DropDownSetting ddlEncryption;
        protected NumberSetting txtServerPort;
        protected CheckBoxSetting chkAllowSiteOveride;
        protected CheckBoxSetting chkUseSmtpAuth;
        protected TextSetting txtLoginName;
        protected PasswordSetting txtLoginPassword1;
        protected PasswordSetting txtLoginPassword2;

        ///<summary>
        /// Determines whether the label column is allowed to wrap the text and lose width or keep the width
        /// and force wrapping.
        ///</summary>
        public bool ShortLabelColumn
        {
            get
            {
                return EmailSettingsContainer.ShortLabelColumn;
            }
            set
            {
                EmailSettingsContainer.ShortLabelColumn = value;
            }
        }

        /// <summary>
        /// Determines the visibility of the AllowSiteOverride checkbox
        /// </summary>
        public bool AllowSiteOverideVisible
        {
            get
            {
                return chkAllowSiteOveride.Visible;
            }
            set
            {
                chkAllowSiteOveride.Visible = value;
            }
        }

        /// <summary>
        /// Determines the visibility of the header row
        /// </summary>
        public bool HeaderVisible
        {
            get
            {
                return DefaultEmailSetupHeader.Visible;
            }
            set
            {
                DefaultEmailSetupHeader.Visible = value;
            }
        }
        /// <summary>
        /// Gets whether user is using authentication
        /// </summary>
        public bool IsAuthenticationUsed
        {
            get { return chkUseSmtpAuth.Checked; }
        }

        /// <summary>
        /// Gets the authentication password
        /// </summary>
        public string AuthPassword
        {
            get { return txtLoginPassword1.Text.Trim(); }
        }

        /// <summary>
        /// Full SMTP username
        /// </summary>
        public string AuthUsername
        {
            get { return txtLoginName.Text.Trim(); }
            set { txtLoginName.Text = value.Trim(); }
        }

        /// <summary>
        /// Determines the visibility of the FriendlyName row
        /// </summary>
        public bool FriendlyNameVisible
        {
            get
            {
                return txtFromFriendlyName.Visible;
            }
            set
            {
                txtFromFriendlyName.Visible = value;
            }
        }

        public bool PasswordEntered
        {
            // Both boxes must match and be non-empty; an empty pair means the password was left
            // unchanged.
            get { return txtLoginPassword1.Text.EqualsInvariant(txtLoginPassword2.Text) && txtLoginPassword1.Text.Length > 0; }
        }

        /// <summary>
        /// Gets whether SSL is selected as the encryption option
        /// </summary>
        public bool UseSSL
        {
            get { return ddlEncryption.SelectedValue == GlobalStrings.UseSSL; }
        }

        /// <summary>
        /// Sets the focus to the top of the form
        /// </summary>
        public override void Focus()
        {
            txtFromAddress.Focus();
        }

        /// <summary>
        /// Loads the encryption options and maps the Load event
        /// </summary>
        /// <param name="e"></param>
        protected override void OnInit(System.EventArgs e)
        {
            // On first load only, load the encrypt options
            if (!IsPostBack)
            {
                ddlEncryption.Items.Clear();
                ddlEncryption.Items.Add(GlobalStrings.None);
                ddlEncryption.Items.Add(GlobalStrings.UseSSL);
            }
            // Map the PageLoad event
            this.Load += new System.EventHandler(Page_Load);
            base.OnInit(e);
        }
        /// <summary>
        /// Handles the Load event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void Page_Load(object sender, System.EventArgs e)
        {
            if (EmailSettingsContainer.ShortLabelColumn)
            {
                txtFromAddress.Columns = 30;
                txtFromFriendlyName.Columns = 30;
                txtServerName.Columns = 30;
                txtLoginName.Columns = 30;
            }

            // Login fields follow the checkbox on every load, so they are disabled and not
            // editable while authentication is off.
            if (chkUseSmtpAuth.Checked)
            {
                txtLoginName.Enabled = true;
                txtLoginPassword1.Enabled = true;
                txtLoginPassword2.Enabled = true;
            }
            else
            {
                txtLoginName.Enabled = false;
                txtLoginPassword1.Enabled = false;
                txtLoginPassword2.Enabled = false;
            }
        }

        /// <summary>
        /// Loads all data in a SMTP account
        /// </summary>
        /// <returns></returns>
        public SmtpAccount LoadSmtpAccount()
        {
            SmtpAccount emailAccount = new SmtpAccount();
            int number;
            // A blank, zero or unparsable port falls back to 25, as TryParse leaves 0 on failure.
            Int32.TryParse(txtServerPort.Text, out number);
            if (number == 0)
                number = 25;
            emailAccount.FromAddress = txtFromAddress.Text;
            emailAccount.FromFriendlyName = txtFromFriendlyName.Visible ? txtFromFriendlyName.Text : "";
            emailAccount.ServerPort = number;
            emailAccount.LoginName = txtLoginName.Text;
            // This account is newly created, so when no new password is entered the value is
            // whatever SmtpAccount starts with, not a saved one.
            emailAccount.Password = PasswordEntered ? txtLoginPassword1.Text : emailAccount.Password;
            emailAccount.ServerName = txtServerName.Text;
            emailAccount.UseAuthentication = chkUseSmtpAuth.Checked;
            emailAccount.UseSSL = UseSSL;

            // The override flag is set only when its checkbox is shown, otherwise the account
            // keeps its initial value.
            if (AllowSiteOverideVisible)
                emailAccount.AllowSiteOverride = chkAllowSiteOveride.Checked;

            return emailAccount;
        }

        /// <summary>
        /// Setups the form
        /// </summary>
        /// <param name="item"></param>
        public void SetupForm(SmtpAccount item)
        {
            txtFromAddress.Text = item.FromAddress;
            // A hidden friendly name row is neither filled nor read, matching LoadSmtpAccount,
            // which stores an empty name then.
            if (txtFromFriendlyName.Visible)
                txtFromFriendlyName.Text = item.FromFriendlyName;
            txtServerName.Text = item.ServerName;
            txtServerPort.Text = item.ServerPort.ToString();

            if (AllowSiteOverideVisible)
                chkAllowSiteOveride.Checked = item.AllowSiteOverride;

            chkUseSmtpAuth.Checked = item.UseAuthentication;
            // The selected value must be one of the two items added in OnInit, so setup should run
            // after init.
            ddlEncryption.SelectedValue = item.UseSSL ? GlobalStrings.UseSSL : ddlEncryption.SelectedValue = GlobalStrings.None;

            txtLoginName.Text = item.LoginName;
            // Both password boxes get the stored password so PasswordEntered is true and a later
            // save keeps it.
            txtLoginPassword1.Text = item.Password;
            txtLoginPassword2.Text = item.Password;
        }

        /// <summary>
        /// Tests to make sure the SMTP settings are valid
        /// </summary>
        /// <returns></returns>
        public bool TestSmtpSettings(string password = "")
        {
            CustomPage statsPage = this.Page as CustomPage;

            // Assumes the hosting page is a CustomPage; on any other page the cast gives null and
            // this call throws.
            if (!statsPage.ValidateSettings())
                return false;

            // Mismatched password boxes fail the test before any connection is tried.
            if (!txtLoginPassword1.Text.EqualsInvariant(txtLoginPassword2.Text))
                return false;

            int serverPort;
            Int32.TryParse(txtServerPort.Text, out serverPort);
            // Same fallback as LoadSmtpAccount: blank, zero or unparsable port becomes 25.
            if (serverPort == 0)
                serverPort = 25;
            SmtpClientSessionSettings sessionSettings = new SmtpClientSessionSettings
            {
                authenticate = chkUseSmtpAuth.Checked,
                authUserName = txtLoginName.Text,
                authPassword = PasswordEntered ? txtLoginPassword1.Text : password,
                smtpServer = txtServerName.Text,
                smtpServerPort = serverPort,
                senderAddress = txtFromAddress.Text,
                useSSL = ddlEncryption.SelectedValue == GlobalStrings.UseSSL
            };

            SmtpDeliverySession smtpSession = new SmtpDeliverySession();
            return smtpSession.TestSmtpConnection(sessionSettings, false);
        }

        /// <summary>
        /// Catches an indexchange on the ddlEncryption chute and changes the port number to either: SSL - 587, non-SSL - 25
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void ddlEncryption_SelectedIndexChanged(object sender, EventArgs e)
        {
            int selIndex = ddlEncryption.SelectedIndex;
            // Index 1 is the SSL item added second in OnInit; any other index, including -1, sets
            // port 25.
            switch (selIndex)
            {
                case 1: //SSL
                    txtServerPort.Text = "587";
                    break;
                default: //None
                    txtServerPort.Text = "25";
                    break;
            }
        }
    }
}
