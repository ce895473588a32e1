using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using RalveLia.Config.Events;
using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses;

namespace SSWeb
{
	public partial class frmKeepAlive : Page
	{
        protected void Page_Load(object sender, EventArgs e)
        {
            if (Authentication.CurrentUser == null)
                return; // It's useless to continue any further on -- This is a session-based application -- If there is no session, we can't do anything here.

            CheckForAlerts();
        }

        private void CheckForAlerts()
        {
            string autoRemindersScript = EventInterfaceHelper.GetAutoRemindersScript(Authentication.CurrentUser, EventAccessHelper.AuthAccessLevels);

            if (!string.IsNullOrEmpty(autoRemindersScript))
                ScriptManager.RegisterStartupScript(this.Page, this.GetType(), "DoAlertsPopup", autoRemindersScript, true);
        }
	}
}
