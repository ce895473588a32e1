/*
 * Lets a user create or edit one event hook (an alert): its name, group, event type and the
 * conditions under which it fires, and, for an existing hook, shows its actions in a grid.
 * Page_Load runs SetFlagsFromQuery on every request to read the level, the edit guid and the
 * loaded hook and event; on the first request it fills the dropdowns and builds the condition rows
 * through SetupEvent, which calls SetConditions and SetActions. Condition inputs are created in
 * code with IDs such as "enabled_", "condition_", "condition2_" and "conditiontype_" plus the
 * condition key. Save reads them straight from Request.Form under the same naming prefix. Save
 * replaces an edited hook under its existing guid, and the Save, Add and Delete handlers redirect
 * with queryStringText so the level and filters carry over.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Web.UI;
using System.Web.UI.WebControls;
using RalveLia.Config.Events;
using RalveLia.Data.Events;
using EvbeDex.Events;
using SSWeb.HelperClasses;
using EvbeDex.Web;

namespace SSWeb.Alerts
{
    public partial class frmAlert : SSWeb.HelperClasses.CustomPage
    {
        #region Fields (11) 

        /// <summary>
        /// Guid of the hook being edited, taken from the "edit" query value; Save overwrites it
        /// with the saved hook's guid so the Add and Delete redirects point at that hook, including
        /// a newly created one.
        /// </summary>
        string editGuid = "";

        /// <summary>
        /// Set only in edit mode; otherwise null, which the builders check before falling back to
        /// saved values.
        /// </summary>
        private Event editEvent;
        private EventHook editHook;
        private bool editMode;
        /// <summary>
        /// Naming-container prefix of the server-side UniqueID, used to find posted values of
        /// controls created in code; e.g. UniqueID "ctl00$Main$txtHookName" with ID "txtHookName"
        /// gives "ctl00$Main$".
        /// </summary>
        private string prefix = "";
        /// <summary>
        /// Same prefix taken from ClientID, used when building client script that refers to element
        /// ids.
        /// </summary>
        private string prefixClient = "";

        /// <summary>
        /// Always starts with "?level=..." after SetFlagsFromQuery, so every redirect appends
        /// further values with "&amp;".
        /// </summary>
        private string queryStringText = "";
        /// <summary>
        /// Collects one CheckCondition call per condition-type dropdown built in
        /// BuildConditionsDropDown.
        /// </summary>
        private string scriptsToRun = "";
        /// <summary>
        /// True on the first request and after a category or type change; tells the builders to use
        /// prefill values instead of posted ones.
        /// </summary>
        private bool eventTypeChanged;
        /// <summary>
        /// Granted only when the query asks for the level and the matching access check passes;
        /// otherwise the page works at user level.
        /// </summary>
        private bool siteLevel;
        private bool systemLevel;

        #endregion Fields 

        #region Methods 

        // Protected Methods (3) 

        protected override void OnInit(EventArgs e)
        {
            this.ddlEventCategory.SelectedIndexChanged += ddEventCategory_SelectedIndexChanged;
            this.ddlEventType.SelectedIndexChanged += ddEventType_SelectedIndexChanged;
            // Auto-postback makes a category change reach ddEventCategory_SelectedIndexChanged on
            // the server, which refills the event types.
            this.ddlEventCategory.AutoPostBack = true;
            this.btnSave.Click += btnSave_Click;
            this.btnAdd.Click += btnAdd_Click;
            this.btnDelete.Click += btnDelete_Click;
            // The prefixes are computed here and again in SetFlagsFromQuery; both cut the control
            // ID off the end of its full id.
            this.prefix = this.txtHookName.UniqueID.Substring(0, this.txtHookName.UniqueID.IndexOf(this.txtHookName.ID));
            this.prefixClient = this.txtHookName.ClientID.Substring(0, this.txtHookName.ClientID.IndexOf(this.txtHookName.ID));
            base.OnInit(e);
            // Users who fail the access check are sent to the application's Default.aspx before
            // any page logic runs.
            if (!EventAccessHelper.VerifyAccess())
            { Response.Redirect(EvbeDex.Web.WebPath.VirtualAppPath + "Default.aspx"); }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            // A first request that arrives with "fromAction", as btnDelete_Click's redirect does,
            // opens the second tab; tab strip and multipage indexes are both set so the header and
            // visible page match.
            if (!this.IsPostBack && !string.IsNullOrEmpty(Request.QueryString["fromAction"]))
            {
                this.TabStrip.SelectedIndex = 1;
                this.MP1.SelectedIndex = 1;
            }
        }

        #endregion Methods 

        #region Event Handlers 

        protected void Page_Load(object sender, EventArgs e)
        {
            this.Title = GlobalStrings.Events;
            // Binds the grid's context menu to the add, edit and delete buttons.
            this.HyperContextMenu1.CreateHyperMenu(this.HyperGrid1, null, this.btnAdd, this.btnEdit, this.btnDelete);

            // Must run on every request, postbacks included, because Save and the builders depend
            // on the prefixes, level flags and editHook it sets.
            this.SetFlagsFromQuery();
            if (!this.IsPostBack)
            {
                // Cancel returns to the list with the same level and filters.
                this.btnCancel.NavigateURL = "frmAlerts.aspx" + this.queryStringText;
                this.SetupCommon();
                if (!this.editMode)
                {
                    this.SetupNewAlert();
                }
                else
                {
                    // In edit mode the event cannot be changed: Save takes the event guid from
                    // editEvent, not from this dropdown.
                    this.ddlEventType.ReadOnly = true;
                    this.ddlEventCategory.Visible = false;
                    this.SetupEdit();
                }
            }
        }

        // Private Methods 

        private void btnDelete_Click(object sender, EventArgs e)
        {
            // Starts from a clone of the hook's actions and drops every action whose Guid is among
            // the grid's checked rows; the inner break stops at the first match.
            List<EventAction> clonedActions = editHook.GetActionsClone();
            foreach (EventAction ea in this.editHook.GetActionsClone())
            {
                foreach (string guid in this.HyperGrid1.CheckedRows)
                {
                    if (ea.Guid == guid)
                    {
                        clonedActions.Remove(ea);
                        break;
                    }
                }
            }
            // Must come before Save, because Save builds the new hook from
            // editHook.GetActionsClone(), so the reduced list is what gets stored.
            editHook.SetActions(clonedActions);
            this.Save();
            // Reloads this page for the same hook with "fromAction" set so the actions tab is
            // shown again.
            Response.Redirect("frmAlert.aspx" + this.queryStringText + "&edit=" + this.editGuid + "&fromAction=true");
        }

        private void btnAdd_Click(object sender, EventArgs e)
        {
            // Saving first makes sure the hook exists and editGuid holds its guid, which goes to
            // the action page as "eventGuid".
            bool ok = this.Save();
            if (ok)
            {
                Response.Redirect("frmAlertAction.aspx" + this.queryStringText + "&eventGuid=" + this.editGuid);
            }
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            // On failure no redirect happens, and ResultFailure, set by Save, carries the message.
            bool ok = this.Save();
            if (ok)
            {
                Response.Redirect("frmAlerts.aspx" + this.queryStringText);
            }
        }

        private bool Save()
        {
            // Rebuilds the option and condition rows for the chosen event so they are still on the
            // page when a check below returns false; the values saved are read from Request.Form,
            // not from these controls.
            this.SetupEvent();
            if (string.IsNullOrEmpty(this.txtHookName.Text))
            {
                // An empty hook name stops the save before anything is changed.
                ResultFailure = Strings.Alerts.frmAlert.ErrorNoName;
                return false;
            }
            string eventGuid;
            // In edit mode the read-only type dropdown is bypassed and the event is the one loaded
            // for the hook.
            if (this.editMode)
                eventGuid = this.editEvent.Guid;
            else
                eventGuid = this.ddlEventType.SelectedValue;
            Event e = this.GetEventByGuid(eventGuid);
            if (e == null)
            {
                // An event guid that no longer resolves stops the save with a generic error.
                ResultFailure = Strings.Alerts.frmAlert.ErrorSaving;
                return false;
            }
            // A new hook starts with no actions; an edited hook keeps a copy of its current
            // actions.
            List<EventAction> actions = new List<EventAction>();
            if (this.editMode)
                actions = this.editHook.GetActionsClone();
            List<EventCondition> conditions = new List<EventCondition>();

            // Empty pickers default to the current site-local time, the two times are swapped into
            // order, and only the UTC time of day is stored, as tick strings under the key
            // "eventoccured". E.g. picks of 17:00 and 09:00 at a site two hours ahead of UTC
            // become 07:00 and 15:00 UTC, stored as 252000000000 and 540000000000 ticks.
            if (this.enabled_timeofday.Checked)
            {
                DateTime dt1 = this.condition_timeofday.SelectedDate != null ? this.condition_timeofday.SelectedDate.Value : SiteHelper.UtcToLocal(DateTime.UtcNow, Authentication.CurrentUser.SiteID);
                DateTime dt2 = this.condition2_timeofday.SelectedDate != null ? this.condition2_timeofday.SelectedDate.Value : SiteHelper.UtcToLocal(DateTime.UtcNow, Authentication.CurrentUser.SiteID);
                if (dt1 > dt2)
                {
                    DateTime tmp = dt2;
                    dt2 = dt1;
                    dt1 = tmp;
                }
                var dtU1 = SiteHelper.TimeZone.ConvertToUtc(dt1);
                TimeSpan tspan1 = dtU1.TimeOfDay;
                TimeSpan tspan2 = SiteHelper.TimeZone.ConvertToUtc(dt2).TimeOfDay;

                conditions.Add(EventCondition.ConditionFactory("evbedex.events.eventconditiontime", "@EventCondition_TimeOfDay", "eventoccured",
                    tspan1.Ticks.ToString(), tspan2.Ticks.ToString(), this.conditiontype_timeofday.SelectedValue));
            }

            // Hidden conditions and conditions whose requirements the current level does not meet
            // get their prefill value with "Equals", whatever was posted; a null prefill becomes
            // "".
            foreach (EventCondition c in e.Conditions)
            {
                if (c.Hidden || !this.HasRequirements(c.Requirements))
                {
                    String prefillValue = EventHelper.GetPrefillValue(c.PrefillKey, e, this.siteLevel, this.systemLevel) as String;
                    conditions.Add(EventCondition.ConditionFactory(c.GetType().ToString(), c.DescriptionResourceId, c.Key, (prefillValue ?? ""), "", "Equals"));
                    continue;
                }
                // A checked checkbox posts "on" and an unchecked one posts nothing, so only ticked
                // conditions are kept; values absent from the form come through as null.
                if (Request.Form[this.prefix + "enabled_" + c.Key] == "on")
                {
                    var v1 = Request.Form[this.prefix + "condition_" + c.Key];
                    var v2 = Request.Form[this.prefix + "condition2_" + c.Key];
                    var type = Request.Form[this.prefix + "conditiontype_" + c.Key];
                    conditions.Add(EventCondition.ConditionFactory(c.GetType().ToString(), c.DescriptionResourceId, c.Key, v1, v2, type));
                }
            }
            // The old hook is removed before the new one is added under the same guid, so an edit
            // replaces it instead of leaving two copies.
            if (this.editMode)
                EventRoot.RemoveEventHook(this.editGuid);
            EventHook hook = new EventHook();
            hook.SetActions(actions);
            hook.SetConditions(conditions);
            hook.EventGuid = e.EventId;
            hook.EventGroup = this.ddlEventGroup.SelectedValue;
            // New hooks get a fresh guid in "n" form (32 hex digits, no dashes).
            hook.Guid = this.editMode ? this.editGuid : Guid.NewGuid().ToString("n");
            this.editGuid = hook.Guid;
            hook.Name = this.txtHookName.Text;
            hook.GroupID = "";
            // Owner is empty for system hooks, the site ID for site hooks, and the user name
            // otherwise.
            if (this.systemLevel) hook.Owner = "";
            else if (this.siteLevel) hook.Owner = Global.CurrentUser.SiteID.ToString();
            else hook.Owner = Global.CurrentUser.UserName;
            hook.Repeating = false;
            EventRoot.AddEventHook(hook);
            return true;

        }

        private void ddEventType_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Marks a type change so the rebuilt inputs take prefill values instead of values
            // posted for the previous event.
            this.eventTypeChanged = true;
            this.SetupEvent();
        }

        private void ddEventCategory_SelectedIndexChanged(object sender, EventArgs e)
        {
            this.eventTypeChanged = true;
            // The event list must be refilled before SetupEvent, which reads the selected type.
            this.PopulateEventsFromCategory();
            this.SetupEvent();
        }

        private void SetFlagsFromQuery()
        {
            this.prefix = this.txtHookName.UniqueID.Substring(0, this.txtHookName.UniqueID.IndexOf(this.txtHookName.ID));
            this.prefixClient = this.txtHookName.ClientID.Substring(0, this.txtHookName.ClientID.IndexOf(this.txtHookName.ID));
            if (!this.IsPostBack)
            {
                // The first request counts as a type change, so empty inputs take their prefill
                // values.
                this.eventTypeChanged = true;
            }
            // A level asked for in the query without the matching access falls back to user level.
            this.siteLevel = this.Request.QueryString["level"] == "site" && EventAccessHelper.IsSiteAccessible;
            this.systemLevel = this.Request.QueryString["level"] == "system" && Authentication.SystemAdminLoggedIn;
            this.editGuid = this.Request.QueryString["edit"];
            this.editMode = !string.IsNullOrEmpty(this.editGuid);
            if (this.editMode)
            {
                // Loads the hook, then its event by looking up the hook's EventGuid in
                // EventRoot.GetEventList().
                this.editHook = this.GetEventHookByGuid(this.editGuid);
                this.editEvent = this.GetEventByEventNum(this.editHook.EventGuid);
            }
            var bycat = this.Request.QueryString["bycat"];
            var bygrp = this.Request.QueryString["bygroup"];
            // E.g. level=site with bycat=X gives "?level=site&bycat=X"; bygroup is appended before
            // bycat when both are present.
            if (this.systemLevel)
                this.queryStringText = "?level=system";
            else if (this.siteLevel)
                this.queryStringText = "?level=site";
            else
                this.queryStringText = "?level=user";
            if (!string.IsNullOrEmpty(bygrp))
            {
                this.queryStringText += "&bygroup=" + bygrp;
            }
            if (!string.IsNullOrEmpty(bycat))
            {
                this.queryStringText += "&bycat=" + bycat;
            }
        }

        /// <summary>
        /// Lists only events whose requirements the current level meets, sorted by localized name
        /// through the SortedList; events with the same localized name keep only the last one. Each
        /// item's value is the event Guid.
        /// </summary>
        private void PopulateEventsFromCategory()
        {
            string selectedCategory = this.ddlEventCategory.SelectedValue;
            List<Event> evList = this.GetEventsByCategory(selectedCategory);
            this.ddlEventType.Items.Clear();
            SortedList<string, Event> dict = new SortedList<string, Event>();
            foreach (Event e in evList)
            {
                if (this.HasRequirements(e.Requirements))
                    dict[this.GlobalString(e.NameResourceId)] = e;
            }
            foreach (string name in dict.Keys)
            {
                this.ddlEventType.Items.Add(new ListItem(name, dict[name].Guid));
            }
        }

        /// <summary>
        /// Order matters: the category is selected before the type list is filled, and the type
        /// before SetupEvent, which reads ddlEventType.SelectedValue.
        /// </summary>
        private void SetupEdit()
        {
            this.ddlEventGroup.DropDownList.SelectValue(this.editHook.EventGroup);
            this.ddlEventCategory.DropDownList.SelectValue(this.editEvent.CategoryResourceId);
            this.PopulateEventsFromCategory();
            this.ddlEventType.DropDownList.SelectValue(this.editEvent.Guid);
            this.SetupEvent();
            this.txtHookName.Text = this.editHook.Name;
        }

        private void SetupEvent()
        {
            string eventGuid = this.ddlEventType.SelectedValue;

            // With no event selected or an unknown guid, no condition or action rows are built.
            if (string.IsNullOrEmpty(eventGuid)) return;

            Event e = this.GetEventByGuid(eventGuid);
            if (e == null) return;

            this.SetConditions(e);
            this.SetActions(e);
        }

        private void SetupNewAlert()
        {
            // Fills event types for whichever category SetupCommon left selected.
            this.PopulateEventsFromCategory();
            this.SetupEvent();

        }

        private void SetupCommon()
        {
            List<EventGroupEntity> groupList = this.GetEventGroups();
            List<string> catList = this.GetEventCategories();

            this.ddlEventGroup.Items.Clear();
            this.ddlEventCategory.Items.Clear();
            foreach (EventGroupEntity g in groupList)
            {
                string name = g.EventGroupName;
                // Group names starting with "@" are resource keys and are shown localized, while
                // the item value keeps the raw name.
                if (name.StartsWith("@"))
                    name = this.GlobalString(name);
                this.ddlEventGroup.Items.Add(new ListItem(name, g.EventGroupName));
            }
            // With no groups returned, a single default group is offered so a hook always gets a
            // group value.
            if (this.ddlEventGroup.Items.Count == 0)
            {
                this.ddlEventGroup.Items.Add(new ListItem(GlobalStrings.DefaultEventGroup, "@DefaultEventGroup"));
            }
            foreach (string cat in catList)
            {
                this.ddlEventCategory.Items.Add(new ListItem(this.GlobalString(cat), cat));
            }

        }

        private void SetActions(Event e)
        {
            // Actions exist only for a saved hook, so a new alert shows no grid content.
            if (!this.editMode) return;

            DataTable dt = new DataTable();
            dt.Columns.Add("Guid");
            dt.Columns.Add("Type");
            dt.Columns.Add("Text");
            this.HyperGrid1.Columns.Clear();
            this.HyperGrid1.Columns.Add(new EvbeDex.HyperControls.HGCheckBoxColumn("Guid"));
            this.HyperGrid1.Columns.Add(new EvbeDex.HyperControls.HGDataColumn("Type", SSWeb.HelperClasses.GlobalStrings.Type));
            this.HyperGrid1.Columns.Add(new EvbeDex.HyperControls.HGDataColumn("Text", SSWeb.HelperClasses.GlobalStrings.Inputs));
            // Double-clicking a row opens the action page for that action; the URL column is bound
            // to Guid and carries an "actionGuid={0}" placeholder.
            this.HyperGrid1.DoubleClickUrlColumn = (EvbeDex.HyperControls.HGUrlColumn)this.HyperGrid1.AddColumn(new EvbeDex.HyperControls.HGUrlColumn("Guid", "frmAlertAction.aspx" + (this.queryStringText + ("&eventGuid=" + this.editGuid + "&actionGuid={0}"))));

            // The grid's delete key runs the same command as the delete button.
            this.HyperGrid1.DeleteKeyCallback = this.btnDelete.GetJavascriptCommand();
            foreach (EventAction ea in this.editHook.GetActionsClone())
            {
                DataRow row = dt.NewRow();
                row["Guid"] = ea.Guid;
                row["Type"] = this.GlobalString(ea.ResourceID);
                StringBuilder sb = new StringBuilder();
                bool first = true;
                // Builds a summary of the visible inputs as "Description=value" joined by ", "; a
                // profile guid is replaced by its profile name, each value over 15 characters is
                // cut to 15 plus "...", e.g. 20 characters "ABCDEFGHIJKLMNOPQRST" becomes
                // "ABCDEFGHIJKLMNO...", and the whole text is cut at 80.
                foreach (ActionInput ai in ea.Inputs)
                {
                    if (!ai.Hidden)
                    {
                        string text = ai.Value;

                        if (ai.Key == "alertprofileguid")
                        {
                            text = EventProfileHandler.Get(Global.CurrentUser, EventAccessHelper.AccessLevel, ai.Value).ProfileName;
                        }
                        if (text.Length > 15)
                        {
                            text = text.Substring(0, 15) + "...";
                        }
                        sb.Append((first ? "" : ", ") + this.GlobalString(ai.DescriptionResourceId) + "=" + text);
                        first = false;
                    }
                }
                row["Text"] = (sb.Length > 80 ? sb.ToString(0, 80) + "..." : sb.ToString());
                dt.Rows.Add(row);
            }
            this.HyperGrid1.DataSource = dt;
            this.HyperGrid1.DataBind();


        }

        /// <summary>
        /// A posted checkbox value decides first; with none posted, the condition counts as checked
        /// when the hook already holds a condition with that key.
        /// </summary>
        private bool IsConditionChecked(EventCondition c, EventHook hook)
        {
            if (Request.Form[this.prefix + "enabled_" + c.Key] != null)
            {
                return Request.Form[this.prefix + "enabled_" + c.Key] == "on";
            }
            else if (hook != null && hook.ConditionsByKey.ContainsKey(c.Key))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Builds a read-only label and value row, used for conditions the user cannot edit.
        /// </summary>
        private TableRow CreateTextRow(string labelText, string valueText)
        {
            TableRow row = new TableRow();
            TableCell cell1 = new TableCell
            {
                CssClass = "SettingsLabel",
                Text = labelText
            };
            row.Cells.Add(cell1);

            TableCell cell2 = new TableCell
            {
                CssClass = "SettingsSetting",
                Text = valueText
            };
            row.Cells.Add(cell2);
            return row;
        }

        private CheckBox BuildCheckBox(string ID, string Text, Boolean chked)
        {
            return new CheckBox()
            {
                Text = Text,
                Checked = chked,
                ID = ID
            };
        }

        /// <summary>
        /// Options come from the condition's GetConditions(), localized under "~EventCondition_";
        /// the selection is the posted value, else the saved hook's condition type, else the list
        /// default.
        /// </summary>
        private DropDownList BuildConditionsDropDown(EventCondition c)
        {
            DropDownList ret = new DropDownList();
            foreach (string s in c.GetConditions())
            {
                ret.Items.Add(new ListItem(this.GlobalString("~EventCondition_" + s), s));
            }
            if (this.Request.Form[this.prefix + "conditiontype_" + c.Key] != null)
            {
                ret.SelectValue(this.Request.Form[this.prefix + "conditiontype_" + c.Key]);
            }
            else if (this.editHook != null && this.editHook.ConditionsByKey.ContainsKey(c.Key))
            {
                ret.SelectValue(this.editHook.ConditionsByKey[c.Key].GetCondition());
            }
            ret.ID = "conditiontype_" + c.Key;
            // The dropdown is named by client id with prefixClient, while "condition2Parent_" is
            // the raw id of a literal span, which gets no prefix.
            ret.Attributes["onchange"] = "CheckCondition('" + this.prefixClient + "conditiontype_" + c.Key + "', 'condition2Parent_" + c.Key + "');";
            this.scriptsToRun += "CheckCondition('" + this.prefixClient + "conditiontype_" + c.Key + "', 'condition2Parent_" + c.Key + "');\r\n";
            return ret;
        }

        /// <summary>
        /// Text priority: posted value unless the event type changed; on the first request the
        /// saved value; after a type change the prefill; otherwise empty. E.g. on the first load of
        /// an edit, nothing is posted, so the saved value wins over the prefill.
        /// </summary>
        private TextBox BuildTextBox(string ID, string prefillkey, string existing, ConditionInputType type, Event e)
        {
            TextBox ret = new TextBox();
            ret.ID = ID;

            string postbackValue = this.Request.Form[this.prefix + ID];

            if (!this.eventTypeChanged && !string.IsNullOrEmpty(postbackValue))
                ret.Text = postbackValue;
            else if (!this.IsPostBack && !string.IsNullOrEmpty(existing))
                ret.Text = existing;
            else if (this.eventTypeChanged && !string.IsNullOrEmpty(prefillkey))
                ret.Text = EventHelper.GetPrefillValue(prefillkey, e, false, this.systemLevel) as String;
            else ret.Text = "";

            // DynamicEntry gets a wide single line; DynamicMatchList gets a four-row multiline
            // box.
            if (type == ConditionInputType.DynamicEntry)
            {
                ret.Columns = 80;
            }
            if (type == ConditionInputType.DynamicMatchList)
            {
                ret.TextMode = TextBoxMode.MultiLine;
                ret.Columns = 80;
                ret.Rows = 4;
            }
            return ret;
        }

        private DropDownList BuildDropDownList(string ID, string prefillKey, string existing, Event e)
        {
            DropDownList ret = new DropDownList();
            // Items are added only after a type change and only when the prefill is a string
            // dictionary, whose keys are shown and values stored.
            if (this.eventTypeChanged && !string.IsNullOrEmpty(prefillKey))
            {
                Dictionary<string, string> dict = EventHelper.GetPrefillValue(prefillKey, e, false, this.systemLevel) as Dictionary<string, string>;
                if (dict != null)
                {
                    foreach (string k in dict.Keys)
                    {
                        ret.Items.Add(new ListItem(k, dict[k]));
                    }
                }
            }
            // Selection follows the same priority as BuildTextBox without the prefill step; any
            // exception while selecting is swallowed and the default selection stays.
            try
            {
                if (!this.eventTypeChanged && !string.IsNullOrEmpty(this.Request.Form[this.prefix + ID]))
                {
                    ret.SelectValue(this.Request.Form[this.prefix + ID]);
                }
                else if (!this.IsPostBack && !string.IsNullOrEmpty(existing))
                {
                    ret.SelectValue(existing);
                }
            }
            catch
            {
                //ignore as its not important.
            }
            ret.ID = ID;
            return ret;
        }

        /// <summary>
        /// Returns the saved condition's first value as text, or "" when there is no hook, no such
        /// key, or reading fails.
        /// </summary>
        private string GetExistingTextValue(EventHook hook, string key)
        {
            try
            {
                if (hook != null && hook.ConditionsByKey.ContainsKey(key))
                {
                    return hook.ConditionsByKey[key].GetValue1().ToString();
                }
            }
            catch
            {
                // dont particularly care.
            }
            return "";
        }

        /// <summary>
        /// Same as GetExistingTextValue but for the condition's second value.
        /// </summary>
        private string GetExistingTextValue2(EventHook hook, string key)
        {
            try
            {
                if (hook != null && hook.ConditionsByKey.ContainsKey(key))
                {
                    return hook.ConditionsByKey[key].GetValue2().ToString();
                }
            }
            catch
            {
                //dont particularly care
            }
            return "";
        }

        /// <summary>
        /// Every input type except InputList gets text boxes. The second input sits in a span
        /// hidden by default, whose id is the one the condition-type dropdown passes to
        /// CheckCondition. The IDs "condition_" and "condition2_" plus the key are the names Save
        /// reads back under prefix.
        /// </summary>
        private void BuildConditionControls(Control parent, EventCondition c, Event e)
        {
            string curval = GetExistingTextValue(this.editHook, c.Key);
            string curval2 = GetExistingTextValue2(this.editHook, c.Key);
            switch (c.InputType)
            {
                case ConditionInputType.DynamicEntry:
                case ConditionInputType.MultipleEntry:
                case ConditionInputType.DynamicMatchList:
                case ConditionInputType.StaticEntry:
                default:
                    parent.Controls.Add(BuildTextBox("condition_" + c.Key, c.PrefillKey, curval, c.InputType, e));
                    parent.Controls.Add(new LiteralControl("<span style=\"display: none;\" id=\"condition2Parent_" + c.Key + "\"> " + SSWeb.HelperClasses.GlobalStrings.and + " "));
                    parent.Controls.Add(BuildTextBox("condition2_" + c.Key, c.PrefillKey, curval2, c.InputType, e));
                    parent.Controls.Add(new LiteralControl("</span>"));
                    break;
                case ConditionInputType.InputList:
                    parent.Controls.Add(BuildDropDownList("condition_" + c.Key, c.PrefillKey, curval, e));
                    parent.Controls.Add(new LiteralControl(" <span style=\"display: none;\" id=\"condition2Parent_" + c.Key + "\"> " + SSWeb.HelperClasses.GlobalStrings.and + " "));
                    parent.Controls.Add(BuildDropDownList("condition2_" + c.Key, c.PrefillKey, curval2, e));
                    parent.Controls.Add(new LiteralControl("</span>"));
                    break;
            }
        }

        /// <summary>
        /// The checkbox ID "enabled_" plus the key is the field Save tests for "on".
        /// </summary>
        private TableRow CreateConditionRow(EventCondition c, Event e)
        {
            bool checkbox = this.IsConditionChecked(c, this.editHook);

            CheckBox cb = BuildCheckBox("enabled_" + c.Key, this.GlobalString(c.DescriptionResourceId), checkbox);
            TableRow row = new TableRow();
            TableCell labelcell = new TableCell()
            {
                CssClass = "SettingsLabel"
            };
            labelcell.Controls.Add(cb);
            row.Cells.Add(labelcell);
            TableCell settingcell = new TableCell()
            {
                CssClass = "SettingsSetting"
            };
            settingcell.Controls.Add(BuildConditionsDropDown(c));
            settingcell.Controls.Add(new LiteralControl("&nbsp;"));
            BuildConditionControls(settingcell, c, e);
            row.Cells.Add(settingcell);
            return row;

        }

        private void SetConditions(Event e)
        {
            // On the first request only, the time-of-day picker and its type list are filled: a
            // saved "eventoccured" condition is shown in site time, otherwise the window defaults
            // to 09:00 to 17:00 today.
            if (!this.IsPostBack)
            {
                conditiontype_timeofday.Items.Clear();
                conditiontype_timeofday.Items.Add(new ListItem(this.GlobalString("~EventCondition_Between"), "Between"));
                conditiontype_timeofday.Items.Add(new ListItem(this.GlobalString("~EventCondition_Outside"), "Outside"));

                if (this.editHook != null && this.editHook.ConditionsByKey.ContainsKey("eventoccured"))
                {
                    EventCondition ec = this.editHook.ConditionsByKey["eventoccured"];
                    enabled_timeofday.Checked = true;
                    // Stored ticks are placed on today's UTC date and then converted to site time;
                    // e.g. 252000000000 ticks is 07:00 UTC, shown as 09:00 at a site two hours
                    // ahead.
                    TimeSpan tspan1 = TimeSpan.FromTicks((long)ec.GetValue1());
                    TimeSpan tspan2 = TimeSpan.FromTicks((long)ec.GetValue2());
                    var dt1 = new DateTime(DateTime.UtcNow.Year, DateTime.UtcNow.Month, DateTime.UtcNow.Day, tspan1.Hours, tspan1.Minutes, tspan1.Seconds);
                    var dt2 = new DateTime(DateTime.UtcNow.Year, DateTime.UtcNow.Month, DateTime.UtcNow.Day, tspan2.Hours, tspan2.Minutes, tspan2.Seconds);
                    condition_timeofday.SelectedDate = SiteHelper.TimeZone.ConvertFromUtc(dt1);
                    condition2_timeofday.SelectedDate = SiteHelper.TimeZone.ConvertFromUtc(dt2);
                }
                else
                {
                    DateTime now = SiteHelper.UtcToLocal(DateTime.UtcNow, Authentication.CurrentUser.SiteID);
                    condition_timeofday.SelectedDate = now.Subtract(now.TimeOfDay).AddHours(9);
                    condition2_timeofday.SelectedDate = now.Subtract(now.TimeOfDay).AddHours(17);
                }
            }
            // Conditions whose requirements the level does not meet are shown as read-only text
            // with their prefill value; Save stores that same prefill for them.
            foreach (EventCondition c in e.Conditions)
            {
                if (!HasRequirements(c.Requirements))
                {
                    this.OptionsTable.Rows.Add(CreateTextRow(this.GlobalString(c.DescriptionResourceId), EventHelper.GetPrefillValue(c.PrefillKey, e, false, this.systemLevel) as String));
                }
            }
            // Only visible conditions that meet the requirements get editable rows; hidden ones
            // get none and are filled by Save.
            foreach (EventCondition c in e.Conditions)
            {
                if (!c.Hidden && HasRequirements(c.Requirements))
                    this.ConditionsTable.Rows.Add(this.CreateConditionRow(c, e));
            }

        }

        private EventHook GetEventHookByGuid(string guid)
        {
            return EventRoot.GetEventHookByGuid(guid);
        }

        private Event GetEventByEventNum(int num)
        {
            // Looks the event up in the full event list using the value given.
            return EventRoot.GetEventList()[num];
        }

        private List<EventGroupEntity> GetEventGroups()
        {
            return EventGroupHandler.GetAll(Global.CurrentUser, EventAccessHelper.AccessLevel);
        }

        private List<string> GetEventCategories()
        {
            // The categories offered depend on the level: system, site, or user.
            if (this.systemLevel)
                return EventRoot.GetSystemEventCategories();
            else if (this.siteLevel)
                return EventRoot.GetSiteEventCategories();
            return EventRoot.GetUserEventCategories();
        }

        private bool HasRequirements(EventRequirements reqs)
        {
            // Global is always allowed, System needs system level and a logged-in system admin,
            // DatabaseSite is allowed at any level except system, and any other value is allowed.
            switch (reqs)
            {
                case EventRequirements.Global:
                    return true;
                case EventRequirements.System:
                    return this.systemLevel && Authentication.SystemAdminLoggedIn;
                case EventRequirements.DatabaseSite:
                    return (!systemLevel);
            }
            return true;
        }

        private List<Event> GetEventsByCategory(string cat)
        {
            return EventRoot.GetEventsByCategory(cat);
        }

        private Event GetEventByGuid(string guid)
        {
            return EventRoot.GetEventByGuid(guid);
        }

        #endregion Event Handlers 
    }
}
