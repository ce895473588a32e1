/*
 * Runs a two-step wizard that starts password recovery. Step 0 collects a site ID or name, an
 * email address and a captcha. Next checks field validation, rejects the admin site, applies a
 * per-client-address attempt limit kept in the cache, checks the captcha and resolves the site. It
 * then emails a reset link if a user of that site has that recovery address. The wizard advances
 * to the done step whether or not a user matched. The current step lives in ViewState through the
 * page property, and WizardStep with IsLastStep switches the view and the buttons.
 */
using System;
using System.Net;
using System.Linq;
using System.Net.Mail;
using System.Text;
using System.Web;
using System.Web.Caching;

using RalveLia.Config.ConfigFiles;
using EvbeDex.Web;
using EvbeDex.Web.HttpHandlers;
using SSWeb.HelperClasses;

namespace SSWeb
{
    public partial class frmForgotPassword : CustomPage
    {
        #region Declarations
        /// <summary>
        /// Number of wizard steps; step LastStep - 1, that is 1, is the final done step.
        /// </summary>
        private const int LastStep = 2;
        #endregion
        #region Events
        protected override void OnInit(EventArgs e)
        {
            this.Load += new EventHandler(this.Page_Load);
            this.btnBack.Click += new EventHandler(this.btnBack_Click);
            this.btnNext.Click += new System.EventHandler(this.btnNext_Click);
            this.btnSave.Click += new EventHandler(this.btnSave_Click);
            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.ResetPassword;
            txtDoneMsg.Text = HelperClasses.Strings.frmForgotPassword.Done;
            if (!IsPostBack)
            {
                // The first GET starts at step 0 with a fresh captcha; postbacks keep the step
                // held in ViewState.
                page = 0;
                WizardStep(0, false);
                Captcha();
            }
        }

        /// <summary>
        /// Creates a new session captcha and clears the entry box; every failed Next calls this, so
        /// each retry needs a new captcha answer.
        /// </summary>
        private void Captcha()
        {
            CaptchaImageHandler.RegenerateSessionCaptcha();
            imgCaptcha.ImageUrl = CaptchaImageHandler.CaptchaImageUrl();
            txtCaptcha.Text = string.Empty;
        }

        /// <summary>
        /// Save is only visible on the done step and leads to the login page.
        /// </summary>
        private void btnSave_Click(object sender, System.EventArgs e)
        {
            Response.Redirect(WebPath.VirtualAppPath + "Login.aspx");
        }

        private void btnNext_Click(object sender, EventArgs e)
        {
            if (page == 0)
            {
                if (!ValidateSettings())
                {
                    // Validator handles errors
                    Captcha();
                    return;
                }
                if (txtSiteID.Text.EqualsInvariant("admin"))
                {
                    base.ResultFailure = HelperClasses.Strings.frmForgotPassword.CannotUseAdminSiteID;
                    Captcha();
                    return;
                }

                // Get brute force settings
                int triesBeforeThrottle;
                // Tries allowed before blocking: a missing or non-numeric setting gives 10, and
                // zero or negative gives 9999, which in effect removes the limit.
                if (!Int32.TryParse(System.Configuration.ConfigurationManager.AppSettings["ForgotPassword.BruteForceDetection.TriesBeforeBlock"], out triesBeforeThrottle))
                    triesBeforeThrottle = 10;
              
                // if the value was negative, make it big enough to ignore it.
                if (triesBeforeThrottle < 1)
                    triesBeforeThrottle = 9999;

                int BruteForceDetectionBlockTime;
                // Block time in minutes, default 5; this much time must pass since the last
                // counted attempt before the counter resets.
                if (!Int32.TryParse(System.Configuration.ConfigurationManager.AppSettings["ForgotPassword.BruteForceDetection.BlockTime"], out BruteForceDetectionBlockTime))
                    BruteForceDetectionBlockTime = 5;

                // Brute force checking
                var attempts = (Cache["ForgotPassword_" + Request.UserHostAddress] as ForgotPasswordAttempts) ?? new ForgotPasswordAttempts();
                // Example with 10 tries and 5 minutes: after the 10th tick at 12:00, a request at
                // 12:03 is refused. At 12:05 or later Suspended resets the count to 0 and the
                // request proceeds. A refused request does not tick, so the block ends 5 minutes
                // after the last counted attempt.
                if (attempts.Suspended(triesBeforeThrottle, new TimeSpan(0, BruteForceDetectionBlockTime, 0)))
                {
                    base.ResultFailure = string.Format(HelperClasses.Strings.frmForgotPassword.ErrorBruteForceDetection, BruteForceDetectionBlockTime);
                    Captcha();
                    return;
                }
                // The attempt is counted before the captcha and site checks, so wrong captchas and
                // unknown sites also count. The entry has a 30-minute sliding expiration, so an
                // address idle that long starts over at zero.
                attempts.Tick();
                Cache.Insert("ForgotPassword_" + Request.UserHostAddress, attempts, null, System.Web.Caching.Cache.NoAbsoluteExpiration, new TimeSpan(0, 30, 0));


                var sCaptchacode = txtCaptcha.Text;
                // Empty input is rejected without comparing against the session captcha.
                if (string.IsNullOrEmpty(sCaptchacode) || !CaptchaImageHandler.CaptchaMatches(sCaptchacode))
                {
                    ResultFailure = GlobalStrings.CaptchaTextError;
                    Captcha();
                    return;
                }
                int siteid;
                // Numeric text is looked up as a site ID, e.g. 12 uses GetOne(12); anything else,
                // e.g. sales, is looked up by name.
                ConfigSite s = int.TryParse(txtSiteID.Text, out siteid) ? ConfigSite.GetOne(siteid) : ConfigSite.GetOneByName(txtSiteID.Text);
                if (s == null)
                {
                    base.ResultFailure = HelperClasses.Strings.frmForgotPassword.BadSiteID;
                    Captcha();
                    return;
                }
                // With no match no mail is sent, yet the wizard moves on exactly as for a match.
                var user = ConfigUser.GetAllForSite(s.ID).FirstOrDefault(p => p.EmailForPasswordRecovery.EqualsInvariant(txtEmailAddress.Text));
                if (user != null)
                    Send(user);
            }
            page++;
            WizardStep(page, true);
        }

