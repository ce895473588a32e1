using System;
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

namespace SSWeb.Admin
{
    /// <summary>
    /// Admin page showing the activity report form with start and end date calendars.
    /// </summary>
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
            // Calendar stylesheet and script are added to the page head on every load, postbacks
            // included, so the calendar keeps its look and behaviour.
            AddHeadItem("<LINK href=\"" + Global.SelectedSkinVPath + "Calendar.css\" type=\"text/css\" rel=\"stylesheet\">");
            AddHeadItem("<SCRIPT type=\"text/javascript\" src=\"" + WebPath.VirtualAppPath + "aspnet_client/Calendar.js\"></SCRIPT>");
            cal.ImagesPath = Global.SelectedSkinVPath + "Images/Calendar/";
            // Day headers come from one comma-separated resource string, split into one label per
            // weekday.
            cal.DayHeaders = EvbeDex.Common.ResourceManager.GetGlobalResourceString("@DaysOfWeek").Split(',');
        }

        protected override void OnInit(EventArgs e)
        {
            // Handlers must be wired before base.OnInit so the Load handler is attached before the
            // Load event fires.
            InitializeComponent();
            base.OnInit(e);
        }

        private void InitializeComponent()
        {
            this.cal.DateSelect += new EventHandler(this.cal_DateSelect);
            this.btnGetReport.Click += new EventHandler(this.btnGetReport_Click);
            this.Load += new EventHandler(this.Page_Load);
        }

        /// <summary>
        /// Picking a date runs the same path as pressing the report button.
        /// </summary>
        private void cal_DateSelect(object sender, EventArgs e)
        {
            btnGetReport_Click(sender, e);
        }

        private void btnGetReport_Click(object sender, EventArgs e)
        {

        }
    }
}
