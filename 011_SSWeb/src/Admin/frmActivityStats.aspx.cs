/*
 * Reports per-site activity for a date range, combining the results from every configured server.
 * Page_Load sets up the calendar on every request, but fills the row-count and ordering lists only
 * on the first request. Picking a calendar day and pressing the report button both lead to
 * btnGetReport_Click. It queries each server, merges and sorts the results, trims them to the
 * chosen row count and writes them as an HTML table into a label.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using EvbeDex.Common;
using EvbeDex.Licensing;
using SSWeb.HelperClasses;
using EvbeDex.Web;
using SSWeb.HelperClasses.Licensing;
using EvbeDex.Web.Controls;
using SSWeb.Skins._controls;
using RalveLia.Config;

namespace SSWeb.Admin
{
    public class frmActivityStats : CustomPage
    {
        protected Label lblResultsTable;
        protected CalendarControl cal;
        protected PopupCalendar calStartDate;
        protected PopupCalendar calEndDate;
        protected Label lblRows;
        protected DropDownList lstRows;
        protected Label Label1;
        protected DropDownList lstOrderBy;
        protected LinkButton btnGetReport;
        protected Label PrintButtonLabel;
        protected HtmlTable tblDate;
        protected HtmlTableRow OrderByRow;

        public frmActivityStats()
        {
            SkinPart = "SysAdmin";
        }

        private void Page_Load(object sender, EventArgs e)
        {
            // The stylesheet, script and day names are applied before the IsPostBack return, so
            // they are set on postbacks too and the calendar renders fully each time.
            AddHeadItem("<LINK href=\"" + Global.SelectedSkinVPath + "Calendar.css\" type=\"text/css\" rel=\"stylesheet\">");
            AddHeadItem("<SCRIPT type=\"text/javascript\" src=\"" + WebPath.VirtualAppPath + "aspnet_client/Calendar.js\"></SCRIPT>");
            cal.ImagesPath = Global.SelectedSkinVPath + "Images/Calendar/";
            cal.DayHeaders = EvbeDex.Common.ResourceManager.GetGlobalResourceString("@DaysOfWeek").Split(',');
            if (IsPostBack)
                return;
            // Each comma-separated entry becomes an item whose value is the trimmed text. An entry
            // of "0" is shown as the All label but keeps the value 0, which the report treats as
            // no limit. For example, "10, 0" gives the items 10 and All.
            foreach (string rows in AppConfigFile.Settings.RowOptionsList.Split(','))
                lstRows.Items.Add(new ListItem(rows.Trim() == "0" ? GlobalStrings.All : rows.Trim(), rows.Trim()));
            // Each value here must match a public field name on ActivityResult, because the report
            // finds the ordering field by this value through reflection.
            lstOrderBy.Items.Add(new ListItem(GlobalStrings.Hits, "Hits"));
            lstOrderBy.Items.Add(new ListItem(GlobalStrings.ReportHeader_Views, "Views"));
            lstOrderBy.Items.Add(new ListItem(GlobalStrings.Visits, "Visits"));
            lstOrderBy.Items.Add(new ListItem(GlobalStrings.Bandwidth, "BandwidthBytes"));
        }

        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        private void InitializeComponent()
        {
            this.cal.DateSelect += new EventHandler(this.cal_DateSelect);
            this.btnGetReport.Click += new EventHandler(this.btnGetReport_Click);
            this.Load += new EventHandler(this.Page_Load);
        }

        private void cal_DateSelect(object sender, EventArgs e)
        {
            // Choosing a day reruns the report, so any empty date box falls back to the newly
            // picked day.
            btnGetReport_Click(sender, e);
        }

        /// <summary>
        /// Lists each server's sites with their activity for the dates (the month calendar's day
        /// where a box is empty), ordered by the chosen column, most first, and cut to the rows
        /// chosen (0 for all).
        /// </summary>
        private void btnGetReport_Click(object sender, EventArgs e)
        {
            ConfigSettings settings = AppConfigFile.Settings;
            // An empty popup date falls back to the month calendar's day, so with both boxes empty
            // the range is that single day.
            DateTime start = calStartDate.SelectedDate ?? cal.SelectedDate, end = calEndDate.SelectedDate ?? cal.SelectedDate;
            int rows = int.Parse(lstRows.SelectedValue);
            // The field's value is later cast to long, so every field named in the order list must
            // hold a long.
            System.Reflection.FieldInfo orderBy = typeof(Services.Statistics.ActivityResult).GetField(lstOrderBy.SelectedValue);
            // The query is lazy and the servers are called only when string.Concat below
            // enumerates it. A server whose Items is null adds nothing. With rows 10 and 25 sites
            // in total, the top 10 by the chosen column remain.
            var sites = ConfigServer.GetAll().SelectMany(s => new Services.Statistics().GetActivityForServer(settings.RalveLiaAdmin, settings.RalveLiaPassword, s.ID, start, end).Items ?? new Services.Statistics.ActivityResult[0])
                .OrderByDescending(a => (long)orderBy.GetValue(a)).Take(rows == 0 ? int.MaxValue : rows);
            // The header cells follow the order list's item order, which matches the fixed cell
            // order Hits, Views, Visits, Bandwidth. Site names are HTML-encoded and numbers use N0
            // digit grouping.
            lblResultsTable.Text = "<table><tr><th>" + GlobalStrings.Site + "</th>" + string.Concat(lstOrderBy.Items.Cast<ListItem>().Select(i => "<th>" + i.Text + "</th>")) + "</tr>" +
                string.Concat(sites.Select(a => string.Format("<tr><td>{0}</td><td>{1:N0}</td><td>{2:N0}</td><td>{3:N0}</td><td>{4:N0}</td></tr>", HttpUtility.HtmlEncode(a.SiteName), a.Hits, a.Views, a.Visits, a.BandwidthBytes))) + "</table>";
            PrintButtonLabel.Text = "<a href=\"javascript:window.print();\">" + GlobalStrings.Print + "</a>";
        }
    }
}
