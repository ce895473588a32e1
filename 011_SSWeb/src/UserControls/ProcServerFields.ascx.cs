/*
 * User control for editing eight processing-server settings: session timeout, max sessions, reader
 * time slice, reader threads, base priority, rows before sleep, sleep time and debug level. Values
 * are loaded either from a remote server's config_server table or from the application defaults,
 * and saved back the same two ways. A caller picks one load method, runs Validation, and then
 * calls the matching save method.
 */
namespace SSWeb.UserControls
{
    using System;
    using System.Data;
    using System.Text;
    using System.Web.UI.WebControls;

    using RalveLia.Config;
    using EvbeDex.Common;
    using EvbeDex.HyperControls;

    using SSWeb.HelperClasses;

    public class ProcServerFields : System.Web.UI.UserControl
    {
        protected SettingsContainer tblOptions;
        protected NumberSetting txtSessionTimeout;
        protected NumberSetting txtMaxSessions;
        protected NumberSetting txtReaderTimeSlice;
        protected NumberSetting txtReaderThreads;
        protected DropDownSetting lstBasePriority;
        protected NumberSetting txtRowsBeforeSleep;
        protected NumberSetting txtRowSleepTime;
        protected NumberSetting txtDebugLevel;

        protected void Page_Load(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Each public property exposes the inner TextBox or DropDownList of one setting control,
        /// and the load and save methods work through these properties.
        /// </summary>
        public TextBox TxtSessionTimeout
        {
            get
            {
                return this.txtSessionTimeout.TextBox;
            }
        }

        public TextBox TxtMaxSessions
        {
            get
            {
                return this.txtMaxSessions.TextBox;
            }
        }

        public TextBox TxtReaderThreads
        {
            get
            {
                return this.txtReaderThreads.TextBox;
            }
        }

        public TextBox TxtReaderTimeSlice
        {
            get
            {
                return this.txtReaderTimeSlice.TextBox;
            }
        }

        public TextBox TxtRowsBeforeSleep
        {
            get
            {
                return this.txtRowsBeforeSleep.TextBox;
            }
        }

        public TextBox TxtRowSleepTime
        {
            get
            {
                return this.txtRowSleepTime.TextBox;
            }
        }

        public TextBox TxtDebugLevel
        {
            get
            {
                return this.txtDebugLevel.TextBox;
            }
        }

        public DropDownList LstBasePriority
        {
            get
            {
                return this.lstBasePriority.DropDownList;
            }
        }

        /// <summary>
        /// Adds the three priority choices with lowercase values. Both load methods call it, so
        /// calling both on one control lists each choice twice.
        /// </summary>
        private void FillList()
        {
            LstBasePriority.Items.Add(new ListItem(GlobalStrings.Idle, "idle"));
            LstBasePriority.Items.Add(new ListItem(GlobalStrings.BelowNormal, "belownormal"));
            LstBasePriority.Items.Add(new ListItem(GlobalStrings.Normal, "normal"));
        }

        /// <summary>
        /// Reads config_server on the server with the given ID and fills the inputs from the first
        /// row. The temporary table has the same columns as ThreadHelper's table, and ServerID,
        /// ServerName and status are skipped when copying. Priority is lowercased to match list
        /// values such as belownormal.
        /// </summary>
        public void LoadFromServer(string serverID)
        {
            FillList();
            var newTable = new DataTable("data");
            newTable.Columns.Add("ServerID");
            newTable.Columns.Add("ServerName");
            newTable.Columns.Add("status");
            newTable.Columns.Add("DefaultSessionTimeout");
            newTable.Columns.Add("DefaultMaxSessionsTrackedPerSite");
            newTable.Columns.Add("LogReaderTimeSlice");
            newTable.Columns.Add("LogReaderThreads");
            newTable.Columns.Add("Priority");
            newTable.Columns.Add("WorkerRowsBeforeSleep");
            newTable.Columns.Add("WorkerSleepTime");
            newTable.Columns.Add("DebugLevel");

            var row = newTable.NewRow();
            try
            {
                var server = ConfigServer.GetOne(Convert.ToInt32(serverID));
                // The timeout is passed in milliseconds: QueryTimeoutSeconds times 1000.
                var d = ServiceCommunication.ExecuteQuery(server.IP, "select * from config_server", new string[0], XmlAppSettings.QueryTimeoutSeconds*1000).TableData;

                foreach (DataColumn c in newTable.Columns)
                {
                    if (c.ColumnName.ToLower() != "serverid" && c.ColumnName.ToLower() != "servername" && c.ColumnName.ToLower() != "status")
                    {
                        row[c.ColumnName] = d.Rows[0][c.ColumnName];
                    }
                }
            }
            catch
            {
                // A non-numeric ID, a failed query, an empty result or a missing column disables
                // all eight inputs. Values that were not copied stay DBNull, which
                // Convert.ToString turns into empty text.
                txtDebugLevel.Enabled = false;
                txtMaxSessions.Enabled = false;
                txtReaderThreads.Enabled = false;
                txtReaderTimeSlice.Enabled = false;
                txtRowsBeforeSleep.Enabled = false;
                txtRowSleepTime.Enabled = false;
                txtSessionTimeout.Enabled = false;
                lstBasePriority.Enabled = false;
            }
            finally
            {
                // The row is added whether or not the query succeeded, and the inputs are filled
                // from it either way.
                lock (newTable.Rows.SyncRoot)
                {
                    newTable.Rows.Add(row);
                }
            }
            ((CustomPage)Page).SetListValue(LstBasePriority, Convert.ToString(row["Priority"]).ToLower());
            TxtSessionTimeout.Text = Convert.ToString(row["DefaultSessionTimeout"]);
            TxtMaxSessions.Text = Convert.ToString(row["DefaultMaxSessionsTrackedPerSite"]);
            TxtReaderThreads.Text = Convert.ToString(row["LogReaderThreads"]);
            TxtReaderTimeSlice.Text = Convert.ToString(row["LogReaderTimeSlice"]);
            TxtRowsBeforeSleep.Text = Convert.ToString(row["WorkerRowsBeforeSleep"]);
            TxtRowSleepTime.Text = Convert.ToString(row["WorkerSleepTime"]);
            TxtDebugLevel.Text = Convert.ToString(row["DebugLevel"]);
        }

        /// <summary>
        /// Builds one update statement from the inputs and runs it on serverIP. It returns an empty
        /// string on success and "Server Connection failed" on any exception, including a number
        /// box that Convert.ToInt32 cannot parse. For example, the built text reads like "update
        /// config_server set DefaultSessionTimeout=30, ..., Priority=normal, ..., DebugLevel=2
        /// where 1=1".
        /// </summary>
        public string SaveToServer(string serverIP)
        {
            try
            {
                var query = new StringBuilder();
                query.Append("update config_server set ");
                query.AppendFormat("DefaultSessionTimeout={0}, ", Convert.ToInt32(TxtSessionTimeout.Text.Trim()));
                query.AppendFormat("DefaultMaxSessionsTrackedPerSite={0}, ", Convert.ToInt32(TxtMaxSessions.Text.Trim()));
                query.AppendFormat("LogReaderTimeSlice={0}, ", Convert.ToInt32(TxtReaderTimeSlice.Text.Trim()));
                query.AppendFormat("LogReaderThreads={0}, ", Convert.ToInt32(TxtReaderThreads.Text.Trim()));
                query.AppendFormat("Priority={0}, ", LstBasePriority.SelectedValue);
                query.AppendFormat("WorkerRowsBeforeSleep={0}, ", Convert.ToInt32(TxtRowsBeforeSleep.Text.Trim()));
                query.AppendFormat("WorkerSleepTime={0}, ", Convert.ToInt32(TxtRowSleepTime.Text.Trim()));
                query.AppendFormat("DebugLevel={0} ", Convert.ToInt32(TxtDebugLevel.Text.Trim()));
                // The condition 1=1 matches every row of config_server.
                query.Append("where 1=1");

                // No timeout argument is passed here, unlike the reads.
                ServiceCommunication.ExecuteQuery(serverIP, query.ToString(), new string[0]);
                return "";
            }
            catch
            {
                return "Server Connection failed";
            }
        }

        /// <summary>
        /// Fills the inputs from the application defaults instead of from a server;
        /// DefaultBasePriority is lowercased to match the list values.
        /// </summary>
        public void LoadFromDefaults()
        {
            FillList();
            ConfigSettings c = AppConfigFile.Settings;
            ((CustomPage)Page).SetListValue(LstBasePriority, c.DefaultBasePriority.ToLower());
            TxtDebugLevel.Text = c.DefaultDebugLevel.ToString();
            TxtMaxSessions.Text = c.DefaultMaxSessionsPerSite.ToString();
            TxtReaderThreads.Text = c.DefaultReaderThreads.ToString();
            TxtReaderTimeSlice.Text = c.DefaultReaderTimeSlice.ToString();
            TxtRowsBeforeSleep.Text = c.DefaultRowsBeforeSleep.ToString();
            TxtRowSleepTime.Text = c.DefaultRowSleepTime.ToString();
            TxtSessionTimeout.Text = c.DefaultSessionTimeout.ToString();
        }

        /// <summary>
        /// Writes the inputs into the application defaults and assigns the settings object back to
        /// AppConfigFile.Settings. Convert.ToInt32 throws on empty or non-numeric text, so
        /// Validation needs to pass first; the priority list is not checked.
        /// </summary>
        public void SaveDefaults()
        {
            ConfigSettings c = AppConfigFile.Settings;
            c.DefaultBasePriority = LstBasePriority.SelectedValue;
            c.DefaultDebugLevel = Convert.ToInt32(TxtDebugLevel.Text);
            c.DefaultMaxSessionsPerSite = Convert.ToInt32(TxtMaxSessions.Text);
            c.DefaultReaderThreads = Convert.ToInt32(TxtReaderThreads.Text);
            c.DefaultRowsBeforeSleep = Convert.ToInt32(TxtRowsBeforeSleep.Text);
            c.DefaultRowSleepTime = Convert.ToInt32(TxtRowSleepTime.Text);
            c.DefaultSessionTimeout = Convert.ToInt32(TxtSessionTimeout.Text);
            c.DefaultReaderTimeSlice = Convert.ToInt32(TxtReaderTimeSlice.Text);
            AppConfigFile.Settings = c;
        }

        /// <summary>
        /// Checks the seven numeric inputs in order and stops at the first failure, so message
        /// describes only that field. DebugLevel may be negative, but the others must be zero or
        /// more. For example, -1 passes for DebugLevel but fails for MaxSessions with the
        /// must-be-greater-or-equal-to-zero message.
        /// </summary>
        public bool Validation(out string message)
        {
            if (!ObjectIntValidation(TxtDebugLevel.Text, GlobalStrings.DebugLevel, false, out message) ||
                !ObjectIntValidation(TxtMaxSessions.Text, GlobalStrings.MaxSessionsPerSite, out message) ||
                !ObjectIntValidation(TxtReaderThreads.Text, GlobalStrings.ReaderThreads, out message) ||
                !ObjectIntValidation(TxtRowsBeforeSleep.Text, GlobalStrings.RowsBeforeSleep, out message) ||
                !ObjectIntValidation(TxtRowSleepTime.Text, GlobalStrings.RowSleepTime, out message) ||
                !ObjectIntValidation(TxtSessionTimeout.Text, GlobalStrings.SessionTimeout, out message) ||
                !ObjectIntValidation(TxtReaderTimeSlice.Text, GlobalStrings.ReaderTimeSlice, out message))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Overload that requires a non-negative value.
        /// </summary>
        private bool ObjectIntValidation(string value, string fieldName, out string message)
        {
            return ObjectIntValidation(value, fieldName, true, out message);
        }

        /// <summary>
        /// Empty text gives the cannot-be-empty message. Text that int.TryParse rejects gives the
        /// invalid-characters message; this covers null, whitespace only and numbers outside the
        /// int range. A negative value fails only when nonNegative is true, and message stays empty
        /// on success.
        /// </summary>
        private bool ObjectIntValidation(string value, string fieldName, bool nonNegative, out string message)
        {
            message = "";
            if (value == "")
            {
                message = string.Format(ResourceManager.GetGlobalResourceString("@ResultFailure_CannotBeEmpty"), fieldName);
                return false;
            }

            int intValue;
            if (!int.TryParse(value, out intValue))
            {
                message = string.Format(ResourceManager.GetGlobalResourceString("@ResultFailure_InvalidCharacters"), fieldName);
                return false;
            }

            if (nonNegative && Convert.ToInt32(value) < 0)
            {
                message = string.Format(ResourceManager.GetGlobalResourceString("@ResultFailure_NumberMustBeGreaterOrEqualToZero"),  fieldName);
                return false;
            }
            return true;
        }
    }
}
