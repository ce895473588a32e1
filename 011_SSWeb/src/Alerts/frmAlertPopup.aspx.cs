/*
 * Shows the signed-in user's reminders in a popup page with two grids: reminders that are due now
 * and reminders that are snoozed. Every change (dismiss, dismiss all, snooze, sort) writes through
 * EventReminderHandler and then calls GenerateGrids, which rebuilds both grids from fresh data.
 * Both grids use one sort order, kept in session. GenerateRow adds to totalReminders as a side
 * effect, and OnPreRender then writes that count into the page title and into a header link in the
 * opener window. Reminder text is fetched separately through the GetReminderText page method.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Data;
using RalveLia.Config.Events;
using SSWeb.HelperClasses;
using EvbeDex.Web.WebControls;
using HyperControls = EvbeDex.HyperControls;

namespace SSWeb.Alerts
{
    public partial class frmAlertPopup : CustomPage
    {
        /// <summary>
        /// Reset by GenerateGrids and raised once per row built, so it counts due and snoozed rows
        /// together, and only on requests that rebuilt the grids.
        /// </summary>
        private int totalReminders = 0;

        /// <summary>
        /// Every handler call on this page uses user-level access, whichever tab is selected.
        /// </summary>
        public RalveLia.Config.Events.EventEntityBase.AccessLevelType CurrentTabAccess
        {
            get
            {
                return RalveLia.Config.Events.EventEntityBase.AccessLevelType.UserLevel;
            }
        }

        /// <summary>
        /// True when the snoozed tab is the selected one; GetHyperGrid and the dismiss and snooze
        /// handlers pick their target from this.
        /// </summary>
        private bool snoozeLevel
        {
            get
            {
                return this.TabStrip.SelectedTabID == this.tabSnoozed.ClientID;
            }
        }

        public string SystemGridCount
        {
            get
            {
                if (HyperGridSystem.rowIds.Count == 0)
                    return "";
                else
                    return "hide";
            }
        }

        public string SnoozeGridCount
        {
            get
            {
                if (HyperGridSnoozed.rowIds.Count == 0)
                    return "";
                else
                    return "hide";
            }
        }

        /// <summary>
        /// Stored in session so the chosen order outlasts postbacks and reopened popups, defaulting
        /// to newest first; both grids read this one value.
        /// </summary>
        private string SortString
        {
            get
            {
                if (Session["LastAlertPopupSortString"] == null)
                    return "Time desc";
                else
                    return (string)Session["LastAlertPopupSortString"];
            }
            set
            {
                Session["LastAlertPopupSortString"] = value;
            }
        }

        #region Events
        /// <summary>
        /// Handlers are attached here, before postback events are raised, so clicks and sort
        /// changes on this request reach them.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            // Response.Redirect(string) ends the response, so nothing below runs for an anonymous
            // request.
            if (Authentication.CurrentUser == null)
                Response.Redirect("~/Default.aspx");

            btnDismiss.Click += new EventHandler(btnDismiss_Click);
            btnDismissAll.Click += new EventHandler(btnDismissAll_Click);
            menuReminder.Clicked += new EventHandler<MenuClickedEventArgs>(menuReminder_Clicked);
            this.HyperGridSystem.SortChanged += new HyperControls.HyperGrid.SortChangedEventHandler(HyperGrid1_SortChanged);
            this.HyperGridSnoozed.SortChanged += new HyperControls.HyperGrid.SortChangedEventHandler(HyperGrid1_SortChanged);
            base.OnInit(e);
        }

        private HyperControls.HyperGrid GetHyperGrid()
        {
            if (!snoozeLevel)
                return this.HyperGridSystem;
            else
                return this.HyperGridSnoozed;
        }

        /// <summary>
        /// Item values come from SetupSnoozeList as whole minute counts, for example "240" for four
        /// hours, which int.Parse reads directly; on the snoozed tab or with no item the click only
        /// refreshes the grids.
        /// </summary>
        private void menuReminder_Clicked(object sender, MenuClickedEventArgs args)
        {
            if (args.ClickedItem == null || snoozeLevel)
            {
                GenerateGrids();
                return;
            }

            int snoozeMinutes = int.Parse(args.ClickedItem.Value);
            SnoozeSelectedItems(GetHyperGrid().CheckedRows, snoozeMinutes);

            GenerateGrids();//these might have been hidden
        }

        private void btnDismiss_Click(object sender, EventArgs e)
        {
            // Checked row ids are treated as reminder GUIDs, which the check box column is bound
            // to in SetupGrid.
            foreach (string rowid in GetHyperGrid().CheckedRows)
                EventReminderHandler.Delete(Authentication.CurrentUser, CurrentTabAccess, rowid);

            GenerateGrids();//stuff might be hidden
        }

        private void btnDismissAll_Click(object sender, EventArgs e)
        {
            // snoozeLevel tells the handler whether the snoozed tab or the due tab is being
            // cleared.
            EventReminderHandler.DeleteAll(Authentication.CurrentUser, CurrentTabAccess, snoozeLevel);
            GenerateGrids();
            // Asks the client page to close itself once everything has been dismissed.
            ScriptManager.RegisterStartupScript(Page, this.GetType(), "closeme", "ClosePopup();", true);
        }

        protected override void OnPreRender(EventArgs e)
        {
            // On first load, selects the first visible tab; visibility was already set by
            // GenerateGrids in Page_Load, which runs before PreRender.
            if (!IsPostBack)
            {
                for (int i = 0; i < this.TabStrip.Tabs.Count; i++)
                {
                    if (this.TabStrip.Tabs[i].Visible == true)
                    {
                        this.TabStrip.SelectedIndex = i;
                        break;
                    }
                }
            }


            base.OnPreRender(e);

            // Example: 3 due and 2 snoozed rows give the Reminders text followed by " (5)"; with
            // no rows built this request, only the plain text is used.
            string title = GlobalStrings.Reminders;
            if (totalReminders > 0)
                title += " (" + totalReminders + ")";
            this.Title = title;
            // Copies the same title into the HeaderAlertsLink element of the window that opened
            // this popup, when such a window and element exist.
            ScriptManager.RegisterStartupScript(Page, this.GetType(), "remindersText", "if (window.opener) { var el = window.opener.parent.document.getElementById('HeaderAlertsLink'); if (el) el.innerHTML = '" + title + "'; }", true);
        }

        private void HyperGrid1_SortChanged(object sender, HyperControls.HyperGrid.SortChangedEventArgs args)
        {
            this.SortString = args.SortString;
            GenerateGrids();
        }
        #endregion

        #region Form
        /// <summary>
        /// Values are minutes: 15, 60, 240, 1440 and 2880; menu order follows the dictionary's
        /// enumeration order.
        /// </summary>
        private void SetupSnoozeList()
        {
            Dictionary<string, TimeSpan> options = new Dictionary<string, TimeSpan>();
            options.Add(string.Format(GlobalStrings.MinutesFormatString, 15), 15.Minutes());
            options.Add(string.Format(GlobalStrings.HourFormatString, 1), 1.Hours());
            options.Add(string.Format(GlobalStrings.HoursFormatString, 4), 4.Hours());
            // The indexer assigns instead of throwing, unlike Add, if this key already exists.
            options[string.Format(GlobalStrings.HoursFormatString, 24)] = 24.Hours();
            options.Add(string.Format(GlobalStrings.DaysFormatString, 2), 2.Days());

            foreach (KeyValuePair<string, TimeSpan> kvp in options)
                menuSnooze.Items.Add(new MenuItem() { Text = kvp.Key, Value = kvp.Value.TotalMinutes.ToString() });
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            SetupSnoozeList();
            // Lets client script call the static GetReminderText page method.
            ScriptManager.GetCurrent(Page).EnablePageMethods = true;

            this.TabStrip.Options.TabChanged = "TabChanged";

            (Page.Master as EvbeDex.MasterPages.V5.Inner).ForceHideHeaderPanel = true;
            this.Title = GlobalStrings.Reminders;
            // Postbacks rebuild the grids in their event handlers instead, after the data has
            // changed.
            if (!IsPostBack)
            {
                GenerateGrids();
            }
        }
        #endregion

        #region Buttons
        /// <summary>
        /// The true argument enables session state for this call; the first reminder whose GUID
        /// matches is saved as is and returned as HTML, or an empty string when none matches.
        /// </summary>
        [System.Web.Services.WebMethod(true)]
        public static string GetReminderText(bool system, string guid)
        {
            foreach (EventReminderEntity entity in EventReminderHandler.GetAll(Authentication.CurrentUser, RalveLia.Config.Events.EventEntityBase.AccessLevelType.UserLevel))
                if (entity.GUID == guid)
                {
                    entity.Save(Authentication.CurrentUser, RalveLia.Config.Events.EventEntityBase.AccessLevelType.UserLevel);
                    // Subject and body are HTML-encoded before line breaks become <br /> tags, so
                    // only those inserted tags reach the markup.
                    return "<b>" + HttpUtility.HtmlEncode(entity.Subject) + "</b>" + "<br /><br />" + HttpUtility.HtmlEncode(entity.BodyText).Replace("\r\n", "<br />");
                }
            return "";
        }

        private void GenerateGrids()
        {
            if (Authentication.CurrentUser == null)
                return; 

            totalReminders = 0;

            // The due grid and its tab are built only when user-level access is among the
            // authorised levels; the snoozed grid is always built.
            foreach (EventEntityBase.AccessLevelType access in EventAccessHelper.AuthAccessLevels)
                if (access == RalveLia.Config.Events.EventEntityBase.AccessLevelType.UserLevel)
                    GenerateGridSystem();

            GenerateGridSnoozed();
        }

        /// <summary>
        /// Example: snoozing 15 minutes at 10:00 UTC sets the snooze time to 10:15 UTC, which moves
        /// the reminder to the snoozed grid until then; GUIDs that no longer resolve are skipped.
        /// </summary>
        public void SnoozeSelectedItems(List<string> checkedRows, int minutes)
        {
            TimeSpan duration = TimeSpan.FromMinutes(minutes);

            foreach (string guid in checkedRows)
            {
                EventReminderEntity ere = EventReminderHandler.Get(Authentication.CurrentUser, this.CurrentTabAccess, guid);
                if (ere != null)
                {
                    ere.SnoozeTimeUTC = DateTime.UtcNow.Add(duration);
                    ere.Save(Authentication.CurrentUser, this.CurrentTabAccess);
                }
            }
            GenerateGrids();
        }
        #endregion

        #region Data
        /// <summary>
        /// Only Time is typed as DateTime, so sorting on it is chronological, while Occured holds
        /// display text.
        /// </summary>
        private DataTable MakeDataTable()
        {
            return new DataTable()
            {
                Columns ={
                            "Guid",
                            "Subject",
                            "Text",
                            "Occured",
                            {"Time", typeof(DateTime)},
                            "Image",
                            "Snoozed"
                        }
            };
        }

        /// <summary>
        /// Columns are cleared first because this runs on every rebuild and would otherwise stack
        /// duplicate columns.
        /// </summary>
        private void SetupGrid(HyperControls.HyperGrid hyperGrid1)
        {
            hyperGrid1.SortString = this.SortString;
            hyperGrid1.Columns.Clear();

            hyperGrid1.Columns.Add(new HyperControls.HGCheckBoxColumn("Guid"));
            hyperGrid1.AddColumn(new HyperControls.HGDataColumn("Subject", GlobalStrings.Subject)).EnableSorting("Subject asc", "Subject desc");
            // The date column shows Occured text but sorts on Time, so its order follows the real
            // timestamps.
            hyperGrid1.AddColumn(new HyperControls.HGDataColumn("Occured", GlobalStrings.Date) { HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center }).EnableSorting("Time asc", "Time desc", "Time desc");

            // The preview URL is just the reminder GUID.
            hyperGrid1.PreviewUrlColumn = (HyperControls.HGUrlColumn)hyperGrid1.AddColumn(new HyperControls.HGUrlColumn("Guid", "{0}"));
        }

        private DataRow GenerateRow(DataTable dt, EventReminderEntity reminder, DateTime usersNow)
        {
            totalReminders++;

            DataRow newRow = dt.NewRow();
            newRow["Guid"] = reminder.GUID;
            newRow["Subject"] = reminder.Subject;
            newRow["Text"] = reminder.BodyText;
            newRow["Time"] = reminder.TimeOccurredUTC;
            newRow["Image"] = "Complete.gif";
            newRow["Snoozed"] = "";

            // A null snooze time makes this lifted comparison false, so the row stays marked
            // complete.
            if ( reminder.SnoozeTimeUTC > DateTime.UtcNow )
            {
                newRow["Image"] = "WaitingStatus.gif";

                DateTime snoozed = reminder.SnoozeTimeUTC.Value.ToLocalTime();
                // Both dates are in the server's local time zone. Boundary example: with now at
                // Wednesday 14:00, a Tuesday date shows "Tue, time"; six days back, midnight is
                // after now minus 7 days and shows the weekday; seven days back, midnight falls
                // before 14:00 that day and shows the short date.
                if (snoozed.Date == usersNow.Date)
                    newRow["Snoozed"] = snoozed.ToString("t");
                else if((snoozed.Date < usersNow.Date && snoozed.Date > usersNow.AddDays(-7)) ||
                        (snoozed.Date > usersNow.Date && snoozed.Date < usersNow.AddDays(7)))
                    newRow["Snoozed"] = snoozed.ToString("ddd") + ", " + snoozed.ToString("t");
                else
                    newRow["Snoozed"] = snoozed.ToString("d");
            }

            DateTime occured = reminder.TimeOccurredUTC.ToLocalTime();
            if (occured.Date == usersNow.Date)
                newRow["Occured"] = occured.ToString("t");
            else if ((occured.Date < usersNow.Date && occured.Date > usersNow.AddDays(-7)) ||
                    (occured.Date > usersNow.Date && occured.Date < usersNow.AddDays(7)))
                newRow["Occured"] = occured.ToString("ddd") + ", " + occured.ToString("t");
            else
                newRow["Occured"] = occured.ToString("d");
            
            return newRow;
        }

        private void GenerateGridSystem()
        {
            tabSystem.Visible = true;

            DataTable dt = MakeDataTable();
            SetupGrid(HyperGridSystem);
            HyperGridSystem.PreviewPaneCallback = "ItemSelectedSystem";

            DateTime usersNow = DateTime.Now;
            foreach (EventReminderEntity er in EventReminderHandler.GetAll(Authentication.CurrentUser, RalveLia.Config.Events.EventEntityBase.AccessLevelType.UserLevel))
            {
                // Uses the opposite test from GenerateGridSnoozed, so at any single instant each
                // reminder belongs to exactly one of the two grids.
                if (er.SnoozeTimeUTC != null && DateTime.UtcNow <= er.SnoozeTimeUTC)//still snoozed
                    continue;

                dt.Rows.Add(GenerateRow(dt, er, usersNow));
            }
            
            // The tab shows the number of due rows; the sort is applied through the table's
            // default view.
            tabSystem.Count = dt.Rows.Count;
            dt.DefaultView.Sort = this.SortString;

            HyperGridSystem.DataSource = dt;
            HyperGridSystem.DataBind();
        }

        private void GenerateGridSnoozed()
        {
            tabSnoozed.Visible = true;

            DataTable dt = MakeDataTable();
            SetupGrid(HyperGridSnoozed);
            HyperGridSnoozed.PreviewPaneCallback = "ItemSelectedSnoozed";

            DateTime usersNow = DateTime.Now;
            foreach (EventReminderEntity er in EventReminderHandler.GetAll(Authentication.CurrentUser, RalveLia.Config.Events.EventEntityBase.AccessLevelType.UserLevel))
            {
                // Includes a reminder through the exact instant its snooze ends, the same instant
                // the due grid leaves it out.
                if (er.SnoozeTimeUTC != null && DateTime.UtcNow <= er.SnoozeTimeUTC)
                    dt.Rows.Add(GenerateRow(dt, er, usersNow));
            }

            tabSnoozed.Count = dt.Rows.Count;
            dt.DefaultView.Sort = this.SortString;

            HyperGridSnoozed.DataSource = dt;
            HyperGridSnoozed.DataBind();
        }
        #endregion
    }
}
