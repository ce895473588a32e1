/*
 * Lists the current user's favourite reports in a sortable grid and lets the user delete the
 * checked ones. Page_Load rebuilds the grid columns on every request but binds data only on the
 * first load. After that, the sort-change and delete handlers rebind the grid. Deleting rewrites
 * the user's FavoriteReports list, saves the user, rebinds, and asks the parent frame to reload
 * its menu section so the tree stops showing the removed favourites.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using RalveLia.Config;
using EvbeDex.HyperControls;
using EvbeDex.Web.Controls;
using SSWeb.HelperClasses;
using System.Web.UI.WebControls;

namespace SSWeb.Client
{
	public class frmFavoriteReports : CustomPage
	{
		protected ButtonBarIcon btnNew;
		protected ButtonBarEditIcon EditButton;
		protected ButtonBarDeleteIcon DeleteButton;
		protected UpdatePanel GridUpdatePanel;
		protected HyperGrid HyperGrid1;

		/// <summary>
		/// Handlers are attached during init so they are in place before the grid and button raise
		/// their postback events, which ASP.NET fires after Load.
		/// </summary>
		protected override void OnInit(EventArgs e)
		{
			base.OnInit(e);

			DeleteButton.Click += DeleteButtonOnClick;
			HyperGrid1.SortChanged += HyperGrid1OnSortChanged;
		}

		private void HyperGrid1OnSortChanged(object sender, HyperGrid.SortChangedEventArgs args)
		{
			BindGrid();
		}

		private void DeleteButtonOnClick(object sender, EventArgs eventArgs)
		{
			// CheckedRows holds the checkbox column's "ID" values, which are report guids, and
			// each deletion saves the user separately.
			foreach (string row in HyperGrid1.CheckedRows)
				DeleteFavoriteReport(row);

			BindGrid();
			// The script is guarded with if(parent.UpdateSection), so the page does nothing extra
			// when it is not hosted inside the frame that defines that function.
			ScriptManager.RegisterStartupScript(this,
			                                    GetType(), "refreshTree",
			                                    "if(parent.UpdateSection) parent.UpdateSection('reload');",
			                                    true);
		}

		/// <summary>
		/// Returns false when no favourite has this guid or when anything throws, and true only
		/// after the shortened list has been saved.
		/// </summary>
		private bool DeleteFavoriteReport(string ReportId)
		{
			try
			{
				var reports = new List<FavoriteReportRequest>(CurrentUser.FavoriteReports);
				var otherReports = new List<FavoriteReportRequest>();

				foreach (var report in reports)
				{
					if (report.guid != ReportId)
						otherReports.Add(report);
				}

				// Equal counts mean nothing matched, so the user is left unsaved.
				if (reports.Count == otherReports.Count)
					return false;

				CurrentUser.FavoriteReports = otherReports;
				CurrentUser.Save();
			}
			catch
			{
				return false;
			}
			return true;
		}

		protected void Page_Load(object sender, EventArgs e)
		{
			Title = GlobalStrings.FavoriteReports;

			// Columns are built in code, so they must be recreated on each request. Data is bound
			// only on first load because postbacks rebind through the handlers.
			SetupGrid();

			if (!IsPostBack)
				BindGrid();

			// Only the presence of "saved" matters, not its value.
			if (Request.QueryString["saved"] != null)
				ScriptManager.RegisterStartupScript(Page, GetType(), "ReloadMenu", "parent.UpdateSection('reload');",
				                                    true);
		}

		private void BindGrid()
		{
			// Setup the sort arrow images
			HyperGrid1.SortDownImg = SkinImages + @"Misc/down.gif";
			HyperGrid1.SortUpImg = SkinImages + @"Misc/up.gif";

			var reports = new List<FavoriteReportRequest>(CurrentUser.FavoriteReports);

			// Transform the reports to something that the grid can deal with
			var gridDataSource = from frr in reports
			                     select new IdNamePair<string, string>(frr.guid, frr.friendlyName);

			// Figure out which sort to use
			if (HyperGrid1.SortString.IsNullOrEmpty())
				HyperGrid1.SortString = "displayname asc";

			// Any sort string other than the two below leaves the reports in their stored order.
			switch (HyperGrid1.SortString.ToLowerInvariant())
			{
				case "displayname asc":
					gridDataSource = gridDataSource.OrderBy(i => i.DisplayName);
					break;

				case "displayname desc":
					gridDataSource = gridDataSource.OrderByDescending(i => i.DisplayName);
					break;
			}

			HyperGrid1.DataSource = gridDataSource;
			HyperGrid1.DataBind();
		}

		private void SetupGrid()
		{
			HyperGrid1.Columns.Clear();

			HyperGrid1.AddColumn(new HGCheckBoxColumn("ID"));
			HyperGrid1.AddColumn(new HGDataColumn("DisplayName", GlobalStrings.Name)).
				EnableSorting("displayname asc", "displayname desc");
			HyperGrid1.AddColumn(new HGUrlColumn("ID", "frmFavoriteReport.aspx?FavoriteReportId={0}"));

			// The last column added is the URL column, so double-clicking a row opens
			// frmFavoriteReport.aspx?FavoriteReportId=<guid>. The Edit button runs the same
			// client-side double-click on the selected row.
			HyperGrid1.DoubleClickUrlColumn = (HGUrlColumn) HyperGrid1.LastColumn;
			EditButton.ClientSideScriptOnClick = HyperGrid1.ClientID + ".DoubleClick(" + HyperGrid1.ClientID + ".selected);";
		}
	}
}
