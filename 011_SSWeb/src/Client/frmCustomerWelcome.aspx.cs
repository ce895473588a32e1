/*
 * Shows the customer welcome page. It loads the user's record, registers the SVG block when charts
 * render as SVG, and reads the stats date range that a helper call leaves in session as file-time
 * longs. If there is no start date, it asks the site for its current status to explain the missing
 * data. If the data ends more than a week ago, it hides the main table. Otherwise it shows the
 * date range and draws the charts.
 */
namespace SSWeb.Client
{
	using System;
	using System.Data;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using SSWeb.HelperClasses;
	using SSWeb.HelperClasses.Utility;
	using ComponentArt.Web.UI;

	public partial class frmCustomerWelcome : CustomPage
	{
		protected System.Web.UI.WebControls.Literal Report1;
		protected System.Web.UI.WebControls.Literal Report2;
		protected System.Web.UI.WebControls.Literal Report3;
		protected System.Web.UI.WebControls.Literal Report4;
		protected System.Web.UI.WebControls.Literal Report5;
		protected System.Web.UI.HtmlControls.HtmlTable MainTable;
		protected System.Web.UI.HtmlControls.HtmlTable ReportRow1;
		protected System.Web.UI.HtmlControls.HtmlTable ReportRow4;
		protected System.Web.UI.HtmlControls.HtmlTable ReportRow3;
		protected System.Web.UI.HtmlControls.HtmlTable ReportRow2;
		protected System.Web.UI.HtmlControls.HtmlTable ReportRow5;
		protected System.Web.UI.HtmlControls.HtmlTable ReportRow6;
		protected System.Web.UI.WebControls.Literal Report6;

		/// <summary>
		/// Page_Load declares a local of the same name, so this field is filled only through
		/// StatUser.
		/// </summary>
		private RalveLia.Config.ConfigUser statUser = null;

		public frmCustomerWelcome() 
		{
			SkinPart = "Standard";
			ResultSuccessClass = "tiptextsuccessnoicon";
		}

		private RalveLia.Config.ConfigUser StatUser
		{
			get 
			{
				if (statUser == null)
				{
					RalveLia.Config.ConfigSettings configSettings = RalveLia.Config.AppConfigFile.Settings;
					Authentication authentication = Authentication.ActiveAccount;
					statUser = RalveLia.Config.ConfigUser.GetOne(authentication.SiteID, authentication.Username, Authentication.IsImpersonating);
				}
				return statUser;
			}
		}
		
		/// <summary>
		/// Returns the first filter set in a shallow copy of the user's sets whose guid matches, or
		/// null.
		/// </summary>
		private RalveLia.Config.FilterSet GetFilterSet(string guid)
		{
			RalveLia.Config.FilterSet[] fs = (RalveLia.Config.FilterSet[])StatUser.filterSets.Clone();
			foreach (RalveLia.Config.FilterSet f in fs)
			{
				//searching for the currently selected filter
				if (f.guid == guid)
					return f;
			}
			return null; //Didn't find any filter matching
		}

		private void Page_Load(object sender, System.EventArgs e)
		{
			Authentication authCurrent = Authentication.ActiveAccount;
			// This local record is passed straight to RenderPage and is not cached in the statUser
			// field.
			RalveLia.Config.ConfigUser statUser = RalveLia.Config.ConfigUser.GetOne(authCurrent.SiteID, authCurrent.Username, Authentication.IsImpersonating);

			if (statUser.ChartRenderMethod == "SVG")
				RegisterSVGBlock();

			RenderPage(statUser);
		}

		protected override void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		///		Required method for Designer support - do not modify
		///		the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
		}


