/*
 * Shows the event hooks owned at the user, site or system level in a grid, with session-saved
 * search and sort, filters from the query string, and deletion. Page_Load sets the level from the
 * "level" query value combined with role checks, builds the Add link, sends site-level users who
 * are neither system admins nor DomainAdmin to logout, and restores the saved search on first
 * load. GenerateGrid gets the hooks for the level through GetHooks and looks up each hook's event
 * template in a per-request cache. It then filters by the optional "bycat" and "bygroup" values
 * and the search, and binds a sorted DataTable. Postback handlers run after Page_Load, so
 * siteLevel and systemLevel are set before GetHooks reads them in GenerateGrid or DeleteHook.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Web.UI.WebControls;
using Telerik.Web.UI;
using EvbeDex.Events;
using EvbeDex.HyperControls;
using SSWeb.HelperClasses;
using EvbeDex.Web;
using EvbeDex.Web.Controls;
using RalveLia.Data.Events;

namespace SSWeb.Alerts
{
    public class frmAlerts : SSWeb.HelperClasses.CustomPage
    {
        private string ColumnChoice
        {
            get
            {
                if (Session["LastEventAlertsSearchColString"] == null)
                    return string.Empty;

                return (string)Session["LastEventAlertsSearchColString"];
            }
            set { Session["LastEventAlertsSearchColString"] = value; }
        }

        private string SearchString
        {
            get
            {
                if (Session["LastEventAlertsStrSearchString"] == null)
                    return string.Empty;

                return (string)Session["LastEventAlertsStrSearchString"];
            }
            set { Session["LastEventAlertsStrSearchString"] = value; }
        }

        private int PageNum
        {
            get { return (int)(Session["EventAlertsUsersPageNum"] ?? 0); }
            set { Session["EventAlertsUsersPageNum"] = value; }
        }

        /// <summary>
        /// Sort expression kept in session; defaults to "Name asc". It must name columns of the
        /// table built in GenerateGrid.
        /// </summary>
        private string SortString
        {
            get
            {
                if (Session["LastEventsSortString"] == null)
                    return "Name asc";

                return (string)Session["LastEventsSortString"];
            }
            set { Session["LastEventsSortString"] = value; }
        }
        
        /// <summary>
        /// Event templates keyed by event number. GetEvent loads them on first use, and since a
        /// page instance serves one request, the cache lasts one request.
        /// </summary>
        private Dictionary<int, Event> _list = null;

        /// <summary>
        /// Both false means user level; only Page_Load sets them.
        /// </summary>
        private bool siteLevel = false;
        private bool systemLevel = false;

        protected EvbeDex.Web.Controls.ButtonBarIcon btnAdd;
        protected EvbeDex.Web.Controls.ButtonBarEditIcon btnEdit;
        protected EvbeDex.Web.Controls.ButtonBarDeleteIcon btnDelete;
        protected EvbeDex.Web.Controls.ButtonBarIcon btnShowHideSearchBar;
        protected EvbeDex.Web.Controls.GlobalizedLabel lblSearch;
        protected System.Web.UI.WebControls.TextBox txtSearchString;
        protected System.Web.UI.WebControls.DropDownList lstColumn;
        protected EvbeDex.Web.Controls.ButtonBarIcon btnGo;
        protected EvbeDex.Web.Controls.ButtonBarIcon btnClear;
        protected EvbeDex.Web.Controls.HyperContextMenu HyperContextMenu1;
        protected System.Web.UI.UpdatePanel UpdatePanel1;
        protected EvbeDex.HyperControls.HyperGrid HyperGrid1;

        /// <summary>
        /// Access is checked after base.OnInit; a failed check redirects to the default page, which
        /// ends the request.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            btnDelete.Click += new EventHandler(btnDelete_Click);
            HyperGrid1.SortChanged += new HyperGrid.SortChangedEventHandler(HyperGrid1_SortChanged);
            btnGo.Click += new EventHandler(btnGo_Click);
            btnClear.Click += new EventHandler(btnClear_Click);

            base.OnInit(e);

            if (!SSWeb.HelperClasses.EventAccessHelper.VerifyAccess())
                Response.Redirect(WebPath.VirtualAppPath + "Default.aspx");
        }
        
        protected void Page_Load(object sender, EventArgs e)
        {
            HyperContextMenu1.CreateHyperMenu(HyperGrid1, null, new object[] { btnAdd, btnEdit, btnDelete });
            // Edit opens the checked row as a double-click does.
            btnEdit.ClientSideScriptOnClick = HyperGrid1.ClientID + ".DoubleClick(" + HyperGrid1.ClientID + ".selected);";
            Title = SSWeb.HelperClasses.GlobalStrings.Events;

            // A level is granted only when the query asks for it and the role allows it. For
            // example, "?level=system" from someone who is not a system admin leaves both flags
            // false, so they see their own hooks.
            siteLevel = (Request.QueryString["level"] == "site" && SSWeb.HelperClasses.EventAccessHelper.IsSiteAccessible ? true : false);
            systemLevel = (Request.QueryString["level"] == "system" && Authentication.SystemAdminLoggedIn ? true : false);

            txtSearchString.Attributes.Add("OnKeyPress", "return EnterHandler(event, function(){" + ClientScript.GetPostBackEventReference(btnGo, "") + "});");
            lstColumn.Attributes.Add("OnKeyPress", "return EnterHandler(event, function(){" + ClientScript.GetPostBackEventReference(btnGo, "") + "});");

            // The query string for the Add page carries the effective level, plus bygroup
            // unchanged when present.
            string temp = "?level=user";

            if (siteLevel)
                temp = "?level=site";
            else if (systemLevel)
                temp = "?level=system";

            if (!string.IsNullOrEmpty(Request.QueryString["bygroup"]))
                temp += "&bygroup=" + Request.QueryString["bygroup"];

            btnAdd.NavigateURL = "frmAlert.aspx" + temp;

            //If the user is not a system administrator, is accessing the site level and does not have administrator rights, log them out
            if (!Authentication.SystemAdminLoggedIn && siteLevel && Authentication.ActiveAccount.SecurityLevel != AuthenticationSecurityLevel.DomainAdmin)
            {
                // The return stops further page setup once the redirect is issued.
                Response.Redirect(WebPath.VirtualAppPath + "Logout.aspx");
                return;
            }

            // The list values are lower case to match the case labels in GenerateGrid.
            if (!IsPostBack)
            {
                lstColumn.Items.Add(new ListItem(GlobalStrings.AllFields, "all"));
                lstColumn.Items.Add(new ListItem(GlobalStrings.Name, "name"));
                lstColumn.Items.Add(new ListItem(GlobalStrings.EventCategory, "category"));
                lstColumn.Items.Add(new ListItem(GlobalStrings.EventType, "type"));
                lstColumn.Items.Add(new ListItem(GlobalStrings.Conditions, "condition"));
                lstColumn.Items.Add(new ListItem(GlobalStrings.Actions, "action"));

                txtSearchString.Text = SearchString;
                lstColumn.SelectValue(ColumnChoice);

                GenerateGrid();
            }
        }

        /// <summary>
        /// Chooses the owner key by level: "" for system, the site id for site, the user name
        /// otherwise. systemLevel is checked first, but Page_Load never sets both flags at once.
        /// </summary>
        private List<EventHook> GetHooks()
        {
            if (systemLevel)
                return EventRoot.GetEventHooksByOwner("");
            else if (siteLevel)
                return EventRoot.GetEventHooksByOwner(Global.CurrentUser.SiteID.ToString());
            else
                return EventRoot.GetEventHooksByOwner(Global.CurrentUser.UserName);
        }

        /// <summary>
        /// A hook whose event number is missing from the list gets a blank Event with no
        /// requirements, so it still produces a row instead of throwing.
        /// </summary>
        private Event GetEvent(int eventNum)
        {
            if (_list == null)
                _list = EventRoot.GetEventList();

            if (!_list.ContainsKey(eventNum))
                return new Event("", "", "", "", EventRequirements.None);

            return _list[eventNum];
        }

        /// <summary>
        /// Removes the hook only if its GUID, compared case-insensitively, is among the hooks of
        /// the current level. Checked ids owned elsewhere are ignored, and the search stops at the
        /// first match.
        /// </summary>
        private void DeleteHook(string guid)
        {
            foreach (EventHook hook in GetHooks())
            {
                if (string.Equals(Convert.ToString(hook.Guid), guid, StringComparison.OrdinalIgnoreCase))
                {
                    EventRoot.RemoveEventHook(guid);
                    return;
                }
            }
        }


        /// <summary>
        /// Rebuilds the columns and rows on each call. Only Name, EventCategory and EventType can
        /// be sorted; empty Conditions and Actions cells show a dash.
        /// </summary>
        private void GenerateGrid()
        {
            ShowGridFooter = true;

            HyperGrid1.SortString = SortString;
            HyperGrid1.SortDownImg = SkinImages + "Misc/down.gif";
            HyperGrid1.SortUpImg = SkinImages + "Misc/up.gif";

            HyperGrid1.Columns.Clear();
            HyperGrid1.Columns.Add(new HGCheckBoxColumn("Guid"));
            HyperGrid1.AddColumn(new HGDataColumn("Name", GlobalStrings.Name)).EnableSorting("Name asc", "Name desc");
            HyperGrid1.AddColumn(new HGDataColumn("EventCategory", GlobalStrings.EventCategory)).EnableSorting("EventCategory asc", "EventCategory desc");
            HyperGrid1.AddColumn(new HGDataColumn("EventType", GlobalStrings.EventType)).EnableSorting("EventType asc", "EventType desc");
            HyperGrid1.AddColumn(new HGDataColumn("Conditions", GlobalStrings.Conditions)).DashOnEmpty = true;
            HyperGrid1.AddColumn(new HGDataColumn("Actions", GlobalStrings.Actions)).DashOnEmpty = true;
            // Pressing Delete in the grid runs the same command as the delete button.
            HyperGrid1.DeleteKeyCallback = btnDelete.GetJavascriptCommand();

            // The optional bycat and bygroup values narrow the rows. Each is compared
            // case-insensitively with the invariant culture: bycat against the template's
            // CategoryResourceId, bygroup against the hook's EventGroup.
            string selectedCatStr = Request.QueryString["bycat"];
            bool byCat = false;
            if (!string.IsNullOrEmpty(selectedCatStr))
                byCat = true;

            string groupStr = Request.QueryString["bygroup"];
            bool byGroup = false;
            if (!string.IsNullOrEmpty(groupStr))
                byGroup = true;

            // The level marker and the active filters are appended to each row's edit URL.
            string queryString;
            if (systemLevel)
                queryString = "&level=system";
            else if (siteLevel)
                queryString = "&level=domain";
            else
                queryString = "&level=user";

            if (byGroup)
                queryString += "&bygroup=" + groupStr;
            if (byCat)
                queryString += "&bycat=" + selectedCatStr;

            // {0} becomes the hook's Guid.
            HyperGrid1.DoubleClickUrlColumn = (HGUrlColumn)HyperGrid1.AddColumn(new HGUrlColumn("Guid", "frmAlert.aspx?edit={0}" + queryString));

            DataTable dt = new DataTable();
            dt.Columns.Add("Guid");
            dt.Columns.Add("Name");
            dt.Columns.Add("EventCategory");
            dt.Columns.Add("EventType");
            dt.Columns.Add("Conditions");
            dt.Columns.Add("Actions");
            dt.Columns.Add("rowNum");

            Event eventTemplate;
            bool include;
            string strSearch;

            foreach (EventHook hook in GetHooks())
            {
                eventTemplate = GetEvent(hook.EventGuid);

                // The category and group filters run before the text search, so a skipped hook is
                // never matched.
                if (byCat && string.Compare(selectedCatStr, eventTemplate.CategoryResourceId, true, System.Globalization.CultureInfo.InvariantCulture) != 0)
                    continue;

                if (byGroup && string.Compare(groupStr, hook.EventGroup, true, System.Globalization.CultureInfo.InvariantCulture) != 0)
                    continue;

                // The search text is trimmed and lower-cased, and each candidate field is
                // lower-cased before the substring test. "all" checks the name, the translated
                // category and type, and the joined condition and action text. A column value
                // outside the cases leaves include true, so the hook is kept.
                include = true;
                if (SearchString.Trim() != "")
                {
                    strSearch = SearchString.Trim().ToLowerInvariant();
                    switch (ColumnChoice.Trim().ToLowerInvariant())
                    {
                        case "all":
                            if (!(hook.Name.ToLowerInvariant().Contains(strSearch) ||
                                GlobalString(eventTemplate.CategoryResourceId).ToLowerInvariant().Contains(strSearch) ||
                                GlobalString(eventTemplate.NameResourceId).ToLowerInvariant().Contains(strSearch) ||
                                StringifyConditions(hook.GetConditionsClone()).ToLowerInvariant().Contains(strSearch) ||
                                StringifyActions(hook.GetActionsClone()).ToLowerInvariant().Contains(strSearch)))
                                include = false;
                            break;
                        case "name":
                            if (!hook.Name.ToLowerInvariant().Contains(strSearch))
                                include = false;
                            break;
                        case "category":
                            if (!GlobalString(eventTemplate.CategoryResourceId).ToLowerInvariant().Contains(strSearch))
                                include = false;
                            break;
                        case "type":
                            if (!GlobalString(eventTemplate.NameResourceId).ToLowerInvariant().Contains(strSearch))
                                include = false;
                            break;
                        case "condition":
                            if (!StringifyConditions(hook.GetConditionsClone()).ToLowerInvariant().Contains(strSearch))
                                include = false;
                            break;
                        case "action":
                            if (!StringifyActions(hook.GetActionsClone()).ToLowerInvariant().Contains(strSearch))
                                include = false;
                            break;
                    }
                }
                if (!include)
                    continue;

                DataRow dr = dt.NewRow();
                dr["Guid"] = hook.Guid;
                dr["Name"] = hook.Name;
                // Category and type come from the template's resource ids translated through
                // GlobalString. A blank template gives blank text here.
                dr["EventCategory"] = GlobalString(eventTemplate.CategoryResourceId);
                dr["EventType"] = GlobalString(eventTemplate.NameResourceId);
                dr["Conditions"] = StringifyConditions(hook.GetConditionsClone());
                dr["Actions"] = StringifyActions(hook.GetActionsClone());
                dt.Rows.Add(dr);
            }

            // Sort the data for grid consumption
            dt.DefaultView.Sort = SortString;
            // ToTable copies the rows in view order, so the grid receives a table that is already
            // sorted.
            dt = dt.DefaultView.ToTable("newTable");

            HyperGrid1.DataSource = dt;
            HyperGrid1.DataBind();
        }


        private void HyperGrid1_SortChanged(object sender, HyperGrid.SortChangedEventArgs args)
        {
            // Saves the new sort in session, then rebuilds with it.
            SortString = args.SortString;
            GenerateGrid();
        }

        /// <summary>
        /// Deletes each checked hook that belongs to the current level, then rebuilds the grid.
        /// </summary>
        private void btnDelete_Click(object sender, EventArgs e)
        {
            foreach (string id in HyperGrid1.CheckedRows)
                DeleteHook(id);

            GenerateGrid();
        }

        protected void btnClear_Click(object sender, EventArgs e)
        {
            SearchString = "";
            // "all" is lower case to match the list value and the switch in GenerateGrid.
            ColumnChoice = "all";
            GenerateGrid();
        }
        
        protected void btnGo_Click(object sender, EventArgs e)
        {
            // Stored as typed; GenerateGrid trims it before it matches.
            SearchString = txtSearchString.Text;
            ColumnChoice = lstColumn.SelectedValue;
            GenerateGrid();
        }

        /// <summary>
        /// Joins the translated ResourceID of each action with ", ". For example, two actions shown
        /// as "Email" and "Log" give "Email, Log"; an empty list gives an empty string. The same
        /// text is displayed and searched, so a search matches what the column shows.
        /// </summary>
        private string StringifyActions(List<EventAction> actions)
        {
            StringBuilder builder = new StringBuilder();
            bool first = true;
            foreach (EventAction a in actions)
            {
                builder.Append((first ? "" : ", ") + GlobalString(a.ResourceID));
                first = false;
            }

            return builder.ToString();
        }

        /// <summary>
        /// Same joining as StringifyActions, using each condition's DescriptionResourceId.
        /// </summary>
        private string StringifyConditions(List<EventCondition> conditions)
        {
            StringBuilder builder = new StringBuilder();
            bool first = true;
            foreach (EventCondition c in conditions)
            {
                builder.Append((first ? "" : ", ") + GlobalString(c.DescriptionResourceId));
                first = false;
            }

            return builder.ToString();
        }
    }
}
