/*
 * Edits the import service settings: a profile preset, thread counts, process priority,
 * compression level, debug level, session limits and a daily processing time window. The values
 * come from two places and go back to the same place. LoadDefaults and SaveDefaults work with the
 * application config file. LoadServer and SaveServer work with a remote server's service
 * configuration. The dropdowns are filled in OnInit, so Custom must already be set at that point
 * if the custom preset item is to appear. Picking a preset posts back, and SetPreset then
 * overwrites the tuning fields. Validation is a separate call; none of the load or save methods
 * runs it.
 */
using System;
using System.Diagnostics;
using System.Web.UI;
using System.Web.UI.WebControls;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.ConfigFiles.ConfigParts;
using RalveLia.Config.Remoting.POCO;
using EvbeDex.Common.IO.Logging;
using EvbeDex.HyperControls;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;

namespace SSWeb.UserControls
{
    /// <summary>
    /// Import Server Fields User Control
    /// </summary>
    public class ImportingServerFields : UserControl
    {
        /// <summary>
        /// Backing value for SetupWizard. It holds only the flag; the visibility changes are made
        /// in the setter.
        /// </summary>
        private bool _setupWizard;

        protected UpdatePanel UpdateServerSettings;
        protected SettingsContainer SettingsHeader;
        protected SettingsHeader Header;
        /// <summary>
        /// Its StartTime and EndTime are nullable. The save and validation code checks both for
        /// null before using them.
        /// </summary>
        protected EvbeDex.Web.WebControls.TimeSetting TimePicker;
        protected NumberSetting txtSessionTimeout;
        protected NumberSetting txtMaxSessions;
        protected DropDownSetting lstDebugLevel;
        /// <summary>
        /// Preset selector. Item values 1, 2 and 3 pick the built-in presets, and 0 is the optional
        /// custom item that FillLists adds.
        /// </summary>
        protected DropDownSetting lstProfileSettings;
        protected SettingsContainer CustomSettings;
        protected NumberSetting txtSiteTuningThreads;
        protected NumberSetting txtReaderThreads;
        protected DropDownSetting lstBasePriority;
        protected NumberSetting txtIdleTimeBetweenLoops;
        protected NumberSetting txtReaderTimeSlice;
        protected NumberSetting txtRowsBeforeSleep;
        /// <summary>
        /// Holds items with integer values 0 through 9, built in FillLists.
        /// </summary>
        protected DropDownSetting lstCompressionLevel;

        /// <summary>
        /// Gets or sets a value indicating whether the label column uses the short width
        /// </summary>
        public bool ShortLabelColumn
        {
            // Reads only SettingsHeader. The setter keeps both containers in step, so the two
            // normally agree.
            get { return SettingsHeader.ShortLabelColumn; }
            set
            {
                SettingsHeader.ShortLabelColumn = value;
                CustomSettings.ShortLabelColumn = value;
            }
        }

        public bool HeaderVisible { get { return Header.Visible; } set { Header.Visible = value; } }

        /// <summary>
        /// True hides the custom settings, time picker, session timeout, max sessions and debug
        /// level fields. SetPreset, LoadDefaults and LoadServer later reassign
        /// CustomSettings.Visible from the selected preset, which can show that container again.
        /// </summary>
        public bool SetupWizard {
            get { return _setupWizard; }
            set
            {
                _setupWizard = value;
                CustomSettings.Visible = !_setupWizard;
                TimePicker.Visible = !_setupWizard;
                txtSessionTimeout.Visible = !_setupWizard;
                txtMaxSessions.Visible = !_setupWizard;
                lstDebugLevel.Visible = !_setupWizard;
            }
        }

        /// <summary>
        /// Read by FillLists during OnInit to decide whether the custom (0) preset item is added.
        /// Setting it after init does not change the list until the next request's init.
        /// LoadDefaults and LoadServer overwrite it, and SaveServer sends it to the service.
        /// </summary>
        public bool Custom { get; set; }
 
