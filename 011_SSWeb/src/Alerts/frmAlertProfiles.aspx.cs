/*
 * Shows the notification profiles in a grid and lets the user search, sort, add, edit and delete
 * them, with the last search and sort kept in session. OnInit wires the button and grid events,
 * then sends the user to the default page if the access check fails. Page_Load fills the column
 * list and restores the saved search only on first load. Each action that changes the view
 * (search, clear, sort, grid regeneration, delete) first writes session state and then calls
 * GenerateGrid, which reads that state, filters through SearchProfiles and binds a DataTable.
 * Deletion skips default profiles and any profile that an alert action in the caller's event hooks
 * refers to.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Telerik.Web.UI;
using EvbeDex.Web;
using EvbeDex.Web.Controls;
using EvbeDex.HyperControls;
using RalveLia.Config.Events;
using RalveLia.Config.Events.Base;
using RalveLia.Data;
using RalveLia.Data.Events;

namespace SSWeb.Alerts
{
    public class frmAlertProfiles : SSWeb.HelperClasses.CustomPage
    {
        protected EvbeDex.Web.Controls.ButtonBarIcon btnAddProfile;
        protected EvbeDex.Web.Controls.ButtonBarEditIcon EditIcon;
        protected EvbeDex.Web.Controls.ButtonBarDeleteIcon DeleteIcon;
        protected EvbeDex.Web.Controls.ButtonBarIcon btnShowHideSearchBar;
        protected EvbeDex.Web.Controls.GlobalizedLabel lblSearch;
        protected System.Web.UI.WebControls.TextBox txtSearchString;
        protected System.Web.UI.WebControls.DropDownList lstColumn;
        protected EvbeDex.Web.Controls.ButtonBarIcon btnGo;
        protected EvbeDex.Web.Controls.ButtonBarIcon btnClear;
        protected EvbeDex.Web.Controls.HyperContextMenu HyperContextMenu1;
        protected System.Web.UI.UpdatePanel UP1;
        protected EvbeDex.HyperControls.HyperGrid HyperGrid1;

        /// <summary>
        /// Search column kept in session so it survives postbacks and return visits. When unset it
        /// is empty, which matches no case in SearchProfiles, so a non-empty search with no column
        /// yields no rows.
        /// </summary>
        private string ColumnChoice
        {
            get 
            {
                if (Session["LastAlertProfileSearchColString"] == null)
                    return string.Empty;

                return (string)Session["LastAlertProfileSearchColString"];
            }
            set { Session["LastAlertProfileSearchColString"] = value; }
        }

        /// <summary>
        /// Last search text, held in session; empty or whitespace means SearchProfiles returns
        /// every profile.
        /// </summary>
        private string SearchString
        {
            get
            {
                if (Session["LastAlertProfileStrSearchString"] == null)
                    return string.Empty;

                return (string)Session["LastAlertProfileStrSearchString"];
            }
            set { Session["LastAlertProfileStrSearchString"] = value; }
        }

        /// <summary>
        /// Used as the grid's sort marker and as DataView.Sort, so it must name columns of the
        /// table built in GenerateGrid (Uid, Name, Type). It defaults to "Name asc".
        /// </summary>
        private string SortString
        {
            get
            {
                if (Session["LastAlertProfileSortString"] == null)
                    return "Name asc";

                return (string)Session["LastAlertProfileSortString"];
            }
            set { Session["LastAlertProfileSortString"] = value; }
        }

        /// <summary>
        /// Handlers are attached before base.OnInit. The access check comes after it, and
        /// Response.Redirect(string) ends the request, so nothing further runs for a denied user.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            HyperGrid1.RegenerateGrid += new HyperGrid.RegenerateGridEventHandler(HyperGrid1_RegenerateGrid);
            HyperGrid1.SortChanged += new HyperGrid.SortChangedEventHandler(HyperGrid1_SortChanged);
            DeleteIcon.Click += new EventHandler(DeleteIcon_Click);
            btnAddProfile.Click += new EventHandler(btnAddProfile_Click);
            btnGo.Click += new EventHandler(btnGo_Click);
            btnClear.Click += new EventHandler(btnClear_Click);

            base.OnInit(e);

            if (!SSWeb.HelperClasses.EventAccessHelper.VerifyAccess())
                Response.Redirect(WebPath.VirtualAppPath + "Default.aspx");
        }
        
        protected void Page_Load(object sender, EventArgs e)
        {
            Title = SSWeb.HelperClasses.GlobalStrings.NotificationProfiles;

            HyperContextMenu1.CreateHyperMenu(HyperGrid1, null, new object[] { btnAddProfile, EditIcon, DeleteIcon });
            // Edit opens the checked row as a double-click does.
            EditIcon.ClientSideScriptOnClick = HyperGrid1.ClientID + ".DoubleClick(" + HyperGrid1.ClientID + ".selected);";
            // Key presses in either search control go to the client EnterHandler with a postback
            // to btnGo, so Enter runs the same search as the Go button.
            txtSearchString.Attributes.Add("OnKeyPress", "return EnterHandler(event, function(){" + ClientScript.GetPostBackEventReference(btnGo, "") + "});");
            lstColumn.Attributes.Add("OnKeyPress", "return EnterHandler(event, function(){" + ClientScript.GetPostBackEventReference(btnGo, "") + "});");

            // Items are added only on the first load, because view state keeps them on postbacks.
            // The saved search is copied back into the controls so the form matches the filtered
            // grid.
            if (!IsPostBack)
            {
                lstColumn.Items.Add(SSWeb.HelperClasses.GlobalStrings.AllFields, "All");
                lstColumn.Items.Add(SSWeb.HelperClasses.GlobalStrings.NotificationProfileName, "Name");
                lstColumn.Items.Add(SSWeb.HelperClasses.GlobalStrings.Type, "Type");

                txtSearchString.Text = SearchString;
                lstColumn.SelectValue(ColumnChoice);

                GenerateGrid();
            }
        }

        /// <summary>
        /// Rebuilds the grid from scratch on each call. It clears and re-adds the columns, applies
        /// the session sort, and fills one row per profile that SearchProfiles returns.
        /// </summary>
        private void GenerateGrid()
        {
            ShowGridFooter = true;
            HyperGrid1.Columns.Clear();

            HyperGrid1.SortString = SortString;
            HyperGrid1.SortDownImg = SkinImages + "Misc/down.gif";
            HyperGrid1.SortUpImg = SkinImages + "Misc/up.gif";

            // {0} is replaced by a row's Uid. The access query string is joined with "&" because
            // "?edit=" has already opened the query.
            string editURL = EvbeDex.Web.WebPath.VirtualAppPath + "Alerts/frmAlertProfile.aspx?edit={0}" + SSWeb.HelperClasses.EventAccessHelper.GetAccessQueryString("&");

            // The checkbox column takes Uid, the profile GUID, which DeleteIcon_Click reads back
            // as row ids.
            HyperGrid1.AddColumn(new HGCheckBoxColumn("Uid"));
            HyperGrid1.AddColumn(new HGDataColumn("Name", SSWeb.HelperClasses.GlobalStrings.NotificationProfileName)).EnableSorting("Name", "Name desc", "Name desc");
            HyperGrid1.AddColumn(new HGDataColumn("Type", "Type")).EnableSorting("Type", "Type desc", "Type desc");
            HyperGrid1.DoubleClickUrlColumn = (HGUrlColumn)HyperGrid1.AddColumn(new HGUrlColumn("Uid", editURL));

            List<EventProfileEntity> searchList = SearchProfiles();

            DataTable dt = new DataTable();
            dt.Columns.Add("Uid");
            dt.Columns.Add("Name");
            dt.Columns.Add("Type");

            foreach (EventProfileEntity emailProfiles in searchList)
            {
                DataRow dr = dt.NewRow();

                dr["Uid"] = emailProfiles.GUID;
                // Default profiles have their name passed through GlobalString for display, while
                // other profiles show their stored name. Searching still matches the stored
                // ProfileName, not the displayed text.
                if (emailProfiles.IsDefaultProfile)
                    dr["Name"] = GlobalString(emailProfiles.ProfileName);
                else
                    dr["Name"] = emailProfiles.ProfileName;

                dr["Type"] = emailProfiles.Type;

                dt.Rows.Add(dr);
            }
            // The sort is applied to the table's default view before binding.
            dt.DefaultView.Sort = SortString;
            HyperGrid1.DataSource = dt;
            HyperGrid1.DataBind();
        }

        /// <summary>
        /// Case-insensitive substring match, made by upper-casing both sides. The column choice is
        /// trimmed and lower-cased, so "All", "Name" and "Type" from the list or btnClear hit the
        /// cases. For example, search "adm" with column "Name" keeps a profile named "Site Admins".
        /// An unrecognised column adds nothing.
        /// </summary>
        private List<EventProfileEntity> SearchProfiles()
        {
            List<EventProfileEntity> searchList = new List<EventProfileEntity>();

            if (SearchString.Trim() != "")
            {
                foreach (EventProfileEntity emailProfiles in GetProfiles())
                {
                    switch (ColumnChoice.Trim().ToLowerInvariant())
                    {
                        case "all":
                            if (emailProfiles.ProfileName.ToUpperInvariant().Contains(SearchString.ToUpperInvariant()) || 
                                emailProfiles.Type.ToUpperInvariant().Contains(SearchString.ToUpperInvariant()))
                                searchList.Add(emailProfiles);
                            break;
                        case "name":
                            if (emailProfiles.ProfileName.ToUpperInvariant().Contains(SearchString.ToUpperInvariant()))
                                searchList.Add(emailProfiles);
                            break;
                        case "type":
                            if (emailProfiles.Type.ToUpperInvariant().Contains(SearchString.ToUpperInvariant()))
                                searchList.Add(emailProfiles);
                            break;
                    }
                }
            }
            else
                searchList = GetProfiles();

            return searchList;
        }

        /// <summary>
        /// Resets the session filter to no text and column "All", then rebuilds the grid.
        /// </summary>
        protected void btnClear_Click(object sender, EventArgs e)
        {
            SearchString = "";
            ColumnChoice = "All";
            GenerateGrid();
        }
        
        protected void btnGo_Click(object sender, EventArgs e)
        {
            // The text is trimmed before it is stored, so surrounding spaces never affect
            // matching.
            SearchString = txtSearchString.Text.Trim();
            ColumnChoice = lstColumn.SelectedValue;
            GenerateGrid();
        }
        
        protected void HyperGrid1_RegenerateGrid(object sender, EventArgs args)
        {
            GenerateGrid();
        }
        
        /// <summary>
        /// Stores the new sort in session so later rebuilds and visits keep it.
        /// </summary>
        protected void HyperGrid1_SortChanged(object sender, HyperGrid.SortChangedEventArgs args)
        {
            SortString = args.SortString;
            GenerateGrid();
        }
        

        protected void btnAddProfile_Click(object sender, EventArgs e)
        {
            // No edit parameter is passed, so the profile form opens empty. Here the access query
            // string opens the query with "?".
            Response.Redirect(Path.Combine(EvbeDex.Web.WebPath.VirtualAppPath, "Alerts/frmAlertProfile.aspx" + SSWeb.HelperClasses.EventAccessHelper.GetAccessQueryString("?")));
        }
        
        /// <summary>
        /// For each checked id, it loads the caller's hooks by role: a system admin gets owner "",
        /// a site-level user with site access gets the site id, and anyone else gets their user
        /// name. It then looks for an "AlertAction" whose "alertprofileguid" input equals the id. A
        /// profile is deleted only when it is not a default profile and no hook refers to it;
        /// otherwise it stays, with no message.
        /// </summary>
        protected void DeleteIcon_Click(object sender, EventArgs e)
        {
            bool hasHook = false;
            List<EvbeDex.Events.EventHook> eventList;
            foreach (string id in HyperGrid1.CheckedRows)
            {
                // Reset for each id so that one referenced profile does not block the next.
                hasHook = false;
                if (SSWeb.HelperClasses.Authentication.SystemAdminLoggedIn)
                    eventList = EventRoot.GetEventHooksByOwner("");
                else if (SSWeb.HelperClasses.EventAccessHelper.IsSiteAccessible && SSWeb.HelperClasses.EventAccessHelper.IsSiteLevel)
                    eventList = EventRoot.GetEventHooksByOwner(Global.CurrentUser.SiteID.ToString());
                else
                    eventList = EventRoot.GetEventHooksByOwner(Global.CurrentUser.UserName);

                foreach (EvbeDex.Events.EventHook eventHook in eventList)
                {
                    foreach (EvbeDex.Events.EventAction eventAction in eventHook.GetActionsClone())
                    {
                        if (eventAction.Key == "AlertAction") // the action's key; its ResourceID is "@EventAction_Alert"
                        {
                            // Input value and row id are compared with ordinal string equality.
                            hasHook = eventAction.Inputs.Any(input => input.Key == "alertprofileguid" && input.Value == id);
                            if (hasHook)
                                break;
                        }
                    }
                    if (hasHook)
                        break;
                }

                // The profile is fetched again to read its default flag. Get and Delete both use
                // the current user and access level.
                if (!EventProfileHandler.Get(Global.CurrentUser, SSWeb.HelperClasses.EventAccessHelper.AccessLevel, id).IsDefaultProfile && !hasHook)
                    EventProfileHandler.Delete(Global.CurrentUser, SSWeb.HelperClasses.EventAccessHelper.AccessLevel, id);
            }

            GenerateGrid();
        }

        /// <summary>
        /// Loads every profile visible to the current user at the current access level;
        /// SearchProfiles calls it once per rebuild.
        /// </summary>
        public List<EventProfileEntity> GetProfiles()
        {
            return EventProfileHandler.GetAll(Global.CurrentUser, SSWeb.HelperClasses.EventAccessHelper.AccessLevel);
        }
    }
}
