using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses.Licensing;
using EvbeDex.Common.Licensing.Models;
using EvbeDex.HyperControls;
using SSWeb.HelperClasses;
using static SSWeb.HelperClasses.Strings;
using SSWeb.UserControls;
using EvbeDex.Web.WebControls;
using System;
using System.Linq.Expressions;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Page = SSWeb.HelperClasses.CustomPage;
using ServerStrings = SSWeb.HelperClasses.Strings.Admin.frmServer;

namespace SSWeb.Admin
{
    public class frmServer : Page
    {
        protected MenuBar menuItems;
        protected EvbeDex.Web.WebControls.MenuItem btnSave;
        protected EvbeDex.Web.WebControls.MenuItem btnCancel;
        protected UpdatePanel UpdatePanel2;
        protected HyperTabStrip HyperTabStrip1;
        protected HyperTabItem HyperTabItem1;
        protected HyperTabItem HyperTabItem2;
        protected UpdatePanel UpdatePanel5;
        protected HyperMultiPage MP1;
        protected HyperPageView OptionsTab;
        protected SettingsContainer tblContent;
        protected NumberSetting txtServerId;
        protected IPSetting txtServerIp;
        protected TextSetting txtServerName;
        protected HyperPageView ImportingTab;
        protected ImportingServerFields ImportingServerFields1;

        /// <summary>
        /// The server id if in Edit mode
        /// </summary>
        private int EditServerId => Request.QueryInt("ServerId") ?? 0;

        /// <summary>
        /// Whether the state of the page is to Add a new server
        /// </summary>
        private bool IsAddMode => (EditServerId == 0);

        /// <summary>
        /// Cached so that the edit form and Save work on the same ConfigServer instance within one
        /// request.
        /// </summary>
        private ConfigServer _editServer;

        /// <summary>
        /// Edit server config file
        /// </summary>
        private ConfigServer EditServer => _editServer ?? (_editServer = ConfigServer.GetOne(EditServerId));

        /// <summary>
        /// Initializes the page
        /// </summary>
        /// <param name="e"></param>
        protected override void OnInit(EventArgs e)
        {
            btnSave.Click += btnSave_Click;
            Load += Page_Load;
            base.OnInit(e);
        }

        /// <summary>
        /// Page has loaded
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void Page_Load(object sender, EventArgs e)
        {
            Title = GlobalStrings.Server;
            // Fields are filled only on the first request, so a postback keeps the values the user
            // typed instead of reloading them from the config.
            if (!IsPostBack)
            {
                SetVisibility();
                FillLists();
                SetFields();
            }
        }

        /// <summary>
        /// Sets field visibility
        /// </summary>
        private void SetVisibility()
        {
            // The ID is the key of an existing server, so it can only be chosen when adding.
            txtServerId.ReadOnly = !IsAddMode;
        }

        /// <summary>
        /// Makes the server name and IP read-only when unlicensed or in the free edition
        /// </summary>
        private void FillLists()
        {
            // Name and IP can only be changed on an activated, non-free license.
            if (!LicensingHelper.IsLicenseActivated || LicensingHelper.Edition == EditionType.Free)
            {
                txtServerName.ReadOnly = txtServerIp.ReadOnly = true;
            }
        }

        /// <summary>
        /// Sets the fields on the page
        /// </summary>
        private void SetFields()
        {
            if (IsAddMode)
            {
                // Suggests an unused ID; it can still be taken by the time of saving, which is why
                // ValidateInput checks the ID again.
                txtServerId.IntegerValue = ConfigServer.GetFreeServerID();
                // Where name and IP can't be changed, the new server is the service on this machine.
                if (txtServerIp.ReadOnly)
                {
                    txtServerName.Text = "localhost";
                    txtServerIp.Text = "127.0.0.1";
                }
                ImportingServerFields1.LoadDefaults();
            }
            else
            {
                txtServerId.IntegerValue = EditServer.ID;
                txtServerIp.Text = EditServer.IP;
                txtServerName.Text = EditServer.Name;
                // A failed load still leaves the ID, IP and name shown, and only reports the
                // error.
                if (!ImportingServerFields1.LoadServer(IsAddMode, EditServer.ID))
                {
                    ResultFailure = GlobalStrings.ErrorCommunicatingWithService;
                }
            }
        }

        /// <summary>
        /// Save event handler
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnSave_Click(object sender, EventArgs e)
        {
            if (!ValidateSettings()) return;

            string errorText;
            if (!ValidateInput(out errorText))
            {
                ResultFailure = errorText;
                return;
            }

            // Add and Save each write the config file only when the importing settings were saved,
            // so a false result here leaves no partly saved server.
            if (!(IsAddMode ? Add() : Save()))
            {
                ResultFailure = GlobalStrings.FailedToSaveServer;
                return;
            }

            // Runs only after validation and the save have both succeeded, so the popup stays open
            // to show any failure message set above.
            ScriptManager.RegisterStartupScript(this, GetType(), "closewindow", "DoPopupWindowClose();", true);
        }

        /// <summary>
        /// Validates the page controls
        /// </summary>
        /// <param name="errorText">output string of the error message</param>
        /// <returns>bool representing whether input is valid</returns>
        private bool ValidateInput(out string errorText)
        {
            // The importing settings are checked first, and their error text wins over the ID, IP
            // and name checks below.
            if (!ImportingServerFields1.Validation(out errorText)) return false;
            if (IsAddMode)
            {
                // Duplicate ID and IP checks run only when adding; in edit mode the ID field is
                // read-only and an unchanged IP would match this server itself. An empty ID field
                // is checked as 0.
                if (ConfigServer.ServerIDExists(txtServerId.IntegerValue ?? 0))
                {
                    errorText = ServerStrings.Error_ServerIDAlreadyAssigned;
                    return false;
                }
                if (ConfigServer.ServerIPExists(txtServerIp.Text.Trim()))
                {
                    errorText = ServerStrings.Error_ServerIPAlreadyAssigned;
                    return false;
                }
            }
            // Trim runs first, so only spaces inside the name fail; leading or trailing spaces are
            // removed and the same trimmed text is stored on save.
            if (txtServerName.Text.Trim().IndexOf(' ') > -1)
            {
                errorText = ServerStrings.Error_ServerNameContainsSpace;
                return false;
            }
            return true;
        }

        /// <summary>
        /// Adds a new server
        ///  Only to be called after proper verification has taken place (i.e. in btnSave_Click after data validation)
        /// </summary>
        private bool Add()
        {
            //Create base object and set required items
            var server = new ConfigServer { ID = txtServerId.IntegerValue ?? 0, ServiceKey = ConfigServer.CreateKey() };
            //Set fields
            SetServerSettings(server);
            // The new server is written to the config only after the importing settings are saved
            // for it, so a failure there adds nothing.
            var result = ImportingServerFields1.SaveServer(server);
            if (result) {
                server.Save();
            }
            return result;
        }

        /// <summary>
        /// Saves an existing server
        ///  Only to be called after proper verification has taken place (i.e. in btnSave_Click after data validation)
        /// </summary>
        private bool Save()
        {
            //Set fields
            SetServerSettings(EditServer);
            var result = ImportingServerFields1.SaveServer(EditServer);
            if (result) {
                EditServer.Save();
            }
            return result;
        }

        private void SetServerSettings(ConfigServer server) {
            //Set fields
            if (txtServerName.Enabled) {
                server.Name = txtServerName.Text.Trim();
            }
            if (txtServerIp.Enabled) {
                server.IP = txtServerIp.Text.Trim();
            }
        }
    }
}
