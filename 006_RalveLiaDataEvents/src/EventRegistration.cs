/*
 * Defines this module's event catalogue: an alert action whose inputs describe how an alert is
 * filled in, and two server events that each offer that action. Both methods work on the same
 * event manager. Actions must be registered before events, because each event looks up its
 * standard actions by name while it is built.
 */
using System.Collections.Generic;

namespace RalveLia.Data.Events
{
	public class EventRegistration
	{
		public static void RegisterEvents(EvbeDex.Events.EventManager eventManager)
		{
			EvbeDex.Events.Event eventData = new EvbeDex.Events.Event("LicenseDeactivated", "@LicenseDeactivated", "~Events_LicenseDeactivated", "", EvbeDex.Events.EventRequirements.Server);
			// The alert action is attached before the event is registered, so the manager receives
			// the event with its full list of possible actions.
			AddStandardActions(eventData.PossibleActions, eventManager);
			// 600000 and 600001 are the numeric event ids that EventRoot.FireEvent passes as the
			// cast event type, so they must stay in step with RalveLiaEventTypes.
			eventManager.RegisterEvent(600000, eventData);

			eventData = new EvbeDex.Events.Event("FolderPermissionsInvalid", "@FolderPermissionsInvalid", "~Events_FolderPermissionsInvalid", "", EvbeDex.Events.EventRequirements.Server);
			AddStandardActions(eventData.PossibleActions, eventManager);
			eventManager.RegisterEvent(600001, eventData);
		}

		public static void RegisterActions(EvbeDex.Events.EventManager eventManager)
		{
			EvbeDex.Events.EventAction eventAction = null;

			// alert
			eventAction = new EvbeDex.Events.EventAction("AlertAction", "@EventAction_Alert");
			// Each input is added and then configured through LastInput, so every setter below
			// applies to the input added just before it; moving a setter above its Add would
			// change the previous input instead.
			eventAction.Inputs.Add(new EvbeDex.Events.ActionInput("@EventInput_Owner", "alertowner", ""));
			eventAction.LastInput.Hidden = true;
			eventAction.LastInput.PrefillKey = "owner";
			eventAction.Inputs.Add(new EvbeDex.Events.ActionInput("@EventInput_AlertProfile", "alertprofileguid", ""));
			eventAction.LastInput.InputType = EvbeDex.Events.ConditionInputType.SELECTPREFILL;
			eventAction.LastInput.PrefillKey = "alertprofiles";
			eventAction.Inputs.Add(new EvbeDex.Events.ActionInput("@EventInput_EmailFrom", "alertfrom", ""));
			eventAction.LastInput.PrefillKey = "emailaddress";
			eventAction.LastInput.InputType = EvbeDex.Events.ConditionInputType.TEXT;
			eventAction.Inputs.Add(new EvbeDex.Events.ActionInput("@EventInput_EmailSubject", "alertsubject", ""));
			eventAction.LastInput.InputType = EvbeDex.Events.ConditionInputType.TEXT;
			eventAction.LastInput.PrefillKey = "subjecttext";
			eventAction.Inputs.Add(new EvbeDex.Events.ActionInput("@EventInput_EmailShort", "alertshortbody", ""));
			eventAction.LastInput.InputType = EvbeDex.Events.ConditionInputType.ASCIIPREFILL;
			eventAction.LastInput.PrefillKey = "shorttext";
			eventAction.Inputs.Add(new EvbeDex.Events.ActionInput("@EventInput_EmailBody", "alertbody", ""));
			eventAction.LastInput.PrefillKey = "longtext";
			eventAction.LastInput.InputType = EvbeDex.Events.ConditionInputType.ASCIIPREFILL;
			eventManager.RegisterAction(eventAction, EventActions.AlertAction);
		}

		private static void AddStandardActions(List<EvbeDex.Events.EventAction> actions, EvbeDex.Events.EventManager eventManager)
		{
			// This looks up the name given to the action in RegisterActions, so both strings must
			// change together, and RegisterActions must already have run.
			actions.Add(eventManager.GetAction("AlertAction"));
		}
	}
}