        protected override void OnInit(EventArgs e)
        {
            // AutoPostBack makes a preset change post back at once, so SetPreset runs on the
            // server and fills in the tuning fields.
            lstProfileSettings.AutoPostBack = true;
            lstProfileSettings.SelectedIndexChanged += SetPreset;

            // Lists are built before base.OnInit so the items exist before view state and posted
            // selections are applied to them.
            FillLists();
            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// The sender and event arguments are ignored, which lets LoadWizardDefaults call this with
        /// nulls. Any value other than 1, 2 or 3, including the custom 0 or no selection, leaves
        /// every field as it is.
        /// </summary>
        private void SetPreset(object sender, EventArgs e)
        {
            switch (lstProfileSettings.SelectedValueInt)
            {
                // Preset 1 leaves max sessions untouched. Presets 2 and 3 set it to 100000.
                case 1:
                    txtSiteTuningThreads.IntegerValue = 5;
                    txtReaderThreads.IntegerValue = 1;
                    lstBasePriority.DropDownList.SelectValue("belownormal");
                    txtIdleTimeBetweenLoops.IntegerValue = 15;
                    txtReaderTimeSlice.IntegerValue = 15;
                    txtRowsBeforeSleep.IntegerValue = 500;
                    lstCompressionLevel.DropDownList.SelectValue("3");
                    break;
                case 2:
                    txtMaxSessions.IntegerValue = 100000;
                    txtSiteTuningThreads.IntegerValue = 5;
                    txtReaderThreads.IntegerValue = 1;
                    lstBasePriority.DropDownList.SelectValue("belownormal");
                    txtIdleTimeBetweenLoops.IntegerValue = 15;
                    txtReaderTimeSlice.IntegerValue = 15;
                    txtRowsBeforeSleep.IntegerValue = 100;
                    lstCompressionLevel.DropDownList.SelectValue("3");
                    break;
                case 3:
                    txtMaxSessions.IntegerValue = 100000;
                    txtSiteTuningThreads.IntegerValue = 10;
                    txtReaderThreads.IntegerValue = 1;
                    lstBasePriority.DropDownList.SelectValue("belownormal");
                    txtIdleTimeBetweenLoops.IntegerValue = 15;
                    txtReaderTimeSlice.IntegerValue = 60;
                    txtRowsBeforeSleep.IntegerValue = 1000;
                    lstCompressionLevel.DropDownList.SelectValue("3");
                    break;
            }

            // The custom tuning container is shown only for the custom preset. For example,
            // choosing preset 3 hides it and choosing 0 shows it.
            CustomSettings.Visible = lstProfileSettings.SelectedValueInt == 0;
        }

        /// <summary>
        /// Fills the list of compression and base priority boxes
        /// </summary>
        private void FillLists()
        {
            // Each list is cleared before filling, so repeated calls do not duplicate items.
            lstDebugLevel.Items.Clear();
            // Debug items carry 99, 10 and 1 as values; SetDebug and SaveDefaults work in these
            // values.
            lstDebugLevel.Items.Add(GlobalStrings.DebugLevel_Exceptions, 99);
            lstDebugLevel.Items.Add(GlobalStrings.DebugLevel_Normal, 10);
            lstDebugLevel.Items.Add(GlobalStrings.DebugLevel_Detailed, 1);

            lstProfileSettings.Items.Clear();
            lstProfileSettings.Items.Add(GlobalStrings.PresetSettings_Low, 1);
            lstProfileSettings.Items.Add(GlobalStrings.PresetSettings_Medium, 2);
            lstProfileSettings.Items.Add(GlobalStrings.PresetSettings_High, 3);
            if (Custom)
            {
                lstProfileSettings.Items.Add(GlobalStrings.Custom, 0);
            }

            lstBasePriority.Items.Clear();
            lstBasePriority.Items.Add(GlobalStrings.Idle, "idle");
            lstBasePriority.Items.Add(GlobalStrings.BelowNormal, "belownormal");
            lstBasePriority.Items.Add(GlobalStrings.Normal, "normal");

            lstCompressionLevel.Items.Clear();
            // Builds ten items. Only the ends get a text label, so i = 0 shows "0 - " plus the
            // no-compression text, i = 9 shows the max-compression text, and i = 4 shows just "4".
            // Each item's value is its number.
            for (var i = 0; i <= 9; i++)
            {
                switch (i)
                {
                    case 0:
                        lstCompressionLevel.Items.Add(string.Format("{0} - {1}", i, GlobalStrings.NoCompression), i);
                        break;
                    case 9:
                        lstCompressionLevel.Items.Add(string.Format("{0} - {1}", i, GlobalStrings.MaxCompression), i);
                        break;
                    default:
                        lstCompressionLevel.Items.Add(i.ToString(), i);
                        break;
                }
            }
        }

        /// <summary>
        /// Loads the defaults for the setup wizard
        /// </summary>
        public void LoadWizardDefaults()
        {
            // LoadDefaults reassigns Custom from the config file right after this line. The preset
            // is then forced to 2 (medium), and SetPreset applies that preset's tuning values on
            // top of the stored defaults.
            Custom = false;
            LoadDefaults();
            lstProfileSettings.DropDownList.SelectValue("2");
            SetPreset(null, null);
        }

        /// <summary>
        /// Loads the defaults
        /// </summary>
        public void LoadDefaults()
        {
            // Copies each stored default into its field. This changes only the selection and
            // values, not the list items, so a stored preset of 0 can be selected only if the
            // custom item was added during init.
            ConfigSettings settings = AppConfigFile.Settings;
            Custom = settings.DefaultCustomProfileServerSetting;
            lstProfileSettings.DropDownList.SelectValue(settings.DefaultProfileServerSetting.ToString());
            // Lowercased to match the lowercase item values "idle", "belownormal" and "normal".
            lstBasePriority.DropDownList.SelectValue(settings.DefaultBasePriority.ToLower());
            lstCompressionLevel.DropDownList.SelectValue(settings.DefaultCompressLevel.ToString());
            SetDebug(settings.DefaultDebugLevel);
            txtMaxSessions.IntegerValue = settings.DefaultMaxSessionsPerSite;
            txtReaderThreads.IntegerValue = settings.DefaultReaderThreads;
            txtReaderTimeSlice.IntegerValue = settings.DefaultReaderTimeSlice;
            txtRowsBeforeSleep.IntegerValue = settings.DefaultRowsBeforeSleep;
            txtSessionTimeout.IntegerValue = settings.DefaultSessionTimeout;
            // Set through Text rather than IntegerValue; the number is written in its string form.
            txtIdleTimeBetweenLoops.Text = settings.DefaultIdleLoopsTime.ToString();
            // Stored times are strings, parsed here with Convert.ToDateTime. SaveDefaults writes
            // them back in "h:mm tt" form, for example "2:05 PM".
            TimePicker.StartTime = Convert.ToDateTime(settings.DefaultImportTimeDayTo);
            TimePicker.EndTime = Convert.ToDateTime(settings.DefaultImportTimeDayFrom);
            txtSiteTuningThreads.IntegerValue = settings.DefaultSiteTuningThreads;
            CustomSettings.Visible = lstProfileSettings.SelectedValueInt == 0;
        }

        /// <summary>
        /// Saves the Default Settings
        /// </summary>
        public void SaveDefaults()
        {
            // Reads every field back into the config settings object and assigns it to
            // AppConfigFile.Settings at the end.
            ConfigSettings settings = AppConfigFile.Settings;
            // Anything but the custom preset (0) leaves the stored preset unchanged.
            Custom = lstProfileSettings.SelectedValueInt == 0;
            settings.DefaultCustomProfileServerSetting = Custom;
            // The stored preset is replaced only when a preset is selected.
            if (lstProfileSettings.SelectedValueInt != null)
            {
                settings.DefaultProfileServerSetting = (int)lstProfileSettings.SelectedValueInt;
            }
            settings.DefaultBasePriority = lstBasePriority.SelectedValue;
            // No debug selection is saved as 10, the normal level. Numeric fields left empty are
            // saved as 0 in the lines below.
            settings.DefaultDebugLevel = lstDebugLevel.SelectedValueInt != null ? (int)lstDebugLevel.SelectedValueInt : 10;
            settings.DefaultMaxSessionsPerSite = txtMaxSessions.IntegerValue != null ? (int)txtMaxSessions.IntegerValue : 0;
            settings.DefaultReaderThreads = txtReaderThreads.IntegerValue != null ? (int)txtReaderThreads.IntegerValue : 0;
            settings.DefaultRowsBeforeSleep = txtRowsBeforeSleep.IntegerValue != null ? (int)txtRowsBeforeSleep.IntegerValue : 0;
            settings.DefaultSessionTimeout = txtSessionTimeout.IntegerValue != null ? (int)txtSessionTimeout.IntegerValue : 0;
            settings.DefaultReaderTimeSlice = txtReaderTimeSlice.IntegerValue != null ? (int)txtReaderTimeSlice.IntegerValue : 0;
            // Convert.ToInt32 parses the selected item's value string, for example "3" becomes 3.
            settings.DefaultCompressLevel = Convert.ToInt32(lstCompressionLevel.SelectedValue);
            settings.DefaultIdleLoopsTime = txtIdleTimeBetweenLoops.IntegerValue != null ? (int)txtIdleTimeBetweenLoops.IntegerValue : 0;
            // An empty picker keeps the previously stored time string. A set one is written as
            // hour, minutes and AM/PM, so 14:05 becomes "2:05 PM".
            settings.DefaultImportTimeDayTo = TimePicker.StartTime != null ? ((DateTime)TimePicker.StartTime).ToString("h:mm tt") : settings.DefaultImportTimeDayTo;
            settings.DefaultImportTimeDayFrom = TimePicker.EndTime != null ? ((DateTime)TimePicker.EndTime).ToString("h:mm tt") : settings.DefaultImportTimeDayFrom;
            settings.DefaultSiteTuningThreads = txtSiteTuningThreads.IntegerValue != null ? (int)txtSiteTuningThreads.IntegerValue : 0;

            // Assigning the object back to the Settings property is the step that hands the
            // changes to AppConfigFile.
            AppConfigFile.Settings = settings;
        }

        /// <summary>
        /// Loads a server
        /// </summary>
        /// <param name="isAddMode"></param>
        /// <param name="serverId"></param>
        /// <returns></returns>
        public bool LoadServer(bool isAddMode, int serverId)
        {
            // The lookup is outside the try block. Everything after it, including reading
            // server.IP, is inside the try.
            ConfigServer server = ConfigServer.GetOne(serverId);
            try
            {
                var serviceInterface = QueryHelperFunctions.GetServerOperationsObject(server.IP);
                ServiceConfigurationInfo serviceInfo;
                // The remote call is wrapped in a RemotingTracker scope labelled with this
                // method's name.
                using (new RemotingTracker("LoadServer"))
                {
                    serviceInfo = serviceInterface.GetServiceConfigurationInfo();
                }
                // Custom is reassigned here, but the preset list was already built during init. A
                // custom preset of 0 can be selected only if that item exists.
                Custom = serviceInfo.DefaultCustomProfileServerSetting;
                lstProfileSettings.DropDownList.SelectValue(serviceInfo.DefaultProfileServerSetting.ToString());
                // The priority's enum name is lowercased to match the list values, so BelowNormal
                // becomes "belownormal".
                lstBasePriority.DropDownList.SelectValue(serviceInfo.Priority.ToString().ToLowerInvariant());
                // The numeric fields are filled through their Text property as strings.
                txtSessionTimeout.Text = serviceInfo.DefaultSessionTimeout.ToString();
                txtMaxSessions.Text = serviceInfo.DefaultMaxSessionsTrackedPerSite.ToString();
                txtReaderThreads.Text = serviceInfo.LogReaderThreads.ToString();
                txtReaderTimeSlice.Text = serviceInfo.LogReaderTimeSlice.ToString();
                txtRowsBeforeSleep.Text = serviceInfo.WorkerRowsBeforeSleep.ToString();
                SetDebug(serviceInfo.DebugLevel);
                lstCompressionLevel.DropDownList.SelectValue(serviceInfo.CompressionLevel.ToString());
                txtIdleTimeBetweenLoops.Text = serviceInfo.SleepMinutesBetweenImportLoops.ToString();
                TimePicker.StartTime = serviceInfo.ProcessingTimeMin;
                TimePicker.EndTime = serviceInfo.ProcessingTimeMax;
                txtSiteTuningThreads.IntegerValue = serviceInfo.SiteTuningThreads;
                // Enables the settings header only after every field has loaded.
                SettingsHeader.Enabled = true;
                CustomSettings.Visible = lstProfileSettings.SelectedValueInt == 0;
                return true;
            }
            catch
            {
                // Any exception from the lookup, the remote call or field population disables the
                // header and reports failure; nothing is rethrown.
                SettingsHeader.Enabled = false;
                return false;
            }
        }

        /// <summary>
        /// Saves the Server
        /// </summary>
        /// <param name="server"></param>
        /// <returns></returns>
        public bool SaveServer(ConfigServer server)
        {
            // Returns false without touching the server status when no server is given.
            if (server == null) return false;
            try
            {
                ProcessPriorityClass priority;
                // Case-insensitive parsing maps the lowercase list values to enum members, so
                // "belownormal" becomes BelowNormal. Text that does not parse becomes Normal.
                if(!Enum.TryParse(lstBasePriority.SelectedValue, true, out priority)) priority = ProcessPriorityClass.Normal;
                // The configuration is built and sent only when a preset is selected and both
                // picker times are set. Otherwise nothing is sent, and execution falls through to
                // the status update below.
                if (lstProfileSettings.SelectedValueInt != null)
                {
                    if (TimePicker.StartTime != null)
                    {
                        if (TimePicker.EndTime != null)
                        {
                            var serviceInfo = new ServiceConfigurationInfo
                                {
                                    DefaultCustomProfileServerSetting = Custom,
                                    DefaultProfileServerSetting = (int)lstProfileSettings.SelectedValueInt,
                                    CompressionLevel = lstCompressionLevel.SelectedValueInt,
                                    SleepMinutesBetweenImportLoops =
                                        txtIdleTimeBetweenLoops.IntegerValue ?? 0,
                                    ProcessingTimeMin = (DateTime) TimePicker.StartTime,
                                    ProcessingTimeMax = (DateTime) TimePicker.EndTime,
                                    DefaultSessionTimeout = txtSessionTimeout.IntegerValue ?? 0,
                                    DefaultMaxSessionsTrackedPerSite = txtMaxSessions.IntegerValue ?? 0,
                                    LogReaderThreads = txtReaderThreads.IntegerValue ?? 0,
                                    LogReaderTimeSlice = txtReaderTimeSlice.IntegerValue ?? 0,
                                    Priority = priority,
                                    WorkerRowsBeforeSleep = txtRowsBeforeSleep.IntegerValue ?? 0,
                                    SiteTuningThreads = txtSiteTuningThreads.IntegerValue ?? 0,
                                    DebugLevel = lstDebugLevel.SelectedValueInt
                                };
                            var serviceInterface = QueryHelperFunctions.GetServerOperationsObject(server.IP);
                            using (new RemotingTracker("SaveServer"))
                            {
                                serviceInterface.SetServiceConfigurationInfo(serviceInfo);
                            }
                        }
                    }
                }
                // The server is marked reachable whenever no exception was thrown.
                ServiceCheck.SetServerStatus(server.ID, true);
                return true;
            }
            catch
            {
                // Any exception, including one from the remote call, marks the server as down and
                // returns false.
                ServiceCheck.SetServerStatus(server.ID, false);
                return false;
            }
        }

        /// <summary>
        /// Validation function
        /// </summary>
        /// <param name="message"></param>
        /// <returns> True if the function is valid</returns>
        public bool Validation(out string message)
        {
            // Focus moves to the idle-time field on every call, whichever check fails and even
            // when all pass.
            txtIdleTimeBetweenLoops.Focus();
            if (!ObjectIntValidation(txtIdleTimeBetweenLoops.Text, GlobalStrings.IdleTimeBetweenLoops, out message))
            {
                return false;
            }

            if (TimePicker.StartTime == null)
            {
                // An empty time is filled with the current time, so the picker has a value when
                // the page is shown again alongside the error message.
                TimePicker.StartTime = DateTime.Now;
                message = string.Format(GlobalStrings.ResultFailure_CannotBeEmpty, GlobalStrings.ImportTimeRange);
                return false;
            }

            if (TimePicker.EndTime == null)
            {
                TimePicker.EndTime = DateTime.Now;
                message = string.Format(GlobalStrings.ResultFailure_CannotBeEmpty, GlobalStrings.ImportTimeRange);
                return false;
            }

            // The two times count as equal when their default string forms match. Those forms
            // include seconds, so times that differ only below a second compare as equal.
            if (TimePicker.StartTime.Value.ToString() == TimePicker.EndTime.Value.ToString())
            {
                message = string.Format(GlobalStrings.ResultFailure_ImportTimesMustBeDifferent, GlobalStrings.ImportTimeRange);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Checks Int for validity
        /// </summary>
        /// <param name="value">Int being checked</param>
        /// <param name="fieldName">Name of field int is being checked at</param>
        /// <param name="message"> Error message of failed test</param>
        /// <returns> True if int is valid</returns>
        private bool ObjectIntValidation(string value, string fieldName, out string message)
        {
            // message is assigned on every path because it is an out parameter; on success it
            // stays "".
            message = "";
            if (value == "")
            {
                message = string.Format(GlobalStrings.ResultFailure_CannotBeEmpty, fieldName);
                return false;
            }
            int objectInt;
            // The checks run in order, and the first failure is reported. "" gives the empty-field
            // message, "12a" or null gives invalid characters, and "-5" parses but gives the
            // must-be-zero-or-more message.
            if (!int.TryParse(value, out objectInt))
            {
                message = string.Format(GlobalStrings.ResultFailure_InvalidCharacters, fieldName);
                return false;
            }
            if (Convert.ToInt32(value) < 0)
            {
                message = string.Format(GlobalStrings.ResultFailure_NumberMustBeGreaterOrEqualToZero, fieldName);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Maps a numeric level to one of the three debug items. Levels above NORMAL select 99,
        /// levels above DETAILED select 10, and anything else selects 1.
        /// </summary>
        private void SetDebug(int debugLevel)
        {
            if (debugLevel > (int) DiagnosticLogFile.DebugLevelEnum.NORMAL)
            {
                lstDebugLevel.DropDownList.SelectValue("99");
                return;
            }
            if (debugLevel > (int)DiagnosticLogFile.DebugLevelEnum.DETAILED)
            {
                lstDebugLevel.DropDownList.SelectValue("10");
                return;
            }
            lstDebugLevel.DropDownList.SelectValue("1");
        }
    }
}
