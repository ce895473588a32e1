/*
 * Runs a one-step welcome wizard. On first load, a user who has reached lastStep or already has a
 * recovery email is redirected to the default page. Otherwise the page shows site name, account
 * name and email, and focuses the email box. Saving validates, stores the trimmed email, marks the
 * wizard finished and redirects.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using EvbeDex.Web;
using SSWeb.HelperClasses;

namespace SSWeb.Client
{
    public partial class frmWelcome : CustomPage
    {
        /// <summary>
        /// The step number meaning the wizard is finished; both the skip check and the save store
        /// or compare against it.
        /// </summary>
        public int lastStep = 2;

        private int page
        {
            // Seeds 0 on first read so the unboxing cast never sees null; the value survives
            // postbacks through ViewState.
            get { if (ViewState["page"] == null) { ViewState["page"] = 0; } return ((int)ViewState["page"]); }
            set { ViewState["page"] = value; }
        }

        #region Events


        protected override void OnInit(EventArgs e)
        {
            Load += Page_Load;
            btnSave.Click += btnSave_Click;
            base.OnInit(e);
        }
        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.ProductName_Short;

            if (!IsPostBack)
            {
                // Example: step 0 with a stored email still skips, and the step is raised to 2 so
                // later visits skip on the step alone.
                if (CurrentUser.WizardStep >= lastStep || CurrentUser.EmailForPasswordRecovery.HasValueTrimmed())
                {
                    // Done.  Skip wizard
                    if (CurrentUser.WizardStep < lastStep)
                    {
                        CurrentUser.WizardStep = lastStep;
                        CurrentUser.Save();
                    }
                    Response.Redirect("~/Default.aspx");
                    return;
                }

                txtEmailAddress.Text = CurrentUser.EmailForPasswordRecovery;
                page = CurrentUser.WizardStep;
                lblLeftTextArea.Text = Strings.Client.frmWelcome.LeftTextAccountSettings;
                txtSiteName.Text = CurrentSite.Name;
                txtAccountName.Text = CurrentUser.UserName;
                mvWizard.SetActiveView(ViewPasswordRecovery);
                ScriptManager.RegisterStartupScript(this, GetType(), "focus", "$(function() { $('#" + txtEmailAddress.TextBox.ClientID + "').focus(); });", true);
            }
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            // On failed validation the user record is left unchanged and the page stays.
            if (!ValidateSettings())
                return;

            CurrentUser.WizardStep = lastStep;
            CurrentUser.EmailForPasswordRecovery = txtEmailAddress.Text.Trim();
            CurrentUser.Save();

            Response.Redirect(WebPath.VirtualAppPath + "Default.aspx");
        }
        #endregion
    } // End frmWelcome class
} // End namespace
