/*
 * Completes password recovery from the emailed link. On every request, OnInit looks up the user of
 * the siteid query value whose recovery GUID equals resetguid, and a first load with no match goes
 * back to the first recovery page. Step 0 shows the site and user name and takes the new password.
 * Next saves it and clears the GUID, so the same link no longer finds a user, then shows the done
 * step, where Save leads to login.
 */
using System;
using System.Linq;
using System.Web;

using RalveLia.Config.ConfigFiles;
using EvbeDex.Common;
using EvbeDex.Common.Utilities;
using EvbeDex.HyperControls;
using EvbeDex.Web;
using SSWeb.HelperClasses;

namespace SSWeb
{
    public partial class frmForgotPassword2 : CustomPage
    {
        #region Declarations
        private const int LastStep = 2;
        private ConfigUser _theUser;
        /// <summary>
        /// When QueryInt yields null, the site ID is 0.
        /// </summary>
        private int SiteId => Request.QueryInt("siteid") ?? 0;
        private string ResetGuid => Request.QueryString["resetguid"];
        #endregion

        private int page
        {
            get { if (ViewState["page"] == null) ViewState["page"] = 0; return (int)ViewState["page"]; }
            set { ViewState["page"] = value; }
        }

        #region Events
        protected override void OnInit(EventArgs e)
        {
            // Runs before Load, so _theUser is known to Page_Load and the button handlers; an
            // empty or missing resetguid leaves it null.
            var users = ConfigUser.GetAllForSite(SiteId);
            if (users != null && !string.IsNullOrEmpty(ResetGuid))
                _theUser = users.FirstOrDefault(p => p.PasswordRecoveryGuid.EqualsInvariant(ResetGuid));

            Load += Page_Load;
            btnBack.Click += btnBack_Click;
            btnNext.Click += btnNext_Click;
            btnSave.Click += btnSave_Click;
            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.ResetPassword;
            txtDoneMsg.Text = HelperClasses.Strings.frmForgotPassword2.Done;
            if (!IsPostBack)
            {
                if (_theUser == null)
                {
                    Response.Redirect("~/frmForgotPassword.aspx");
                    return;
                }
                page = 0;
                WizardStep(0, false);
            }
        }

        private void btnSave_Click(object sender, EventArgs e)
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
                    return;
                }
                // Trimmed, so leading and trailing spaces never become part of the stored
                // password.
                _theUser.Password = txtNewPassword.Text.Trim();
                _theUser.PasswordRecoveryGuid = "";
                _theUser.Save();
            }
            page++;
            WizardStep(page, true);
        }

        private void btnBack_Click(object sender, EventArgs e)
        {
            page--;
            WizardStep(page, false);
        }
        #endregion
        #region Methods
        /// <summary>
        /// Step 0 fills the site and user fields from _theUser, which must be non-null at this
        /// point.
        /// </summary>
        private void WizardStep(int Step, bool next)
        {
            switch (Step)
            {
                case 0:
                    txtSiteID.Text = _theUser.SiteID.ToString();
                    txtUsername.Text = _theUser.UserName;
                    lblLeftTextArea.Text = HelperClasses.Strings.frmForgotPassword2.LeftTextReset;
                    mvWizard.SetActiveView(ViewPasswordRecovery);
                    break;                
                case 1:
                    lblLeftTextArea.Text = string.Empty;
                    mvWizard.SetActiveView(ViewDone);
                    break;
            }
            IsLastStep(Step);
            // Hides Back on the done step after IsLastStep has shown it, so the saved step cannot
            // be revisited.
            if (Step == 1)
            {
                btnBack.Visible = false;
            }
        }

        /// <summary>
        /// Back is hidden on step 0, where there is no earlier step; Save replaces Next only on
        /// step 1.
        /// </summary>
        private void IsLastStep(int step)
        {
            if (step == LastStep - 1)
            {
                btnNext.Visible = false;
                btnSave.Visible = true;
                btnBack.Visible = step != 0;
            }
            else
            {
                btnNext.Visible = true;
                btnSave.Visible = false;
                btnBack.Visible = step != 0;
            }
        }
        #endregion
    }
}
