/*
 * Shows the getting-started checklist popup for four setup tasks. OnInit builds the four list
 * items and registers the page's CSS. Page_Load adds the items to the table and ticks each one
 * from the saved GettingStartedStatus by position. When all tasks are done it closes the popup
 * through a startup script, and it then writes the settings back.
 */
namespace SSWeb.Admin.GettingStarted
{
    using System;
    using System.Collections.Generic;
    using System.Web.UI;
    using System.Web.UI.WebControls;

    using RalveLia.Config;
    using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
    using SSWeb.HelperClasses;
    using EvbeDex.Common;
    using EvbeDex.Web.Controls;
    using SSWeb.HelperClasses.Licensing;
    using SSWeb.HelperClasses.Utility;
    using EvbeDex.Web;
    using EvbeDex.Web.HttpHandlers;

    public class frmGettingStarted : CustomPage
    {
        /// <summary>
        /// Each task link appends its own page parameter to this help address.
        /// </summary>
        private string baseHelpUrl
        {
            get
            {
                return Util.GetHelpUrl();
            }
        }

        #region Vars

        /// <summary>
        /// Read from the application settings on every load; its flags are changed in Page_Load and
        /// saved at the end.
        /// </summary>
        protected GettingStartedStatus CurrentStatus;
        private readonly List<GettingStartedListItem> listItems = new List<GettingStartedListItem>();

        protected List<GettingStartedListItem> ListItems
        {
            get
            {
                return this.listItems;
            }
        }

        protected Literal HeaderLiteral;
        protected Literal SubHeaderLiteral;
        protected GettingStartedList LicensingGettingStartedList;
        protected GlobalizedCheckbox chkDontShowAgain;
        protected ButtonBarIcon btnGo;

        #endregion

        /// <summary>
        /// Sets each item's Index to its list position. For example, after the item at position 1
        /// is removed, the item that had index 2 gets index 1.
        /// </summary>
        protected void ReindexListItems()
        {
            for (int i = 0; i < this.listItems.Count; i++)
            {
                this.listItems[i].Index = i;
            }
        }

        /// <summary>
        /// The items are built here, before Page_Load reads them, so they exist on every request,
        /// postbacks included.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            this.BuildListItems();
            base.OnInit(e);
            ShowGridFooter = false;

            //register things
            CommonCssHandler.RegisterCommonCssFile(this, "GettingStarted/");
            CommonCssHandler.RegisterCommonCssFile(this, "Popup/");
        }

        /// <summary>
        /// Indexes 0 to 3 match the positions in QuestionStatus that Page_Load reads.
        /// </summary>
        private void BuildListItems()
        {
            //add those list items
            this.ListItems.Add(new GettingStartedListItem
            {
                ID = "Task1",
                TaskResourceID = "~frmLicensing_Task1",
                Completed = false,
                Name = "Task1",
                Index = 0,
                LinkHref = this.baseHelpUrl + "&page=AdminGettingStartedActivate"
            });
            this.ListItems.Add(new GettingStartedListItem
            {
                ID = "Task2",
                TaskResourceID = "~frmLicensing_Task2",
                Completed = false,
                Name = "Task2",
                Index = 1,
                LinkHref = this.baseHelpUrl + "&page=AdminGettingStartedAddServer"
            });
            this.ListItems.Add(new GettingStartedListItem
            {
                ID = "Task3",
                TaskResourceID = "~frmLicensing_Task3",
                Completed = false,
                Name = "Task3",
                Index = 2,
                LinkHref = this.baseHelpUrl + "&page=AdminGettingStartedAddSite"
            });
            this.ListItems.Add(new GettingStartedListItem
            {
                ID = "Task4",
                TaskResourceID = "~frmLicensing_Task4",
                Completed = false,
                Name = "Task4",
                Index = 3,
                LinkHref = this.baseHelpUrl + "&page=AdminGettingStartedLoginToStats"
            });
        }

        /// <summary>
        /// Reads QuestionStatus by list position, so it must hold at least four entries or the read
        /// throws. The self-assignment of AppConfigFile.Settings at the end is the save step for
        /// the WasShownAtLeastOnce and Completed changes.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            this.HeaderLiteral.Text = SSWeb.HelperClasses.Strings.Admin.GettingStarted.frmGettingStarted.GettingStartedWithRalveLia;
            this.SubHeaderLiteral.Text = SSWeb.HelperClasses.Strings.Admin.GettingStarted.frmGettingStarted.IntroductoryText;

            //get status
            this.CurrentStatus = AppConfigFile.Settings.GettingStartedStatus;
            this.CurrentStatus.WasShownAtLeastOnce = true; //so user interations re-enable the popup.

            // Stays true only if every item is completed; a single open task keeps the popup open.
            var allCompleted = true;

            //add all to list					
            this.ListItems.ForEach(control => this.LicensingGettingStartedList.Controls.Add(control));

            //assign completed and looper
            for (int i = 0; i < this.ListItems.Count; i++)
            {
                // We'll need to know if all items are completed to close the window
                bool isItemCompleted = this.CurrentStatus.QuestionStatus[i];
                if (!isItemCompleted) allCompleted = false;
                this.ListItems[i].Completed = isItemCompleted;
                // Both the item's flag and its checkbox are set, and a completed item is also
                // passed to MarkCompleted.
                this.ListItems[i].CheckBox.Checked = isItemCompleted;

                // Mark item as completed
                if(isItemCompleted) this.ListItems[i].MarkCompleted();
            }

            //if completed, close the dialog
            if (allCompleted)
            {
                //completed all, so close it
                this.CurrentStatus.Completed = true;
                // Registers the client-side ClosePopup call to run when the page loads, only once
                // every task is done.
                ScriptManager.RegisterStartupScript(this, GetType(), "close", "ClosePopup();", true);
            }

            //save
            AppConfigFile.Settings = AppConfigFile.Settings;
        }
    }
}
