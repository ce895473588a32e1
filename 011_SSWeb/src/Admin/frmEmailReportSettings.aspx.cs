/*
 * An admin page that loads the application-wide mail settings into its form on the first request,
 * lets the user probe an SMTP server with the values currently typed, and writes the form back to
 * the global configuration. OnInit wires the two buttons and the load handler, and Page_Load fills
 * the fields only when the request is not a postback. The test path copies the form into a site
 * settings object and only opens and closes a connection, sending no message. Save writes to the
 * global settings object rather than to site settings. Each path reports its outcome through
 * ResultSuccess or ResultFailure.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml.Serialization;
using System.Web.Services.Protocols;

using RalveLia.Data;
using SSWeb.HelperClasses;
using RalveLia.Config;
using EvbeDex.Web;
using EvbeDex.Web.Controls;

namespace SSWeb.Admin
{
    public class frmEmailReportSettings : CustomPage
    {
        protected EvbeDex.Web.Controls.ButtonBarIcon btnSave;
        protected EvbeDex.Web.Controls.ButtonBarIcon btnTest;
        protected System.Web.UI.UpdatePanel UpdatePanel1;
        protected EvbeDex.HyperControls.TextSetting txtFromAddress;
        protected EvbeDex.HyperControls.TextSetting txtSMTPServer;
        protected EvbeDex.HyperControls.CheckBoxSetting chkSMTPAuthentication;
        protected EvbeDex.HyperControls.TextSetting txtAuthUsername;
        protected EvbeDex.HyperControls.PasswordSetting txtAuthPassword;

        /// <summary>
        /// The handlers are attached before base.OnInit runs, so they are in place before the page
        /// raises its load and postback events.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            this.btnTest.Click += new EventHandler(btnTest_Click);
            this.btnSave.Click += new EventHandler(this.btnSave_Click);
            this.Load += new System.EventHandler(this.Page_Load);
            base.OnInit(e);
        }



        #region Events
        protected void Page_Load(object sender, EventArgs e)
        {
            // Filling the fields only on the first request keeps posted values, because refilling
            // them would overwrite what the user typed before Save or Test reads it.
            if (!this.IsPostBack)
            {
                SetFields();
            }
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            Save();
        }

        #endregion

        #region Required Class Methods
        private void SetFields()
        {
            try
            {
                // Any exception while reading the settings leaves the fields as they were and
                // shows the load failure message.
                ConfigSettings settings = AppConfigFile.Settings;
                this.txtSMTPServer.Text = settings.DefaultSMTPServer;
                this.txtFromAddress.Text = settings.FromEmailAddress;
                this.chkSMTPAuthentication.Checked = settings.EnableSmtpAuth;
                this.txtAuthUsername.Text = settings.SmtpAuthUsername;
                this.txtAuthPassword.Text = settings.SmtpAuthPassword;
            }
            catch
            {
                this.ResultFailure = GlobalStrings.Error_LoadingFailed;
            }
        }

        private void btnTest_Click(object sender, EventArgs e)
        {
            if (TestSMTP())
            {
                this.ResultSuccess = GlobalStrings.SMTPSuccess;
            }
            else
            {
                this.ResultFailure = GlobalStrings.SMTPFailure;
            }
        }

        /// <summary>
        /// Returns true only when the server field is non-empty and a connection opens and closes
        /// without an exception. Every exception, including a port text that int.Parse cannot read,
        /// is caught and yields false.
        /// </summary>
        private bool TestSMTP()
        {
            try
            {
                Authentication authentication = Authentication.ActiveAccount;
                // The system administrator (site 0) has no site settings: the form's values go in a new object.
                RalveLia.Config.ConfigSiteSettings siteSettings = RalveLia.Config.ConfigSiteSettings.GetOne(authentication.SiteID) ?? new RalveLia.Config.ConfigSiteSettings();
                // Values are trimmed here for the test, while Save stores the server and from
                // address exactly as typed.
                siteSettings.SMTPServer = txtSMTPServer.Text.Trim();
                siteSettings.EmailReportFromAddress = txtFromAddress.Text.Trim();
                siteSettings.EnableSmtpAuth = this.chkSMTPAuthentication.Checked;
                siteSettings.SmtpAuthUsername = this.txtAuthUsername.Text.Trim();
                siteSettings.SmtpAuthPassword = this.txtAuthPassword.Text.Trim();

                Abderaware.Net.Smtp smtp = new Abderaware.Net.Smtp();
                if (siteSettings.SMTPServer != null && siteSettings.SMTPServer.Length > 0)
                {
                    // Login credentials are set only when the box is checked and both name and
                    // password are non-empty; otherwise the connection is attempted without
                    // authentication.
                    if (siteSettings.EnableSmtpAuth && siteSettings.SmtpAuthUsername.Length > 0 && siteSettings.SmtpAuthPassword.Length > 0)
                    {
                        smtp.AuthenticationType = Abderaware.Net.Smtp.AuthenticationTypes.LoginUsingAuthLogin;
                        smtp.LogonName = siteSettings.SmtpAuthUsername;
                        smtp.LogonPassword = siteSettings.SmtpAuthPassword;
                    }

                    // A value with exactly one colon is split into host and port, so a host
                    // followed by ':587' connects on port 587. A value with no colon, or with more
                    // than one, is passed whole as the host with port 25.
                    string[] servers = siteSettings.SMTPServer.Split(new char[] { ':' });
                    if (servers.Length == 2)
                    { smtp.Connect(servers[0], int.Parse(servers[1]), 5); }
                    else
                    {                         smtp.Connect(siteSettings.SMTPServer, 25, 5);}
                    
                    smtp.Disconnect();
                    return true;
                }
            }
            catch {}

            return false;
        }

        private void Save()
        {
            // When ValidateSettings returns false, nothing is written.
            if (!ValidateSettings())
            { return; }

            try
            {
                ConfigSettings settings = AppConfigFile.Settings;
                settings.DefaultSMTPServer = this.txtSMTPServer.Text;
                settings.FromEmailAddress = this.txtFromAddress.Text;
                settings.EnableSmtpAuth = this.chkSMTPAuthentication.Checked;
                settings.SmtpAuthUsername = this.txtAuthUsername.Text.Trim();
                settings.SmtpAuthPassword = this.txtAuthPassword.Text.Trim();

                // Assigning the object back is the step that stores the edits, and the success
                // message is set only if that assignment does not throw.
                AppConfigFile.Settings = settings;
                this.ResultSuccess = GlobalStrings.SettingsSaved;
            }
            catch 
            {
                this.ResultFailure = GlobalStrings.Error_SaveFailed;
            }
        }
        #endregion

    }
}
