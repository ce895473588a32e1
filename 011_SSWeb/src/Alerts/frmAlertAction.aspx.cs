/*
 * Lets a user add an alert action to an event hook, or replace an existing one, choosing the
 * action type, its inputs and how often it may fire. Each request, Page_Load first calls
 * SetFlagsFromQuery, which resolves the hook, its event and any action being edited from the query
 * string. On first load the action and frequency lists are filled and the input table is built;
 * changing the action rebuilds the table. Saving reads the inputs straight from the posted form,
 * re-registers the hook with the new action list and returns to frmAlert.aspx with the same query
 * context.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using EvbeDex.Events;
using RalveLia.Data.Events;
using SSWeb.HelperClasses;
using EvbeDex.HyperControls;
using EvbeDex.Web;
using EvbeDex.Web.Controls;


namespace SSWeb.Alerts
{
	public partial class frmAlertAction : CustomPage
	{
		/// <summary>
		/// The action being edited, found by its actionGuid; it stays null when adding, and
		/// editMode is then false.
		/// </summary>
		private EventAction editAction;
		private Event editEvent;
		private EventHook editHook;
		private bool editMode;
		/// <summary>
		/// Set on first load and when the action changes, so input builders use prefill values
		/// instead of values posted back from the form.
		/// </summary>
		private bool eventTypeChanged;
		private bool siteLevel;
		private bool systemLevel;
		/// <summary>
		/// The naming-container part of ddAction's UniqueID, used to find dynamically built inputs
		/// in Request.Form.
		/// </summary>
		private string prefix = "";
		private string queryStringText = "";
		
		/// <summary>
		/// Handlers are wired here, before postback events are raised; users who fail the access
		/// check are redirected before Page_Load runs.
		/// </summary>
		protected override void OnInit(EventArgs e)
		{
			base.OnInit(e);
			ddAction.SelectedIndexChanged += new EventHandler(ddAction_SelectedIndexChanged);
			btnSave.Click += new EventHandler(btnSave_Click);			
			if (!EventAccessHelper.VerifyAccess())
				Response.Redirect(EvbeDex.Web.WebPath.VirtualAppPath + "Default.aspx");
		}

		private void btnSave_Click(object sender,EventArgs e)
		{
			//Actions aren't editable, we just take off the old one and add a new one, so remove the old event hook.
			EventRoot.RemoveEventHook(editHook.Guid);
			// Edits a cloned list, and the hook is given the result through SetActions, so the
			// update happens in one step.
			List<EventAction> actionList = editHook.GetActionsClone();
			if (editMode)
				actionList.Remove(editAction);

			// Only the first possible action whose key matches the selection is added; if none
			// matches, the hook is re-added with the old action already removed.
			foreach (EventAction ea in editEvent.PossibleActions)
			{
				if (ea.Key == ddAction.SelectedValue)
				{
					EventAction newAction = new EventAction(ea.Key, ea.ResourceID);
					
					//constrain all our actions
					newAction.Constrained = true;
					newAction.ConstraintKey = ea.ConstraintKey;
					try
					{
						// The dropdown values are minutes, so "120" gives TimeSpan(0,120,0), which
						// is two hours; an unparsable value falls back to five minutes.
						newAction.ConstraintFrequency = new TimeSpan(0,int.Parse(ddlFrequency.SelectedValue),0);
					}
					catch
					{
						newAction.ConstraintFrequency = new TimeSpan(0, 5, 0);
					}

					//build our inputs
					foreach (ActionInput ai in ea.Inputs)
					{
						//if the value is hidden, we don't actually have a control, so add it
						//instead with a hard coded value.
						if (ai.Hidden)
							newAction.Inputs.Add(new ActionInput(ai.DescriptionResourceId,ai.Key, EventHelper.GetPrefillValue(ai.PrefillKey, editEvent, siteLevel, systemLevel) as string,true));
						else
							newAction.Inputs.Add(new ActionInput(ai.DescriptionResourceId,ai.Key, Request.Form["" + prefix + "input_" + ai.Key]));	
					}
				

					actionList.Add(newAction);
					break;
				}
			}
			editHook.SetActions(actionList);
			EventRoot.AddEventHook(editHook);
			// Response.Redirect ends the request here, so the page is not rendered again after a
			// save.
			Response.Redirect("frmAlert.aspx" + queryStringText);
		}

		/// <summary>
		/// Raised after Page_Load on postback; it appends rows for the newly selected action to
		/// ActionsTable.
		/// </summary>
		private void ddAction_SelectedIndexChanged(object sender,EventArgs e)
		{
			eventTypeChanged = true;

			foreach (EventAction ea in editEvent.PossibleActions)
			{
				if (ea.Key == ddAction.SelectedValue)
					CreateActionsTable(ea);
			}
		}

		protected void Page_Load(object sender, System.EventArgs e)
		{
			SetFlagsFromQuery();
			btnCancel.NavigateURL = "frmAlert.aspx" + queryStringText;
			

			if (!IsPostBack)
			{
				// Maps each localized display text to its action key so the list can be sorted by
				// what the user sees; two actions with the same text share one dictionary entry.
				Dictionary<string, string> dict = new Dictionary<string, string>();
				List<string> lst = new List<string>();
				
				foreach(EventAction ea in editEvent.PossibleActions)
				{
					if (HasRequirements(ea.Requires))
					{
						string st = GlobalString(ea.ResourceID);
						lst.Add(st);
						dict[st] = ea.Key;
					}
				}
				lst.Sort();
				ddAction.Items.Clear();
				foreach (string s in lst)
					ddAction.Items.Add(new ListItem(s, dict[s]));
				
				if (editMode)
					ddAction.SelectValue(editAction.Key);					

				// Marks the first load as a change so the input builders take prefill values and
				// ignore form data.
				eventTypeChanged = true;
				ddlFrequency.Items.Clear();
				// Only intervals at or above the event's MinFrequency are offered; with
				// MinFrequency 10 the list starts at 15 minutes.
				if (editEvent.MinFrequency <= 0)
					ddlFrequency.Items.Add(new ListItem(GlobalStrings.None,"0"));
				if (editEvent.MinFrequency <= 1)
					ddlFrequency.Items.Add(new ListItem(string.Format(GlobalStrings.MinutesFormatString,1),"1"));
				if (editEvent.MinFrequency <= 2)
					ddlFrequency.Items.Add(new ListItem(string.Format(GlobalStrings.MinutesFormatString, 2), "2"));
				if (editEvent.MinFrequency <= 5)
					ddlFrequency.Items.Add(new ListItem(string.Format(GlobalStrings.MinutesFormatString, 5), "5"));
				if (editEvent.MinFrequency <= 15)
					ddlFrequency.Items.Add(new ListItem(string.Format(GlobalStrings.MinutesFormatString, 15), "15"));
				if (editEvent.MinFrequency <= 30)
					ddlFrequency.Items.Add(new ListItem(string.Format(GlobalStrings.MinutesFormatString, 30), "30"));
				if (editEvent.MinFrequency <= 60)
					ddlFrequency.Items.Add(new ListItem(string.Format(GlobalStrings.MinutesFormatString, 60), "60"));
				if (editEvent.MinFrequency <= 120)
					ddlFrequency.Items.Add(new ListItem(string.Format(GlobalStrings.HoursFormatString, 2), "120"));
				if (editEvent.MinFrequency <= 300)
					ddlFrequency.Items.Add(new ListItem(string.Format(GlobalStrings.HoursFormatString, 5), "300"));
				if (editEvent.MinFrequency <= 720)
					ddlFrequency.Items.Add(new ListItem(string.Format(GlobalStrings.HoursFormatString, 12), "720"));
				if (editEvent.MinFrequency <= 1440)
					ddlFrequency.Items.Add(new ListItem(string.Format(GlobalStrings.HoursFormatString, 24), "1440"));

				if (editMode)
				{
					ddlFrequency.SelectValue(((int)editAction.ConstraintFrequency.TotalMinutes).ToString());
				}
				else
				{
					ddlFrequency.SelectValue(editEvent.DefaultFrequency.ToString());				
				}



				// Builds the input rows for the action already selected, which is the edited one
				// or the first in sorted order.
				foreach (EventAction ea in editEvent.PossibleActions.Where(a => a.Key == ddAction.SelectedValue))
				{		
					CreateActionsTable(ea);
				}
			}


		}


		/// <summary>
		/// Searches every action on the hook, not just the edited one, and returns the first input
		/// value whose key matches; a null hook or no match gives "".
		/// </summary>
		private string GetExistingTextValue(EventHook hook, string key)
		{
			if (hook != null)
			{	
				foreach (EventAction ea in hook.GetActionsClone())
				{
					foreach (ActionInput i in ea.Inputs)
					{
						if (i.Key.EqualsInvariant(key))
						{
							return i.Value;
						}
					}
				}
			}
			return "";
		}

		/// <summary>
		/// Text priority: a posted-back value when the action did not change, then the stored value
		/// on first load, then a prefill value after a change, and otherwise empty.
		/// </summary>
		private TextBox BuildTextBox(string ID, string prefillkey, string existing,ConditionInputType type, Event e)
		{
			TextBox tb = new TextBox() { ID = ID };

			//if the form passed back a value to us (i.e. invalid value), then use
			//it in the text box
			string passBackValue = Request.Form["" + prefix + ID];			
			
			if (!eventTypeChanged && !string.IsNullOrEmpty(passBackValue))
			{
                tb.Text = passBackValue;
			}
			else if (!IsPostBack && !string.IsNullOrEmpty(existing)) //else, if we are filling from an existing alert, then set it
			{
                tb.Text = existing;
			}
			else if (eventTypeChanged && !string.IsNullOrEmpty(prefillkey)) //otherwise, it is empty, unless we can prefill it
			{
                tb.Text = EventHelper.GetPrefillValue(prefillkey, e, siteLevel, systemLevel) as string;
			}
			else
			{
				tb.Text = "";
			}


			
			//set size and type
			if (type == ConditionInputType.String)
				tb.Columns = 80;
			if (type == ConditionInputType.MultilineString)
			{
				tb.TextMode = TextBoxMode.MultiLine;
				tb.Columns = 80;
				tb.Rows = 4;
			}
			return tb;
		}

		/// <summary>
		/// Items are added only when the action changed and a prefill key exists; the prefill must
		/// then be a dictionary of display text to value.
		/// </summary>
		private DropDownList BuildDropDownList(string ID, string prefillKey, string existing, Event e)
		{
			DropDownList ddl = new DropDownList();
			
			if (eventTypeChanged && !string.IsNullOrEmpty(prefillKey))
			{
				Dictionary<string, string> dict = EventHelper.GetPrefillValue(prefillKey, e, siteLevel, systemLevel) as Dictionary<string, string>;
				string s;
				foreach (string key in dict.Keys)
				{
					s = key;
					// This entry is a resource key, so it is shown localized while its value stays
					// unchanged.
					if (s.EqualsInvariant("@defaultnotifprofile"))
						s = GlobalString(s);
					ddl.Items.Add(new ListItem(s, dict[key]));
				}
			}

			//if the form passed back a value to us (i.e. invalid value), then
			//select it in the list
			if (!eventTypeChanged && !string.IsNullOrEmpty(Request.Form["" + prefix + ID]))
			{
                ddl.SelectValue(Request.Form["" + prefix + ID]);
			}
			else
			{
				if (!IsPostBack)
				{
					if (!string.IsNullOrEmpty(existing))
						ddl.SelectValue(existing);
				}
			}
			// The ID is set after the items are filled and selected; Request.Form is read by the
			// ID passed in, not by this property.
			ddl.ID = ID;
			return ddl;
		}

		private void BuildInputControls(Control parent,ActionInput i, Event e)
		{
			Control genControl;
			string sVal = GetExistingTextValue(editHook, i.Key);
			switch (i.InputType)
			{
				case ConditionInputType.TimeSpan:
				// TimeSpan and list-prefill inputs get a dropdown; every other input type gets a
				// text box.
				case ConditionInputType.SELECTPREFILL: // a list prefill (the alert profile input): a dropdown too
					genControl = BuildDropDownList("input_" + i.Key, i.PrefillKey, sVal,e);
					break;
				default:
					genControl = BuildTextBox("input_" + i.Key, i.PrefillKey, sVal, i.InputType,e);
					break;
			}
			parent.Controls.Add(genControl);
		}

		/// <summary>
		/// Filters actions by the page level; any requirement not listed counts as met.
		/// </summary>
		private bool HasRequirements(EventRequirements reqs)
		{
			switch (reqs)
			{
				case EventRequirements.None:
					return true;
				case EventRequirements.SysAdminLogin:
					return (systemLevel && Authentication.SystemAdminLoggedIn);
				case EventRequirements.SysAdminLevelEvent:
					return (!systemLevel);
			}
			return true;
		}

		private void CreateActionsTable(EventAction a)
		{
			TableRow tblRow;
			TableCell tblColLabel,tblColSetting;

			if (!HasRequirements(a.Requires))
				return;


			// The variables panel lists every visible condition and every argument as "description
			// -- #key#", so a key "srv" appears as "#srv#".
			VariablesTable.Visible = a.ShowVariables;
			if (a.ShowVariables)
			{
				StringBuilder sb = new StringBuilder();
				foreach (EventCondition ec in editEvent.Conditions)
				{
					if (ec.ShowInVariablesList)
						sb.AppendFormat("{1} -- #{0}#<br />", ec.Key, GlobalString(ec.DescriptionResourceId));
				}
				foreach (EventArgument e in editEvent.Arguments)
				{
					sb.AppendFormat("{1} -- #{0}#<br />", e.Key, GlobalString(e.DescriptionResourceId));
				}				
				litVariables.Text = sb.ToString();
			}

			foreach (ActionInput ai in a.Inputs)
			{
				// Hidden inputs get no row; btnSave_Click fills them from prefill values instead.
				if (ai.Hidden)
					continue;

				tblRow = new TableRow();
				tblColLabel = new TableCell() { CssClass = "SettingsLabel", Text = GlobalString(ai.DescriptionResourceId) };
				tblColSetting = new TableCell() { CssClass = "SettingsSetting" };
				BuildInputControls(tblColSetting, ai, editEvent);

				tblRow.Cells.Add(tblColLabel);
				tblRow.Cells.Add(tblColSetting);
				ActionsTable.Rows.Add(tblRow);

			}
			// Reselects the frequency after each table build: the stored interval when editing,
			// otherwise the action's own default or the event's default.
			if (editMode)	
				ddlFrequency.SelectValue(((int)editAction.ConstraintFrequency.TotalMinutes).ToString());
			else
			{
				if (a.DefaultFrequencyInMinutes.HasValue)
					ddlFrequency.SelectValue(a.DefaultFrequencyInMinutes.ToString());
				else
					ddlFrequency.SelectValue(editEvent.DefaultFrequency.ToString());		
			}
		}

		private EventHook GetEventHookByGuid(string guid)
		{
			return EventRoot.GetEventHookByGuid(guid);
		}

		private Event GetEventByEventNum(int num)
		{
			// Indexes the event list by the hook's EventGuid value.
			return EventRoot.GetEventList()[num];
		}

		private void SetFlagsFromQuery()
		{
			// With a UniqueID such as "ctl00$Main$ddAction" and ID "ddAction", the prefix is
			// "ctl00$Main$".
			prefix = ddAction.UniqueID.Substring(0, ddAction.UniqueID.IndexOf(ddAction.ID));
			ddAction.ClientID.Substring(0, ddAction.ClientID.IndexOf(ddAction.ID));

			// A level only applies if the user also passes its access check; otherwise both flags
			// are false and the page works at user level.
			siteLevel = (Request.QueryString["level"] == "site" && EventAccessHelper.IsSiteAccessible);
			systemLevel = (Request.QueryString["level"] == "system" && Authentication.SystemAdminLoggedIn);
				
			string guid = Request.QueryString["eventGuid"];
			if (guid == null)
				Response.Redirect("frmAlerts.aspx");
			
			editHook = GetEventHookByGuid(guid);
			editEvent = GetEventByEventNum(editHook.EventGuid);

			guid = Request.QueryString["actionGuid"];

			if (guid != null)
			{
				// Takes the last action whose Guid matches; if none does, the user is sent back to
				// the alerts list.
				foreach (EventAction ea in editHook.GetActionsClone())
				{
					if (ea.Guid == guid)
					{
						editAction = ea;
					}
				}
				if (editAction == null)
					Response.Redirect("frmAlerts.aspx");

				editMode = true;
			}

			string byCat = Request.QueryString["bycat"];
			string byGroup = Request.QueryString["bygroup"];

			// For example, level=site, eventGuid=abc and bycat=x give
			// "?level=site&edit=abc&fromAction=true&bycat=x".
			if (systemLevel)
				queryStringText = "?level=system";
			else if (siteLevel)
				queryStringText = "?level=site";
			else
				queryStringText = "?level=user";
			queryStringText += "&edit=" + Request.QueryString["eventGuid"];
			queryStringText += "&fromAction=true";
			if (!string.IsNullOrEmpty(byGroup))
				queryStringText += "&bygroup=" + byGroup;			
			if (!string.IsNullOrEmpty(byCat))
				queryStringText += "&bycat=" + byCat;

		}

	}
}
