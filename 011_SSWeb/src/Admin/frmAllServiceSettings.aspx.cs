/*
 * Shows and edits the service settings of every configured server in one grid, keeping the loaded
 * table in session state between requests. Refresh_Click loads a table for all servers and stores
 * it under two session keys, the working data and OriginalData, then renders it through sGrid.
 * SetAllButton_Click rebuilds the working table from the posted per-server fields and overlays
 * every non-empty "all servers" box, without saving. SaveButton_Click rebuilds the table the same
 * way and hands it to SaveData. SaveData compares it against OriginalData and sends an update
 * statement to each server whose row differs.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using RalveLia.Config;
using EvbeDex.Web;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Licensing;
using EvbeDex.Common;
using EvbeDex.Web.Controls;
using SSWeb.Skins._controls;

namespace SSWeb.Admin
{
    public class frmAllServiceSettings : CustomPage
    {
        # region Variables

        /// <summary>
        /// Used as display text in wtpList and, through PageString, as keys for the text of the
        /// priority list items.
        /// </summary>
        public const string PAGE_Idle = "Idle";
        public const string PAGE_BelowNormal = "BelowNormal";
        public const string PAGE_Normal = "Normal";
        public const string PAGE_ErrorLoadingSettings = "ErrorLoadingSettings";
        public const string PAGE_TimedOut = "TimedOut";
        public const string PAGE_OK = "OK";

        protected TextBox txtAllDefaultSessionTimeOut;
        protected TextBox txtAllDefaultMaxSessionsTrackedPerSite;
        protected TextBox txtAllLogReaderTimeSlice;
        protected TextBox txtAllLogReaderThreads;
        protected DropDownList lstAllWorkerThreadPriority;
        protected TextBox txtAllWorkerRowsBeforeSleep;
        protected TextBox txtAllWorkerSleepTime;
        protected TextBox txtAllDebugLevel;

        protected Literal lblTable;
        protected EvbeDex.Web.Controls.CustomPageTitle Custompagetitle2;
        protected Button SetAllButton;
        protected HtmlTableRow TopRow;

        protected SkinTextImageButton SaveButton;
        protected SkinTextImageButton Refresh;

        # endregion

        #region Page Methods

        public frmAllServiceSettings()
        {
            // SkinPart is set before any event runs, ahead of OnInit and Page_Load.
            SkinPart = "SystemAdmin";
        }

        /// <summary>
        /// A new page instance is built for each request and FillLists runs only on the first one,
        /// so on a postback this list is empty.
        /// </summary>
        public ArrayList wtpList = new ArrayList();

        #region Page Events

        private void Page_Load(object sender, EventArgs e)
        {
            if (!IsPostBack)
                FillLists();

            // The Save query value is shown as the page message on every request.
            ErrorText = Request["Save"];
            // Runs after FillLists, so the priority list is filled before the grid is first
            // rendered.
            if (!IsPostBack)
                Refresh_Click(this, null);
        }

        private void FillLists()
        {
            wtpList.Add(new ListItem("Lowest", "1"));
            wtpList.Add(new ListItem(PAGE_BelowNormal, "2"));
            wtpList.Add(new ListItem(PAGE_Normal, "3"));
            wtpList.Add(new ListItem("AboveNormal", "4"));
            wtpList.Add(new ListItem("Highest", "5"));

            #region lstAllPriority

            // The blank first item, selected by default, means "leave priority unchanged" to
            // SetAllButton_Click, which skips rows' priority when this item's text is empty.
            lstAllWorkerThreadPriority.Items.Add(new ListItem("", ""));
            lstAllWorkerThreadPriority.Items.Add(new ListItem(PageString(PAGE_Idle), "idle"));
            lstAllWorkerThreadPriority.Items.Add(new ListItem(PageString(PAGE_BelowNormal), "belownormal"));
            lstAllWorkerThreadPriority.Items.Add(new ListItem(PageString(PAGE_Normal), "normal"));
            lstAllWorkerThreadPriority.Items[0].Selected = true;

            #endregion
        }

        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        private void InitializeComponent()
        {
            this.SaveButton.Click += new System.EventHandler(this.SaveButton_Click);
            this.Refresh.Click += new EventHandler(this.Refresh_Click);
            this.SetAllButton.Click += new EventHandler(this.SetAllButton_Click);
            this.Load += new System.EventHandler(this.Page_Load);
        }

        #endregion

        /// <summary>
        /// Holds the working table under the session key that Refresh_Click also fills directly.
        /// SetAllButton_Click and SaveButton_Click replace it with new tables, while OriginalData
        /// keeps the table as loaded.
        /// </summary>
        private DataTable data
        {
            get { return (DataTable)Session["__serverSettingsData"]; }
            set { Session["__serverSettingsData"] = value; }
        }

        /// <summary>
        /// Returns the zero-based index of the entry whose text matches s, ignoring case. For
        /// example, "normal" gives 2. With no match the counter ends at the last index, 4 for a
        /// full list, and it is -1 for an empty list.
        /// </summary>
        public int GetSelectedWTP(string s)
        {
            int c = -1;
            foreach (ListItem li in wtpList)
            {
                c++;
                if (li.Text.ToLower() == s.ToLower())
                    return c;
            }
            return c;
        }

        public DataTable OriginalData
        {
            get { return (DataTable)Session["__originalServerSettingsData"]; }
            set { Session["__originalServerSettingsData"] = value; }
        }

        /// <summary>
        /// Keeps only letters and digits, plus a minus sign if nothing has been kept before it. For
        /// example, " -5" gives "-5", "1-2" gives "12" and "3;x" gives "3x". A null value becomes
        /// an empty string.
        /// </summary>
        private static string SqlValue(object value)
        {
            string s = Convert.ToString(value);
            StringBuilder sb = new StringBuilder();
            foreach (char ch in s)
            {
                if (char.IsLetterOrDigit(ch) || (ch == '-' && sb.Length == 0))
                    sb.Append(ch);
            }
            return sb.ToString();
        }

        private void SaveData(DataTable tblNew)
        {
            //get items that were changed
            ArrayList changes = new ArrayList();
            foreach (DataRow drNew in tblNew.Rows)
            {
                bool modified = false;

                // Matches the original row by serverid. Indexing [0] throws if the id is no longer
                // in OriginalData.
                DataRow drOld = OriginalData.Select("serverid = '" + drNew["serverid"] + "'")[0];

                if (drOld["status"].ToString().ToLower() != "ok")
                    modified = false;//only save values from servers that were reachable to begin with
                else
                {
                    foreach (DataColumn dc in drNew.Table.Columns)
                    {
                        // A single differing column is enough to queue the whole row, so every
                        // setting column is written for it.
                        if (drOld[dc.ColumnName] != drNew[dc.ColumnName])
                        {
                            modified = true;
                            break;
                        }
                    }
                }
                if (modified)
                    changes.Add(drNew);
            }

            //build query for each of the changes
            foreach (DataRow dr in changes)
            {
                ConfigServer server = ConfigServer.GetOne(Convert.ToInt32(dr["serverid"]));

                StringBuilder sb = new StringBuilder();
                sb.Append("update config_server set ");
                sb.AppendFormat("DefaultSessionTimeout={0}, ", SqlValue(dr["DefaultSessionTimeout"]));
                sb.AppendFormat("DefaultMaxSessionsTrackedPerSite={0}, ", SqlValue(dr["DefaultMaxSessionsTrackedPerSite"]));
                sb.AppendFormat("LogReaderTimeSlice={0}, ", SqlValue(dr["LogReaderTimeSlice"]));
                sb.AppendFormat("LogReaderThreads={0}, ", SqlValue(dr["LogReaderThreads"]));
                sb.AppendFormat("Priority={0}, ", SqlValue(dr["Priority"]));
                sb.AppendFormat("WorkerRowsBeforeSleep={0}, ", SqlValue(dr["WorkerRowsBeforeSleep"]));
                sb.AppendFormat("WorkerSleepTime={0}, ", SqlValue(dr["WorkerSleepTime"]));
                sb.AppendFormat("DebugLevel={0}, ", SqlValue(dr["DebugLevel"]));
                // The statement runs on the server at server.IP rather than locally. It carries no
                // parameters, so the values are inlined after passing through SqlValue.
                sb.Append("where 1=1");

                string[] parms = new string[0];

                ServiceCommunication.ExecuteQuery(server.IP, sb.ToString(), parms);
            }
        }

        #endregion

        private void SetAllButton_Click(object sender, EventArgs e)
        {
            DataTable tblTemp = new DataTable("tbl");

            tblTemp.Columns.Add("serverid");
            tblTemp.Columns.Add("servername");
            tblTemp.Columns.Add("status");
            tblTemp.Columns.Add("DefaultSessionTimeout");
            tblTemp.Columns.Add("DefaultMaxSessionsTrackedPerSite");
            tblTemp.Columns.Add("LogReaderTimeSlice");
            tblTemp.Columns.Add("LogReaderThreads");
            tblTemp.Columns.Add("Priority");
            tblTemp.Columns.Add("WorkerRowsBeforeSleep");
            tblTemp.Columns.Add("WorkerSleepTime");
            tblTemp.Columns.Add("DebugLevel");
            // Posted field names are built as "txt:{serverid}:{column}", or
            // "lst:{serverid}:Priority" for the priority list. For example, server 7's timeout
            // arrives as "txt:7:DefaultSessionTimeout".
            const string prefix = "txt:{0}:{1}";
            // Without a loaded table in session, the request is sent back to this page.
            // Response.Redirect ends the current response, so the loop below is not reached.
            if (data == null)
                Response.Redirect("frmAllServiceSettings.aspx");
            foreach (DataRow dr in data.Rows)
            {
                DataRow newDataRow = tblTemp.NewRow();
                newDataRow["serverid"] = dr["serverid"];
                newDataRow["servername"] = dr["servername"];
                newDataRow["status"] = dr["status"];
                // Only rows with status OK take the posted values. Other rows are kept with empty
                // setting columns.
                if (dr["status"].ToString().ToLower() == "ok")
                {
                    try
                    {
                        newDataRow["DefaultSessionTimeout"] = Request[String.Format(prefix, dr["serverid"], "DefaultSessionTimeout")];
                        newDataRow["DefaultMaxSessionsTrackedPerSite"] = Request[String.Format(prefix, dr["serverid"], "DefaultMaxSessionsTrackedPerSite")];
                        newDataRow["LogReaderTimeSlice"] = Request[String.Format(prefix, dr["serverid"], "LogReaderTimeSlice")];
                        newDataRow["LogReaderThreads"] = Request[String.Format(prefix, dr["serverid"], "LogReaderThreads")];
                        newDataRow["Priority"] = Request[String.Format("lst:{0}:Priority", dr["serverid"])];
                        newDataRow["WorkerRowsBeforeSleep"] = Request[String.Format(prefix, dr["serverid"], "WorkerRowsBeforeSleep")];
                        newDataRow["WorkerSleepTime"] = Request[String.Format(prefix, dr["serverid"], "WorkerSleepTime")];
                        newDataRow["DebugLevel"] = Request[String.Format(prefix, dr["serverid"], "DebugLevel")];
                    }
                    catch
                    {
                        // A failure while reading the posted values marks just this row as ERROR,
                        // which also keeps the overlay below off it.
                        newDataRow["status"] = "ERROR";
                    }
                }
                tblTemp.Rows.Add(newDataRow);
            }
            foreach (DataRow dr in tblTemp.Rows)
            {
                // The overlay applies each non-empty "all" box to every OK row. A blank box leaves
                // that server's own posted value in place.
                if (dr["status"].ToString().ToLower() == "ok")
                {
                    if (txtAllDefaultSessionTimeOut.Text.Trim().ToLower() != "")
                        dr["DefaultSessionTimeout"] = txtAllDefaultSessionTimeOut.Text;
                    if (txtAllDefaultMaxSessionsTrackedPerSite.Text.Trim().ToLower() != "")
                        dr["DefaultMaxSessionsTrackedPerSite"] = txtAllDefaultMaxSessionsTrackedPerSite.Text;
                    if (txtAllLogReaderTimeSlice.Text.Trim().ToLower() != "")
                        dr["LogReaderTimeSlice"] = txtAllLogReaderTimeSlice.Text;
                    if (txtAllLogReaderThreads.Text.Trim().ToLower() != "")
                        dr["LogReaderThreads"] = txtAllLogReaderThreads.Text;
                    if (txtAllWorkerRowsBeforeSleep.Text.Trim().ToLower() != "")
                        dr["WorkerRowsBeforeSleep"] = txtAllWorkerRowsBeforeSleep.Text;
                    if (txtAllWorkerSleepTime.Text.Trim().ToLower() != "")
                        dr["WorkerSleepTime"] = txtAllWorkerSleepTime.Text;
                    if (txtAllDebugLevel.Text.Trim().ToLower() != "")
                        dr["DebugLevel"] = txtAllDebugLevel.Text;
                    if (lstAllWorkerThreadPriority.SelectedItem.Text.ToLower() != "")
                        dr["Priority"] = lstAllWorkerThreadPriority.SelectedItem.Value;
                }
            }
            // The boxes are cleared after use so that the next postback does not apply the same
            // values again.
            txtAllDefaultSessionTimeOut.Text = "";
            txtAllDefaultMaxSessionsTrackedPerSite.Text = "";
            txtAllLogReaderTimeSlice.Text = "";
            txtAllLogReaderThreads.Text = "";
            txtAllWorkerRowsBeforeSleep.Text = "";
            txtAllWorkerSleepTime.Text = "";
            txtAllDebugLevel.Text = "";
            lstAllWorkerThreadPriority.SelectedIndex = 0;
            // The edited table only goes into session and the grid here; nothing reaches the
            // servers until Save is pressed.
            data = tblTemp;

            lblTable.Text = sGrid.Render(data, this);
        }

        private void SaveButton_Click(object sender, EventArgs e)
        {
            DataTable tblTemp = new DataTable("tbl");

            tblTemp.Columns.Add("serverid");
            tblTemp.Columns.Add("servername");
            tblTemp.Columns.Add("status");
            tblTemp.Columns.Add("DefaultSessionTimeout");
            tblTemp.Columns.Add("DefaultMaxSessionsTrackedPerSite");
            tblTemp.Columns.Add("LogReaderTimeSlice");
            tblTemp.Columns.Add("LogReaderThreads");
            tblTemp.Columns.Add("Priority");
            tblTemp.Columns.Add("WorkerRowsBeforeSleep");
            tblTemp.Columns.Add("WorkerSleepTime");
            tblTemp.Columns.Add("DebugLevel");
            const string prefix = "txt:{0}:{1}";
            if (data == null)
                Response.Redirect("frmAllServiceSettings.aspx");
            foreach (DataRow dr in data.Rows)
            {
                DataRow newdr = tblTemp.NewRow();
                newdr["serverid"] = dr["serverid"];
                newdr["servername"] = dr["servername"];
                newdr["status"] = dr["status"];
                // Unlike SetAllButton_Click, every row copies its posted values whatever its
                // status. SaveData then filters out the rows whose original status was not OK.
                newdr["DefaultSessionTimeout"] = Request[String.Format(prefix, dr["serverid"], "DefaultSessionTimeout")];
                newdr["DefaultMaxSessionsTrackedPerSite"] = Request[String.Format(prefix, dr["serverid"], "DefaultMaxSessionsTrackedPerSite")];
                newdr["LogReaderTimeSlice"] = Request[String.Format(prefix, dr["serverid"], "LogReaderTimeSlice")];
                newdr["LogReaderThreads"] = Request[String.Format(prefix, dr["serverid"], "LogReaderThreads")];
                newdr["Priority"] = Request[String.Format("lst:{0}:Priority", dr["serverid"])];
                newdr["WorkerRowsBeforeSleep"] = Request[String.Format(prefix, dr["serverid"], "WorkerRowsBeforeSleep")];
                newdr["WorkerSleepTime"] = Request[String.Format(prefix, dr["serverid"], "WorkerSleepTime")];
                newdr["DebugLevel"] = Request[String.Format(prefix, dr["serverid"], "DebugLevel")];
                tblTemp.Rows.Add(newdr);
            }
            SaveData(tblTemp);
            data = tblTemp;
            // Redirecting reloads the page fresh, so Page_Load refreshes the grid from the
            // servers.
            Response.Redirect("frmAllServiceSettings.aspx");
        }

        //Refresh the config data and rebuild data table entirely from the massive data string
        private void Refresh_Click(object sender, EventArgs e)
        {
            ArrayList arrServerKeys = new ArrayList();

            // Both keys receive the same object that GetInfo returns, which becomes the baseline
            // SaveData compares against.
            Session["__serverSettingsData"] = ThreadHelper.GetInfo(arrServerKeys, this);
            Session["__originalServerSettingsData"] = Session["__serverSettingsData"];
            // The row of "all servers" controls is hidden when the licensed functionality is
            // Professional.
            if (Licensing.Functionality == FunctionalityKeyType.Professional)
                TopRow.Visible = false;
            else
                TopRow.Visible = true;
            lblTable.Text = sGrid.Render(data, this);
        }
    }

    /// <summary>
    /// Turns a settings table into grid markup by passing each row to sGridItem.Render.
    /// </summary>
    public class sGrid
    {
        #region Variables

        private DataTable dt;
        private CustomPage page;

        #endregion

        public sGrid()
        {
        }

        public sGrid(DataTable data, CustomPage page)
        {
            this.dt = data;
            this.page = page;
        }

        public static string Render(DataTable data, CustomPage page)
        {
            return new sGrid(data, page).ToString();
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();

            int i = 1;
            foreach (DataRow dr in dt.Rows)
            {
                // The flag passed for each row alternates, starting true. The XOR toggles i
                // between 1 and 0, so rows 1, 3, 5 pass true and rows 2, 4 pass false. Each row's
                // markup is followed by CRLF.
                sb.Append(sGridItem.Render(dr, i == 1, page) + "\r\n");
                i ^= 1;
            }

            return sb.ToString();
        }
    }
}
