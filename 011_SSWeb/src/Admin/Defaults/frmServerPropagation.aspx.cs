/*
 * Enterprise-only admin page that pushes the default processing settings from the application
 * config file to each server returned by ServerConfigurationRetrievalThread.GetInfo. On the first
 * request LoadSettings labels each checkbox with its setting name and current default value. On
 * save, each server gets a ServiceConfigurationInfo filled with all the defaults, plus a list of
 * field names built from the ticked checkboxes, and both are passed to
 * SetServiceConfigurationInfo. Ticking the server preset also forces most tuning fields into that
 * list. Inactive servers and servers with an empty list are skipped, and the first exception stops
 * the loop for the remaining servers.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.Interfaces;
using RalveLia.Config.Remoting.POCO;
using EvbeDex.Common.IO.Logging;
using EvbeDex.HyperControls;
using SSWeb.HelperClasses;

namespace SSWeb.Admin.Defaults
{
    public class frmServerPropagation : CustomPage
    {
        protected EvbeDex.Web.WebControls.MenuBar menuItems;
        protected EvbeDex.Web.WebControls.MenuItem btnSave;
        protected System.Web.UI.UpdatePanel UpdatePanel2;
        protected SettingsContainer tblProcessingCustom;
        protected CheckBoxSetting chkImportTimeDay;
        protected CheckBoxSetting chkSessionTimeout;
        protected CheckBoxSetting chkMaxSessions;
        protected CheckBoxSetting chkDebugLevel;
        protected CheckBoxSetting chkServerPreset;
        protected SettingsContainer tblProcessing;
        protected CheckBoxSetting chkSiteTuningThreads;
        protected CheckBoxSetting chkReaderThreads;
        protected CheckBoxSetting chkBasePrioritys;
        protected CheckBoxSetting chkIdleTimeLoops;
        protected CheckBoxSetting chkReaderTimeSlice;
        protected CheckBoxSetting chkRowsBeforeSleep;
        protected CheckBoxSetting chkRowSleepTime;
        protected CheckBoxSetting chkCompressionLevel;

        protected override void OnInit(EventArgs e)
        {
            if (!IsEnterprise)
            {
                Response.Redirect("~/Default.aspx");
            }

            Load += Page_Load;
            btnSave.Click += btnSave_Click;

            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Title = Strings.MENU.ServerPropagation;

            if (!IsPostBack)
            {
                LoadSettings();
            }
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            try
            {
                var appSettings = AppConfigFile.Settings;

                // The settings and the checkbox states do not vary per server, so every server
                // receives the same values and the same field list.
                foreach (var si in ServerConfigurationRetrievalThread.GetInfo())
                {
                    ProcessPriorityClass priority;
                    // The parse ignores case, so "belownormal" gives BelowNormal. Any text that no
                    // enum member matches falls back to Normal.
                    if (!Enum.TryParse(appSettings.DefaultBasePriority, true, out priority))
                    {
                        priority = ProcessPriorityClass.Normal;
                    }

                    var server = ConfigServer.GetOne(si.ServerID);

                    // Every field is filled, including fields whose checkbox is unticked. The
                    // updated list sent with this object names the fields meant to change.
                    var scInfo = new ServiceConfigurationInfo
                    {
                        DefaultCustomProfileServerSetting = appSettings.DefaultCustomProfileServerSetting,
                        DefaultProfileServerSetting = appSettings.DefaultProfileServerSetting,
                        DefaultSessionTimeout = appSettings.DefaultSessionTimeout,
                        DefaultMaxSessionsTrackedPerSite = appSettings.DefaultMaxSessionsPerSite,
                        LogReaderThreads = appSettings.DefaultReaderThreads,
                        LogReaderTimeSlice = appSettings.DefaultReaderTimeSlice,
                        Priority = priority,
                        WorkerRowsBeforeSleep = appSettings.DefaultRowsBeforeSleep,
                        WorkerSleepTime = appSettings.DefaultRowSleepTime,
                        SiteTuningThreads = appSettings.DefaultSiteTuningThreads,
                        DebugLevel = appSettings.DefaultDebugLevel,
                        CompressionLevel = appSettings.DefaultCompressLevel,
                        SleepMinutesBetweenImportLoops = appSettings.DefaultIdleLoopsTime,
                        ProcessingTimeMin = DateTime.Parse(appSettings.DefaultImportTimeDayTo),
                        ProcessingTimeMax = DateTime.Parse(appSettings.DefaultImportTimeDayFrom)
                    };

                    // The entries match the property names used in the initializer above.
                    var updated = new List<string>();

                    var presetSelected = false;

                    // The preset adds both profile fields. It also sets presetSelected, which
                    // forces eight later fields in: reader time slice, reader threads, priority,
                    // rows before sleep, row sleep time, site tuning threads, compression level
                    // and idle loop time.
                    if (chkServerPreset.Checked)
                    {
                        updated.Add("DefaultCustomProfileServerSetting");
                        updated.Add("DefaultProfileServerSetting");
                        presetSelected = true;
                    }

                    if (chkSessionTimeout.Checked)
                    {
                        updated.Add("DefaultSessionTimeout");
                    }

                    if (chkMaxSessions.Checked)
                    {
                        updated.Add("DefaultMaxSessionsTrackedPerSite");
                    }

                    if (chkReaderTimeSlice.Checked || presetSelected)
                    {
                        updated.Add("LogReaderTimeSlice");
                    }

                    if (chkReaderThreads.Checked || presetSelected)
                    {
                        updated.Add("LogReaderThreads");
                    }

                    if (chkBasePrioritys.Checked || presetSelected)
                    {
                        updated.Add("Priority");
                    }

                    if (chkRowsBeforeSleep.Checked || presetSelected)
                    {
                        updated.Add("WorkerRowsBeforeSleep");
                    }

                    if (chkRowSleepTime.Checked || presetSelected)
                    {
                        updated.Add("WorkerSleepTime");
                    }

                    if (chkSiteTuningThreads.Checked || presetSelected)
                    {
                        updated.Add("SiteTuningThreads");
                    }

                    // Debug level, session timeout, max sessions and the import time range are not
                    // forced by the preset. They are sent only when their own box is ticked.
                    if (chkDebugLevel.Checked)
                    {
                        updated.Add("DebugLevel");
                    }

                    if (chkCompressionLevel.Checked || presetSelected)
                    {
                        updated.Add("CompressionLevel");
                    }

                    if (chkIdleTimeLoops.Checked || presetSelected)
                    {
                        updated.Add("SleepMinutesBetweenImportLoops");
                    }

                    if (chkImportTimeDay.Checked)
                    {
                        updated.Add("ProcessingTimeMin");
                        updated.Add("ProcessingTimeMax");
                    }

                    // A server that is not active, or a save with nothing ticked, is skipped
                    // without any message.
                    if (!ServiceCheck.IsServerActive(server.IP) || updated.Count <= 0)
                    {
                        continue;
                    }

                    var serverOperations = QueryHelperFunctions.GetServerOperationsObject(server.IP);

                    // The remote call runs inside a RemotingTracker scope, which is disposed even
                    // if the call throws.
                    using (new RemotingTracker())
                    {
                        serverOperations.SetServiceConfigurationInfo(scInfo, updated);
                    }
                }

                // Success is reported only after the loop finishes without an exception.
                ResultSuccess = GlobalStrings.SettingsSaved;
            }
            catch (Exception ex)
            {
                ResultFailure = ex.ToString();
            }
        }

        private void LoadSettings()
        {
            var appSettings = AppConfigFile.Settings;

            // The processing table is shown only when the custom profile setting is true.
            tblProcessing.Visible = appSettings.DefaultCustomProfileServerSetting;

            chkServerPreset.Text = PropagationString(GlobalStrings.ServerProfile, PresetString(appSettings.DefaultProfileServerSetting));

            // "belownormal" must be replaced first. Otherwise the "normal" inside it would be
            // replaced, giving "below" followed by the Normal text. These replacements match case,
            // unlike the parse in the save handler.
            var propString = appSettings.DefaultBasePriority.Replace("belownormal", GlobalStrings.BelowNormal).Replace("normal", GlobalStrings.Normal).Replace("idle", GlobalStrings.Idle);
            chkBasePrioritys.Text = PropagationString(GlobalStrings.ImportPriority, propString);
            chkDebugLevel.Text = PropagationString(GlobalStrings.DebugLevel, DebugString(appSettings.DefaultDebugLevel));
            chkMaxSessions.Text = PropagationString(GlobalStrings.MaxSessionsPerSite, appSettings.DefaultMaxSessionsPerSite);
            chkReaderThreads.Text = PropagationString(GlobalStrings.ImportThreads, appSettings.DefaultReaderThreads);
            chkReaderTimeSlice.Text = PropagationString(GlobalStrings.ImportTimePerSite, appSettings.DefaultReaderTimeSlice, GlobalStrings.Minutes);
            chkRowsBeforeSleep.Text = PropagationString(GlobalStrings.RowsBeforeSleep, appSettings.DefaultRowsBeforeSleep);
            chkRowSleepTime.Text = PropagationString(GlobalStrings.RowSleepTime, appSettings.DefaultRowSleepTime);
            chkSessionTimeout.Text = PropagationString(GlobalStrings.SessionTimeout, appSettings.DefaultSessionTimeout, GlobalStrings.Minutes);
            chkCompressionLevel.Text = PropagationString(GlobalStrings.CompressionLevel, appSettings.DefaultCompressLevel);
            chkIdleTimeLoops.Text = PropagationString(GlobalStrings.IdleTimeBetweenLoops, appSettings.DefaultIdleLoopsTime, GlobalStrings.Minutes);
            // The "To" value fills the first slot of the range format and the "From" value fills
            // the second.
            chkImportTimeDay.Text = PropagationString(GlobalStrings.ImportTimeRange, String.Format(GlobalStrings.DateRangeValue, appSettings.DefaultImportTimeDayTo, appSettings.DefaultImportTimeDayFrom));
            chkSiteTuningThreads.Text = PropagationString(GlobalStrings.SiteTuningThreads, appSettings.DefaultSiteTuningThreads);
        }

        /// <summary>
        /// Example: ("Session timeout", 30, "Minutes") gives "Session timeout:
        /// &lt;b&gt;30&lt;/b&gt; Minutes". When postString is empty, no trailing space is added.
        /// </summary>
        private string PropagationString(string varName, Object varValue, string postString = "")
        {
            return String.Format("{0}: <b>{1}</b>{2}", varName, varValue, postString.HasValue() ? " " + postString : "");
        }

        /// <summary>
        /// Both 0 and any value outside 1 to 3 map to Custom.
        /// </summary>
        private string PresetString(int preset)
        {
            switch (preset)
            {
                case 0:
                    return GlobalStrings.Custom;
                case 1:
                    return GlobalStrings.PresetSettings_Low;
                case 2:
                    return GlobalStrings.PresetSettings_Medium;
                case 3:
                    return GlobalStrings.PresetSettings_High;
                default:
                    return GlobalStrings.Custom;
            }
        }

        /// <summary>
        /// Levels of 1 or less, including 0 and negatives, count as detailed, 2 to 10 as normal,
        /// and anything above 10 as exceptions only. For example, 5 gives Normal and 11 gives
        /// Exceptions.
        /// </summary>
        private string DebugString(int debugLevel)
        {
            if (debugLevel <= 1)
            {
                return GlobalStrings.DebugLevel_Detailed;
            }

            if (debugLevel <= 10)
            {
                return GlobalStrings.DebugLevel_Normal;
            }

            return GlobalStrings.DebugLevel_Exceptions;
        }
    }
}
