/*
 * Exercises the event configuration layer end to end. EventRoot writes hooks to a folder and reads
 * them back on a second Setup. A fired event reaches the alert action of a matching hook and
 * leaves a reminder for one user. Event groups are stored per owner key, reminder deletion spares
 * snoozed entries, and a RemoteStream pulls a file through a RemoteFileSender in parts. Most tests
 * point AppConfigFile.ConfigPath or EventRoot at fresh temporary folders, so they share no files,
 * and the collection keeps the static config path from being changed by two tests at once.
 */
using System;
using System.Collections.Generic;
using System.IO;
using EvbeDex.Events;
using RalveLia.Config;
using RalveLia.Config.Events;
using RalveLia.Config.Events.Base;
using RalveLia.Config.FileManagement;
using RalveLia.Config.Remoting;
using RalveLia.Data.Events;
using Xunit;

namespace SSTests
{
    // Tests that set AppConfigFile.ConfigPath share this collection, so they do not run at once.
    [Collection("AppConfigFile")]
    public class ConfigEventsTests
    {
        /// <summary>
        /// Shorthand for the user access level that most profile, reminder and owner-key calls here
        /// take.
        /// </summary>
        private static readonly EventEntityBase.AccessLevelType UserLevel = EventEntityBase.AccessLevelType.UserLevel;

        /// <summary>
        /// Creates a uniquely named folder under the system temp path. The GUID in "N" format (32
        /// hex digits, no dashes) keeps repeated or parallel runs apart. The folder is not removed
        /// afterwards.
        /// </summary>
        private static string TempDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), "configevents_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>
        /// Builds a hook on FolderPermissionsInvalid whose single action is a clone of the
        /// registered AlertAction, with its profile and subject inputs set. The subject keeps the
        /// #folder# token, which the firing test expects to be filled from the event argument named
        /// folder.
        /// </summary>
        private static EventHook AlertHook(string owner, string profileGuid)
        {
            EventAction action = EventRoot.eventManager.GetAction("AlertAction").Clone();
            action.Inputs.Find(i => i.Key == "alertprofileguid").Value = profileGuid;
            action.Inputs.Find(i => i.Key == "alertsubject").Value = "Folder #folder# is not writable";
            // The event id is the enum value cast to int, the same value FireEvent is later called
            // with.
            var hook = new EventHook { Name = "folders", Owner = owner, EventGuid = (int)RalveLiaEventTypes.FolderPermissionsInvalid };
            hook.SetActions(new List<EventAction> { action });
            return hook;
        }

        [Fact]
        public void EventHooksAreSavedAndLoadedAgain()
        {
            string folder = TempDir();
            // The first Setup on the folder is the one under which the hook is added.
            EventRoot.Setup(folder, null);
            EventHook hook = AlertHook("5", "p1");
            EventRoot.AddEventHook(hook);

            // A second Setup on the same folder must yield the hook from what the first one
            // stored, so the lookup below checks persistence rather than the hook added in memory.
            EventRoot.Setup(folder, null);

            // Assert.Single also fails if the hook came back twice after the reload.
            EventHook loaded = Assert.Single(EventRoot.GetEventHooksByOwner("5"));
            Assert.Equal(hook.Guid, loaded.Guid);
            Assert.Equal("p1", loaded.GetActionsClone()[0].Inputs.Find(i => i.Key == "alertprofileguid").Value);
            // The server events are offered at every level.
            Assert.Contains("~Events_FolderPermissionsInvalid", EventRoot.GetSystemEventCategories());
            Assert.Contains("~Events_FolderPermissionsInvalid", EventRoot.GetUserEventCategories());
        }

