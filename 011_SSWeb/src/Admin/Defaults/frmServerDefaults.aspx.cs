/*
 * Enterprise-only admin page that shows and saves server default settings through the
 * ImportingServerFields control. On the first request it fills the control with the stored
 * defaults. On save it runs the page check, then the control's own validation, before saving and
 * reporting the result.
 */
using System;
using SSWeb.HelperClasses;
using SSWeb.UserControls;

namespace SSWeb.Admin.Defaults
{
    public class frmServerDefaults : CustomPage
    {
        protected EvbeDex.Web.WebControls.MenuBar menuItems;
        protected EvbeDex.Web.WebControls.MenuItem btnSave;
        protected System.Web.UI.UpdatePanel UpdatePanel2;
        protected ImportingServerFields ImportingServerFields1;

        protected override void OnInit(EventArgs e)
        {
            // Non-enterprise users are redirected away before any handlers are wired.
            if (!IsEnterprise)
            {
                Response.Redirect("~/Default.aspx");
            }

            btnSave.Click += btnSave_Click;
            Load += Page_Load;

            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = Strings.MENU.ServerDefaults;

            if (!IsPostBack)
            {
                // Loading only on the first request keeps posted-back edits from being overwritten
                // before the save handler reads them.
                ImportingServerFields1.LoadDefaults();
            }
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            // If the page-level check fails, the handler returns without setting any result
            // message.
            if (!ValidateSettings())
            {
                return;
            }

            var validationMsg = "";

            if (!ImportingServerFields1.Validation(out validationMsg))
            {
                ResultFailure = validationMsg;
                return;
            }

            try
            {
                ImportingServerFields1.SaveDefaults();
                ResultSuccess = GlobalStrings.SettingsSaved;
            }
            catch (Exception ex)
            {
                // The failure message has the full exception text appended, stack trace included.
                ResultFailure = GlobalStrings.FailedToSaveSettings + ex;
            }
        }
    }
}