		private void RenderPage(RalveLia.Config.ConfigUser user)
		{
			try
			{
				SSWeb.HelperClasses.Utility.GEN_Functions.getStatsDates(Authentication.ActiveAccount.SiteID);
				long l = (long) Session["statsStartDate"];
				// A value of 0 maps to DateTime.MinValue and long.MaxValue maps to
				// DateTime.MaxValue; any other value is read as a UTC file time.
				DateTime statsStartDate = l == 0 ? DateTime.MinValue : l == long.MaxValue ? DateTime.MaxValue : DateTime.FromFileTimeUtc(l);
				l = (long) Session["statsEndDate"];
				DateTime statsEndDate = l == 0 ? DateTime.MinValue : l == long.MaxValue ? DateTime.MaxValue : DateTime.FromFileTimeUtc(l);

				// A start date at the minimum, or on 1 January 1900, means no stats exist.
				// DetectImportError explains why, and the charts are skipped.
				if (statsStartDate == DateTime.MinValue || statsStartDate.Date == new DateTime(1900,1,1).Date)
				{
					DetectImportError();
					return;
				}

				// For example, an end date 10 days ago hides the table and shows the not-available
				// message with both dates; an end date 7 days ago or less shows the welcome
				// message.
				if (DateTime.Now.Subtract(statsEndDate).TotalDays > 7)
				{
					MainTable.Visible = false;
					ResultFailure = string.Format(PageString("InfoNotAvailable"), statsStartDate, statsEndDate);
					return;
				}

				ResultSuccess = string.Format(PageString("WelcomeMessage1"), statsStartDate, statsEndDate);
			}
			catch
			{
			}

			// Chart failures are caught apart from the date checks. The exception becomes a
			// failure message, and impersonating sessions also get a diagnostic hint.
			try
			{
				GenerateCharts();
			}
			catch (Exception ex)
			{
				ResultFailure = generateErrorMessage(ex);
				if(Authentication.IsImpersonating)
					ResultFailure += " " + PageString("DiagnoseErrorSuggestion1");
			}
		}

		/// <summary>
		/// Exceptions whose message contains "refused" become the cannot-connect text without
		/// logging. Other exceptions are traced, and impersonating sessions also see the full
		/// exception text.
		/// </summary>
		private string generateErrorMessage(Exception ex)
		{
			if (ex.Message.IndexOf("refused") > - 1)
			{
				return PageString("ErrorCannotConnect");
			}
			else
			{
				Log.Trace(ex);
				if (Authentication.IsImpersonating)
					return PageString("ErrorUnknown") + "<br>" + ex.ToString();
				else
					return PageString("ErrorUnknown");
			}
		}

		/// <summary>
		/// Picks one failure message by priority. A failed status query gives the cannot-connect
		/// text. Next come errors reported by the site, with each CRLF turned into two breaks. Last
		/// is a processing message that names the site's current action when it is known.
		/// </summary>
		private void DetectImportError()
		{
			string msg = "";
			string errors = "";
			string statusMsg = "";
			try
			{
				System.Data.DataTable dt = ServiceCommunication.ExecuteQueryOnSite(Authentication.ActiveAccount.SiteID.ToString(), "select * from SiteCurrentStatus(" + Authentication.ActiveAccount.SiteID + ")").TableData;
				string status = dt.Rows[0]["currentAction"].ToString();
				// An empty currentAction leaves no status text. Any other action selects the
				// global string "@SiteStatus_" plus the action name, formatted with
				// currentActionData.
				if (status == "")
					statusMsg = "";
				else
					statusMsg = string.Format(GlobalString("@SiteStatus_" + status), dt.Rows[0]["currentActionData"].ToString());

				errors = dt.Rows[0]["errors"].ToString().Replace("\r\n","<br><br>");
			}
			catch
			{
				msg = PageString("ErrorCannotConnect");
				if(Authentication.IsImpersonating)
					msg += "<br><br>" + PageString("ErrorCannotConnectMore");
			}

			if (msg == "" && errors.Trim().Length > 0)
			{
				msg = errors;
				if(Authentication.IsImpersonating)
					msg += "<br><br>" + PageString("ErrorMoreAssistance");
			}


			if(msg == "")
				if (statusMsg != "")
				{
					msg = string.Format(PageString("ErrorProcessingLogsActionKnown"),statusMsg);
					if(Authentication.IsImpersonating)
						msg += "<br><br>" + PageString("ErrorProcessingLogsMore");
				}
				else
				{
					msg = PageString("ErrorProcessingLogs");
					if(Authentication.IsImpersonating)
						msg += "<br><br>" + PageString("ErrorProcessingLogsMore");
				}

			if (msg.Length > 0)
				MainTable.Visible = false;
			
			ResultFailure = msg;
		}

	}
}