        [Fact]
        public void FiredEventReachesTheAlertActionOfItsHook()
        {
            // Both the config path and the event folder are new, so the profile, the hook and the
            // reminder list start empty.
            AppConfigFile.ConfigPath = TempDir();
            EventRoot.Setup(TempDir(), null);
            var user = new ConfigUser { SiteID = 3, UserName = "Carol" };
            var profile = new EventProfileEntity { ProfileName = "popup", DoPopup = true };
            // Saving gives the profile the GUID that the hook's alertprofileguid input points at.
            profile.Save(user, UserLevel);
            // The hook's owner is the user name, not the site.
            EventRoot.AddEventHook(AlertHook("Carol", profile.GUID));

            // Fires for site 3 with folder=/data. The reminder subject below shows the #folder#
            // token replaced by that argument's value.
            EventRoot.FireEvent(3, RalveLiaEventTypes.FolderPermissionsInvalid, "h1",
                new List<EventArgument> { new EventArgumentString("folder", "/data") });

            EventReminderEntity reminder = Assert.Single(EventReminderHandler.GetAll(user, UserLevel));
            Assert.Equal("Folder /data is not writable", reminder.Subject);
            // The same user name under site 4 sees nothing, so reminders are kept per site and
            // user, not per name alone.
            Assert.Empty(EventReminderHandler.GetAll(new ConfigUser { SiteID = 4, UserName = "Carol" }, UserLevel));
        }

        [Fact]
        public void ProfilesAndGroupsAreKeptPerOwnerInTheConfigFolder()
        {
            AppConfigFile.ConfigPath = TempDir();
            var user = new ConfigUser { SiteID = 2, UserName = "dan" };

            // Both access levels ask for a default group, yet only one group turns up under owner
            // key site:2 in the file below.
            EventGroupHandler.CheckForDefault(user, EventEntityBase.AccessLevelType.Site);
            EventGroupHandler.CheckForDefault(user, EventEntityBase.AccessLevelType.SiteLevel);
            new EventGroupEntity { EventGroupName = "Mine" }.Save(user, UserLevel);

            // A store read straight from EventGroups.xml, apart from the handlers, shows what was
            // written to the config folder.
            var fromFile = new EventEntityStore<EventGroupEntity>("EventGroups.xml");
            EventGroupEntity siteGroup = Assert.Single(fromFile.GetAll("site:2"));
            Assert.True(siteGroup.IsDefaultGroup);
            // The group is found at User level by "mine", so the folder-name lookup ignores case.
            // At SiteLevel the same name is absent because the group was saved for the user.
            Assert.Equal("Mine", EventGroupHandler.GetByFolderName(user, EventEntityBase.AccessLevelType.User, "mine").EventGroupName);
            Assert.Null(EventGroupHandler.GetByFolderName(user, EventEntityBase.AccessLevelType.SiteLevel, "Mine"));
            // The system administrator (site 0) owns the system's items.
            Assert.Equal("system", EventEntityBase.GetOwnerKey(new ConfigUser { SiteID = 0, UserName = "admin" }, UserLevel));
        }

        [Fact]
        public void DismissAllKeepsTheRemindersOfTheOtherTab()
        {
            // A unique user name keeps reminders from earlier runs or other tests out of the
            // counts.
            var user = new ConfigUser { SiteID = 7, UserName = "erin" + Guid.NewGuid().ToString("N") };
            new EventReminderEntity { Subject = "now" }.Save(user);
            // Snoozed an hour ahead, this reminder belongs to the other tab. DeleteAll with false
            // leaves it and removes only the one that is due now.
            new EventReminderEntity { Subject = "later", SnoozeTimeUTC = DateTime.UtcNow.AddHours(1) }.Save(user);

            EventReminderHandler.DeleteAll(user, UserLevel, false);

            Assert.Equal("later", Assert.Single(EventReminderHandler.GetAll(user, UserLevel)).Subject);
            // GetCount at the User level agrees with the list and gives 1.
            Assert.Equal(1, EventReminderHandler.GetCount(user, EventEntityBase.AccessLevelType.User));
        }

        [Fact]
        public void RemoteStreamReadsTheWholeFileInChunks()
        {
            // The folder part is dropped: sender.FileName is asserted to be just ex.zip.
            string path = Path.Combine(TempDir(), "ex.zip");
            byte[] data = new byte[10000];
            // Seed 1 makes the bytes repeatable. 10000 is not a multiple of the 4096 passed to
            // RemoteStream (2 × 4096 + 1808), and CopyTo's buffer of 1000 differs again, so reads
            // cross those boundaries.
            new Random(1).NextBytes(data);
            File.WriteAllBytes(path, data);
            var sender = new RemoteFileSender(path);

            var copy = new MemoryStream();
            using (var stream = new RemoteStream(sender, sender.TotalSize, 4096))
                stream.CopyTo(copy, 1000);

            Assert.Equal("ex.zip", sender.FileName);
            Assert.Equal(data, copy.ToArray());
        }
    }
}
