/*
 * Shows a delete confirmation for one of the user's custom reports and deletes it when the user
 * confirms. The report kind and id come from the query string through lazily cached properties. On
 * first load the label shows the report's name, or a not-found message with the delete button
 * hidden. A delete postback filters the report out of the current user's custom report list and
 * saves the user. It then runs a client script on success or shows the error text.
 */
#region Using Directives

using RalveLia.Config.ConfigFiles;
using SSWeb.HelperClasses;
using Reports = SSWeb.HelperClasses.Reports;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using EvbeDex.Web.Controls;
using EvbeDex.HyperControls;
using Strings_frmDeleteConfirm = SSWeb.HelperClasses.Strings.Client.Popups.frmDeleteConfirm;

#endregion

namespace SSWeb.Client.Popups
{
	public class frmDeleteConfirm : HelperClasses.CustomPage
	{
		#region Controls

		protected ButtonBarIcon btnCancel;
		protected ButtonBarIcon btnDelete;
		protected TextSetting lblConfirm;

		#endregion

		#region Properties, new parameters

		/// <summary>
		/// Client script that raises the same postback as a click on the delete button, with an
		/// empty argument, so page script can start the deletion.
		/// </summary>
		public string DeleteButtonPostbackScript => Page.ClientScript.GetPostBackEventReference(btnDelete, "");

		#region ReportType

		private Reports.ReportTypes _reportType;

		private Reports.ReportTypes ReportType
		{
			get
			{
				// Only "custom" and "favorite", in any letter case, are cached; any other or
				// missing Type leaves Unknown, so the switch runs again on every read.
				if (_reportType == Reports.ReportTypes.Unknown)
				{
					switch ((Request.QueryString["Type"] ?? "").ToLowerInvariant())
					{
						case "custom":
							_reportType = Reports.ReportTypes.Custom;
							break;
						case "favorite":
							_reportType = Reports.ReportTypes.Favorite;
							break;
					}
				}

				return _reportType;
			}
		}

		#endregion

		#region ReportId

		private string _reportId = "";

		private string ReportId
		{
			get
			{
				if (_reportId.Length == 0)
				{
					// A missing ReportId becomes the text "Unknown"; an empty value leaves the
					// cache empty, so the query string is read again next time.
					_reportId = Request.QueryString["ReportId"] ?? "Unknown";
				}

				return _reportId;
			}
		}

		#endregion

		#endregion

		#region Form events

		protected override void OnInit(EventArgs e)
		{
			btnDelete.Click += btnDelete_Click;
			Load += Page_Load;
			base.OnInit(e);
		}

		protected void Page_Load(object sender, EventArgs e)
		{
			Title = GlobalStrings.Message;

			if (!IsPostBack && ReportType == Reports.ReportTypes.Custom)
			{
				InitializeCustomReport();
			}
		}

		#endregion

		#region Delete methods

		private void btnDelete_Click(object sender, EventArgs e)
		{
			var success = false;
			var errorText = "";
			// Only custom reports are deleted; for any other type success stays false and
			// ResultFailure is set to an empty string.
			switch (ReportType)
			{
				case Reports.ReportTypes.Custom:
					success = DeleteCustomReport(out errorText);
					break;
			}

			if (!success)
			{
				ResultFailure = errorText;
				return;
			}

			ScriptManager.RegisterStartupScript(Page, GetType(), "OkWindow", "HandleDeletionSuccess();", true);
		}

		private bool DeleteCustomReport(out string errorText)
		{
			errorText = "";
			try
			{
				// The copy keeps the count from before filtering for the comparison below. For
				// example, 3 reports with one matching guid leave 2 and the user is saved, while 0
				// matches means not found; every entry with the matching guid is dropped.
				var oldCustomReports = new List<CustomReport>(CurrentUser.CustomReports);

				// go though custom report to find the given report id and then rebuild custom reports without it
				var newCustomReports = oldCustomReports.Where(r => r.guid != ReportId).ToList();

				// check to see if report was removed
				if (oldCustomReports.Count == newCustomReports.Count)
				{
					errorText = string.Format(Strings_frmDeleteConfirm.Error_CustomReportDoesNotExist, ReportId);
					return false;
				}

				// if the custom report was actually removed, save the new list
				CurrentUser.CustomReports = newCustomReports;
				CurrentUser.Save();
			}
			catch {
				// Any exception from reading, filtering or saving ends here and gives the generic
				// failure text instead of the exception's message.
				errorText = Strings_frmDeleteConfirm.Error_DeleteFailed;
				return false;
			}

			return true;
		}

		#endregion

		private void InitializeCustomReport()
		{
			var report = GetCustomReport(ReportId);
			if (report == null)
			{
				lblConfirm.Text = string.Format(Strings_frmDeleteConfirm.Error_CustomReportDoesNotExist, ReportId);
				btnDelete.Visible = false;
			}
			else
			{
				lblConfirm.Text = string.Format(Strings_frmDeleteConfirm.CustomDeleteConfirmation, report.name);
			}
		}
	}
}
