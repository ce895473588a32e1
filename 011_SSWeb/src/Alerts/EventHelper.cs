using System.Collections.Generic;
using System.Text;
using EvbeDex.Common;
using EvbeDex.Events;
using RalveLia.Config;
using RalveLia.Config.Events;
using SSWeb.HelperClasses;

namespace SSWeb.Alerts
{
    /// <summary>
    /// The values an alert action's inputs start with, by their PrefillKey (see EventRegistration)
    /// </summary>
    public static class EventHelper
    {
        /// <summary>
        /// owner: the signed-in user; alertprofiles: profile name to guid of the level's notification
        /// profiles; emailaddress: the server's from address; subjecttext, shorttext, longtext: texts
        /// naming the event and its #argument# variables.
        /// </summary>
        public static object GetPrefillValue(string prefillKey, Event e, bool siteLevel, bool systemLevel)
        {
            string name = e == null ? "" : ResourceManager.GetGlobalResourceString(e.NameResourceId);
            switch ((prefillKey ?? "").ToLowerInvariant())
            {
                case "owner":
                    return Authentication.CurrentUser == null ? "" : Authentication.CurrentUser.UserName;
                case "alertprofiles":
                    var level = systemLevel ? EventEntityBase.AccessLevelType.SystemLevel : siteLevel ? EventEntityBase.AccessLevelType.SiteLevel : EventEntityBase.AccessLevelType.UserLevel;
                    var profiles = new Dictionary<string, string>();
                    foreach (EventProfileEntity p in EventProfileHandler.GetAll(Authentication.CurrentUser, level))
                        profiles[p.IsDefaultProfile ? "@defaultnotifprofile" : p.ProfileName] = p.GUID;
                    return profiles;
                case "emailaddress":
                    return AppConfigFile.Settings.FromEmailAddress;
                case "subjecttext":
                    return name;
                case "shorttext":
                    return name + " #eventoccured#";
                case "longtext":
                    var text = new StringBuilder(name).AppendLine().AppendLine("#eventoccured#");
                    if (e != null)
                        foreach (EventArgument a in e.Arguments)
                            text.AppendLine(ResourceManager.GetGlobalResourceString(a.DescriptionResourceId) + ": #" + a.Key + "#");
                    return text.ToString();
            }
            return null;
        }
    }
}