        /// <summary>
        /// Stores a new recovery GUID on the user before mailing, so an earlier link for that user
        /// no longer matches in frmForgotPassword2. The body gets the recovery address and an
        /// absolute link, resolved against the current request URL, carrying the site ID and the
        /// GUID.
        /// </summary>
        private void Send(ConfigUser user)
        {
            user.PasswordRecoveryGuid = Guid.NewGuid().ToString("n");
            user.Save();
            var settings = RalveLia.Config.AppConfigFile.Settings;
            // build the from/to
            string textMessage = GlobalStrings.ResetPasswordEmailMessage;
            // Message body
            textMessage = string.Format(textMessage, user.EmailForPasswordRecovery, new Uri(Request.Url, string.Format("{0}frmForgotPassword2.aspx?siteid={1}&resetguid={2}", WebPath.VirtualAppPath, user.SiteID, user.PasswordRecoveryGuid)));
            var message = new MailMessage(settings.FromEmailAddress, user.EmailForPasswordRecovery)
            {
                Subject = GlobalStrings.ResetPasswordSubject,
                Body = textMessage,
                IsBodyHtml = true,
                BodyEncoding = Encoding.UTF8,
                SubjectEncoding = Encoding.UTF8,
                HeadersEncoding = Encoding.UTF8
            };
            // send
            using (var client = new SmtpClient())
            {
                try
                {
                    // DefaultSMTPServer is host[:port]: host:2525 sets the host and port 2525. A
                    // value without a colon, or with more than one, keeps the client's default
                    // port.
                    string[] hostport = settings.DefaultSMTPServer.Split(':'); // host[:port]
                    client.Host = hostport[0];
                    if (hostport.Length == 2)
                        client.Port = int.Parse(hostport[1]);
                    client.Timeout = 30000; // 30 sec
                    client.EnableSsl = settings.EnableSmtpSsl;
                    client.DeliveryMethod = SmtpDeliveryMethod.Network;
                    // Credentials are set only when auth is enabled and both user name and
                    // password are non-empty; otherwise the client's default credential settings
                    // stay in effect.
                    if (settings.EnableSmtpAuth && settings.SmtpAuthUsername.Length > 0 && settings.SmtpAuthPassword.Length > 0)
                    {
                        client.UseDefaultCredentials = false;
                        client.Credentials = new NetworkCredential(settings.SmtpAuthUsername, settings.SmtpAuthPassword);
                    }
                    // Any failure in this block, including a non-numeric port, is caught, so the
                    // user still reaches the done step with no sign of whether delivery worked.
                    client.Send(message);
                }
                catch (Exception)
                {
                }
            }
        }

        private void btnBack_Click(object sender, System.EventArgs e)
        {
            // On step 0, Back leaves the wizard for the login page instead of stepping back.
            if (page == 0)
            {
                Response.Redirect("~/Login.aspx");
                return;
            }
            page--;
            WizardStep(page, false);
        }
        #endregion

        #region Methods
        /// <summary>
        /// Shows the view for Step; the next argument is not read. Step values other than 0 and 1
        /// change no view but still set the buttons.
        /// </summary>
        private void WizardStep(int Step, bool next)
        {
            switch (Step)
            {
                case 0:
                    lblLeftTextArea.Text = HelperClasses.Strings.frmForgotPassword.LeftTextReset;
                    mvWizard.SetActiveView(ViewPasswordRecovery);
                    break;
                case 1:
                    lblLeftTextArea.Text = string.Empty;
                    mvWizard.SetActiveView(ViewDone);
                    break;
            }
            IsLastStep(Step);
        }

        /// <summary>
        /// On the done step only Save is visible; on any other step Next and Back are visible.
        /// </summary>
        private void IsLastStep(int step)
        {
            if (step == LastStep - 1)
            {
                btnNext.Visible = false;
                btnSave.Visible = true;
                btnBack.Visible = false;
            }
            else
            {
                btnNext.Visible = true;
                btnSave.Visible = false;
                btnBack.Visible = true;
            }
        }

        #endregion

        /// <summary>
        /// Current wizard step, kept in ViewState so it survives postbacks; the getter stores 0
        /// when nothing is there yet.
        /// </summary>
        private int page
        {
            get { if (ViewState["page"] == null) ViewState["page"] = 0; return (int)ViewState["page"]; }
            set { ViewState["page"] = value; }
        }

        /// <summary>
        /// Attempt counter for one client address, held in the cache. Tick records the time of an
        /// attempt and raises the count. Suspended first clears the count if ts has passed since
        /// the last tick, then reports whether count has been reached.
        /// </summary>
        [Serializable]
        public class ForgotPasswordAttempts
        {
            private DateTime _lastTick = DateTime.MinValue;
            private int _ticks;

            public void Tick()
            {
                _lastTick = DateTime.UtcNow;
                _ticks++;
            }

            /// <summary>
            /// Checks the attempts against the parameters
            /// </summary>
            /// <param name="count">Max attempts before suspend</param>
            /// <param name="ts">TimeSpan that tracks the suspend time</param>
            public bool Suspended(int count, TimeSpan ts)
            {
                if (DateTime.UtcNow - _lastTick >= ts) _ticks = 0;
                return _ticks >= count;
            }
        }
    }
}
