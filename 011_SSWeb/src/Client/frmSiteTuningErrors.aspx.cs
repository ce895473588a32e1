/*
 * Lists a site's tuning issues in a SuperHyperGrid, either one row per issue or one row per page
 * with counts by severity, and lets the user search, sort and dismiss them. Query string values
 * give the status, type, group and page-grouping filters. On the first load, and again on each
 * sort change, these values are copied into the TuningErrorMetaData instance from
 * GetLocalInstance, which every handler then reads back. Each handler updates that instance and
 * calls the instance GenerateGrid, which rebuilds the columns and binds a window of rows.
 * GetGridDataSource fetches all issues from the service, filters and optionally groups them in
 * memory, then sorts and pages the result; GetUidsFunc reuses it to resolve checked row ids.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Dynamic.Core;
using System.Web;
using System.Web.Services;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.SiteTuning;
using EvbeDex.Common;
using EvbeDex.HyperControls;
using EvbeDex.MasterPages.V5;
using EvbeDex.Web.Controls;
using EvbeDex.Web.HttpHandlers;
using EvbeDex.Web.WebControls;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.GridData;
using SSWeb.Services;
using SSWeb.UserControls;
using MenuItem = EvbeDex.Web.WebControls.MenuItem;
using System.Web.UI;
using EvbeDex.Web;
using System.Web.UI.WebControls;

namespace SSWeb.Client
{
	/// <summary>
	/// Summary description for frmSiteTuningErrors.
	/// </summary>
	public partial class frmSiteTuningErrors : CustomPage
	{
		/// <summary>
		/// Site Id
		/// </summary>
		int SiteId { get { return CurrentSite.ID; } }

		/// <summary>
		/// Page to search
		/// </summary>
		string SearchPage { get { return Request.QueryString["searchpage"] ?? ""; } }

		/// <summary>
		/// Page status
		/// </summary>
		string Status { get { return Request.QueryString["status"] ?? "All"; } }

		/// <summary>
		/// Page type
		/// </summary>
		string Type { get { return Request.QueryString["type"] ?? "All"; } }

		/// <summary>
		/// Page group
		/// </summary>
		string Group { get { return Request.QueryString["group"] ?? ""; } }

		/// <summary>
		/// Specifies whether or not to group by page
		/// </summary>
		bool GroupByPage { get { return Request.QueryBool("groupbypage") ?? false; } }

		/// <summary>
		/// Session key of the grid, created on first use
		/// </summary>
		public string sessionKey
		{
			get
			{
				// The key lives in the SessionKey hidden field, so it survives postbacks. The
				// first read on a page creates a GUID in "n" format (32 hex digits, no hyphens),
				// and later reads return that same value.
				if (string.IsNullOrEmpty(SessionKey.Value))
					SessionKey.Value = Guid.NewGuid().ToString("n");
				return SessionKey.Value;
			}
		}

		#region Page Events
		protected override void OnInit(EventArgs e)
		{
			((Inner)Master).SetSecondaryTitle(string.Format(GlobalStrings.GridCounter, 0));
			this.hgSiteErrors.SortChanged += HyperGrid_SortChanged;
			this.SearchBar1.DoSearch += searchBar_DoSearch;
			this.SearchBar1.ClearSearch += searchBar_ClearSearch;
			this.hgSiteErrors.RegenerateGrid += hgSiteErrors_RegenerateGrid;
			this.menuItems.Clicked += ActionsMenu_Clicked;
			this.btnGenerateReport.Click += btnGenerateReport_Click;
			Load += Page_Load;
			base.OnInit(e);
		}

		protected void Page_Load(object sender, EventArgs e)
		{
			Title = GlobalStrings.Issues;
			hgSiteErrors.GetUidsFunc = GetUidsFunc;
			((Inner) Master).RegisterSuperHyperGridService();
			contextMenuSiteTuning.CreateContext(hgSiteErrors, ActionsMenu_Clicked, btnEdit);
			CommonCssHandler.RegisterCommonCssFile(this, "Reporting/");
			hgSiteErrors.UseAutoSelect = true;
			lblHelpMessage.Text = GlobalStrings.SiteTuningHelpMessage;
			ShowShareInfo = true;

			// The actions menu, which holds Dismiss, is hidden in page-grouped mode, where one row
			// stands for several issues.
			menuItems.Visible = !GroupByPage;
			
			// On the first request the metadata is filled from the query string. The default sort
			// is descending, on "High" when grouped and on "Page" otherwise; later postbacks reuse
			// whatever the handlers stored.
			if (!IsPostBack)
			{
				var mmd = TuningErrorMetaData.GetLocalInstance();
				mmd.SkinImages = WebPath.VirtualSkinPath + Page.Theme + "/Images/";
				mmd.SiteId = SiteId;
				mmd.SearchQuery = SearchPage;
				mmd.Status = Status;
				mmd.Type = Type;
				mmd.Group = Group;
				mmd.GroupByPage = GroupByPage;

				mmd.SortField = GroupByPage ? "High" : "Page";
				mmd.SortOrder = "desc";

				SearchBar1.TextBox.Text = mmd.SearchQuery;

				// Passing true clears any checked rows left in the grid's internal state.
				GenerateGrid(true, mmd);
			}
			else
			{
				// On postback the stored metadata is used unchanged, so the grid is rebuilt with
				// the last search and sort. Postback event handlers run after Load in the page
				// lifecycle and may rebuild it again.
				var mmd = TuningErrorMetaData.GetLocalInstance();
				GenerateGrid(false, mmd);
			}
		}

		/// <summary>
		/// Handles Sort events from the HyperGrid
		/// </summary>
		/// <param name="sender">the application containing the event.</param>
		/// <param name="args">HyperGrid.SortChangedEventArgs object containing args.SortString which is changed for the grid.</param>
		private void HyperGrid_SortChanged(object sender, HyperGrid.SortChangedEventArgs args)
		{
			var mmd = TuningErrorMetaData.GetLocalInstance();

			// SortString is read as "field order": for example "SiteName asc" gives SortField
			// "SiteName" and SortOrder "asc". A string without a space leaves the previous sort in
			// place.
			var sorts = args.SortString.Split(' ');
			if (sorts.Length >= 2)
			{
				mmd.SortField = sorts[0];
				mmd.SortOrder = sorts[1];
			}

			// The filter fields are taken again from the current query string before Save, so the
			// stored instance holds those filters together with the new sort.
			mmd.SiteId = SiteId;
			mmd.SearchQuery = SearchPage;
			mmd.Status = Status;
			mmd.Type = Type;
			mmd.Group = Group;
			mmd.GroupByPage = GroupByPage;

			mmd.Save(mmd);

			GenerateGrid(false, mmd);
		}



		/// <summary>
		/// Rebuilds from the stored metadata and keeps the checked rows, since only the view is
		/// refreshed.
		/// </summary>
		private void hgSiteErrors_RegenerateGrid(object sender, EventArgs args)
		{
			var mmd = TuningErrorMetaData.GetLocalInstance();
			GenerateGrid(false, mmd);
		}

		/// <summary>
		/// Clear search and filter criteria on our meta data object and refesh the grid.
		/// </summary>
		/// <param name="sender">sender</param>
		/// <param name="e">e</param>
		private void searchBar_ClearSearch(object sender, EventArgs e)
		{
			var mmd = TuningErrorMetaData.GetLocalInstance();
			// A changed query changes which rows exist, so GenerateGrid is told to clear the
			// checked rows.
			mmd.SearchQuery = "";
			GenerateGrid(true, mmd);
		}

		/// <summary>
		/// Set search and filter criteria for our query and refresh the grid. 
		/// </summary>
		/// <param name="sender">sender</param>
		/// <param name="e">e</param>
		private void searchBar_DoSearch(object sender, SearchBarDoSearchEventArgs e)
		{
			var mmd = TuningErrorMetaData.GetLocalInstance();
			// The new query also replaces the row set, so checked rows are cleared here as well.
			mmd.SearchQuery = e.Query;
			GenerateGrid(true, mmd);
		}

		private void ActionsMenu_Clicked(object sender, MenuClickedEventArgs args)
		{
			var value = args.ClickedItem.Value;
			// Only the "Dismiss" value has an action; any other menu value does nothing.
			if (value == "Dismiss")
				Dismiss();
		}

		#endregion

		#region Delete / Dismiss / Export
		private void Dismiss()
		{
			var mmd = TuningErrorMetaData.GetLocalInstance();
			// get our checked rows and do our dismiss action
			var checkedRows = (from id in hgSiteErrors.CheckedRows select int.Parse(id)).ToList();
			// Checked row values are error ids from the ungrouped view. If int.Parse meets a
			// non-numeric value it throws, and then neither the dismissal nor the grid rebuild
			// runs.
			ServiceCommunication.DismissSiteTuningErrors(SiteId, checkedRows);
			// regenerate the grid and clear our checked rows.
			GenerateGrid(true, mmd);
		}

		/// <summary>
		/// Regenerate report, and create a new report from our data.
		/// </summary>
		void btnGenerateReport_Click(object sender, EventArgs e)
		{
			var mmd = TuningErrorMetaData.GetLocalInstance();
			// Refreshes the grid from the stored metadata; checked rows are kept because clearRows
			// is false.
			GenerateGrid(false, mmd);
		}

		#endregion
		#region Page Scraping
		private static string UrlToAlias(string url, ConfigSiteSettings siteSettings)
		{
			// Only an exact string match on the page finds an alias, so a path that differs only
			// in its query part does not match.
			var alias = siteSettings.pageAliasList.FirstOrDefault(p => p.page == url);

			if (alias != null)
			{
				return alias.alias;
			}
			// With no alias the path is URL-decoded for display, so "/my%20page" becomes "/my
			// page".
			return HttpUtility.UrlDecode(url);
		}

		private static string GetLocalPath(string url, bool Alias, ConfigSiteSettings SiteSettings)
		{
			// Empty and root paths are returned without parsing or alias lookup.
			if (url == "" || url == "/")
				return url;
			try
			{
				// An absolute URL is cut down to its path and query, so one with path /a/b and
				// query ?x=1 gives "/a/b?x=1".
				url = Alias ? UrlToAlias(new Uri(url).PathAndQuery, SiteSettings) : new Uri(url).PathAndQuery;
			}
			catch
			{
				// new Uri throws on a relative string. The raw string is then aliased when Alias
				// is set, and otherwise it is returned as it came.
				if (Alias)
					url = UrlToAlias(url, SiteSettings);
			}
			return url;
		}

		public class TuningErrorGridRow
		{
			public int Id { get; set; }
			public string SiteName { get; set; }
			public string SiteLink { get; set; }
			public string Type { get; set; }
			public string Status
			{
				// Reading Status renders Priority and IsDismissed as HTML markup for the grid
				// cell. Assigning it stores nothing but sets Priority to 0.
				get
				{
					return GetPriority(Priority, IsDismissed);
				}
				set
				{
					Priority = 0;
				}
			}
			public bool IsDismissed { get; set; }
			public ErrorPriority Priority { get; set; }
			/// <summary>
			/// High, Medium, Low and Dismissed are filled only in page-grouped mode; issue mode
			/// fills Type, Priority and IsDismissed instead.
			/// </summary>
			public int High { get; set; }
			public int Medium { get; set; }
			public int Low { get; set; }
			public int Dismissed { get; set; }
		}
		#endregion
		#region Utility Functions

		/// <summary>
		/// Returns site priority
		/// </summary>
		static string GetPriority(ErrorPriority errorPriority, bool isDismissed)
		{
			// A dismissed issue shows as Dismissed, whatever its priority.
			if (isDismissed)
				return string.Format("<font color=\"grey\">{0}</font>", GlobalStrings.Dismissed);

			switch (errorPriority)
			{
				case ErrorPriority.Low:
					return string.Format("<span class=\"TuningLow\">{0}</span>", GlobalStrings.Low);
				case ErrorPriority.Medium:
					return string.Format("<span class=\"TuningMedium\">{0}</span>", GlobalStrings.Medium);
				case ErrorPriority.High:
					return string.Format("<span class=\"TuningHigh\">{0}</span>", GlobalStrings.High);
				// Any other priority value renders as a grey None label.
				default:
					return string.Format("<font color=\"grey\">{0}</font>", GlobalStrings.None);
			}
		}

		/// <summary>
		/// Returns true if the issue is a link-based issue, false otherwise.
		/// </summary>
		private static bool IsLink(SiteTuningError error)
		{
			return
				error.errorType == ErrorType.LowValueInternalLinkFrequency ||
				error.errorType == ErrorType.HighBrokenLinkFrequency;
		}

		/// <summary>
		/// Returns true if the issue is a perforamnce issue, false otherwise.
		/// </summary>
		private static bool IsPerformance(SiteTuningError error)
		{
			return
				error.errorType == ErrorType.OnlyAvailableOverHTTPS ||
				error.errorType == ErrorType.PageRequiresAuthentication ||
				error.errorType == ErrorType.ExternalResourceCSS ||
				error.errorType == ErrorType.ExternalResourceJavaScript ||
				error.errorType == ErrorType.ExternalResourceOther ||
				error.errorType == ErrorType.UnminifiedCSS ||
				error.errorType == ErrorType.UnminifiedJavaScript ||
				error.errorType == ErrorType.HighNestedDivStructures ||
				error.errorType == ErrorType.LargePageFileSize;
		}

		/// <summary>
		/// Returns true if the issue is a SEO issue, false otherwise.
		/// </summary>
		private static bool IsSeo(SiteTuningError error)
		{
			// Performance types are never SEO, and every other type except the three listed counts
			// as SEO. As a result, LowValueInternalLinkFrequency matches both the "link" and "seo"
			// groups.
			if (IsPerformance(error))
				return false;
			return
				error.errorType != ErrorType.PageTitleMissing &&
				error.errorType != ErrorType.MetaDescriptionTooLong &&
				error.errorType != ErrorType.HighBrokenLinkFrequency;
		}

		[WebMethod]
		public static List<SiteTuningError> SiteInfoLookup()
		{
			// Returns the service's full list. Filtering and paging are applied afterwards in
			// GetGridDataSource.
			return ServiceCommunication.GetSiteTuningErrors().collections;
		}

		#endregion

		#region GenerateGrid
		public void GenerateGrid(bool clearRows, TuningErrorMetaData mmd)
		{
			try
			{
				// Clearing before the rebuild drops selections that may not exist in the new row
				// set.
				if (clearRows)
					hgSiteErrors.ClearInternalCheckedRows();

				// Passing false makes the static overload fetch and bind data now, instead of only
				// resetting StartRow.
				hgSiteErrors = GenerateGrid(hgSiteErrors, false, sessionKey, mmd);
				((Inner)Master).SetSecondaryTitle(string.Format(GlobalStrings.GridCounter, hgSiteErrors.TotalRows));
			}
			catch
			{
				// An exception from column setup or binding shows the "not started" message
				// instead of a row count.
				ResultFailure = GlobalStrings.SiteTuningNotStarted;
			}
		}

		public static SuperHyperGrid GenerateGrid(SuperHyperGrid superHyperGrid, bool isCallback, string sessionKey, TuningErrorMetaData mmd)
		{
			CreateColumns(superHyperGrid, mmd);

			// Columns[0] is the HGUrlColumn that CreateColumns adds first, so double-clicking a
			// row follows its SiteLink to the page-details page.
			superHyperGrid.DoubleClickUrlColumn = superHyperGrid.Columns[0] as HGUrlColumn;
			superHyperGrid.DoubleClickCallback = "PageDetails";
			superHyperGrid.SortString = mmd.GetSortString();
			superHyperGrid.SessionKey = sessionKey;
			// Concatenating a type with a string gives the type's full name followed by
			// ".GetData".
			superHyperGrid.WebService = typeof(svcLocalGrid) + ".GetData";

			// On a callback only StartRow is reset; nothing is fetched or bound here.
			if (isCallback)
				superHyperGrid.StartRow = 0;
			else
			{
				// The fetched window spans 50 rows above and 75 below the visible row. For
				// example, VisibleRow 20 gives startRow -30, which is clamped to 0, and endRow 95.
				var startRow = superHyperGrid.VisibleRow - 50;
				var endRow = superHyperGrid.VisibleRow + 75;

				if (startRow < 0)
				{
					startRow = 0;
				}

				// populate the datagrid with the correct data
				int totalRows;
				long lastUpdate;
				superHyperGrid.DataSource = GetGridDataSource(sessionKey, out totalRows, out lastUpdate, startRow, endRow, mmd);
				// always store the dirtyKey as a string
				superHyperGrid.dirtyKey = lastUpdate.ToString();
				superHyperGrid.WebServiceKey = "frmSiteTuningErrors";
				superHyperGrid.StartRow = startRow;
				// TotalRows is the filtered count before paging, which the instance GenerateGrid
				// shows in the title.
				superHyperGrid.TotalRows = totalRows;
				superHyperGrid.DataBind();
			}
			return superHyperGrid;
		}

		private static bool GroupVisible(bool visible, TuningErrorMetaData mmd)
		{
			// Returns true exactly when visible equals GroupByPage. The count columns pass true,
			// so they appear only in page-grouped mode.
			if (mmd.GroupByPage && visible) return true;
			if (!mmd.GroupByPage && !visible) return true;
			return false;
		}
		private static void CreateColumns(SuperHyperGrid superHyperGrid, TuningErrorMetaData mmd)
		{
			// The column list is replaced on every call, which keeps the URL column at index 0 and
			// the checkbox column at index 1.
			superHyperGrid.Columns = new List<HGDataColumn>
			{
				new HGUrlColumn("SiteLink", WebPath.VirtualAppPath + "Client/frmPageDetails.aspx?url={0}&t=sitetuning"),
				new HGCheckBoxColumn("id"),
			};

			// Format standard columns
			superHyperGrid.AddColumn(new HGDataColumn("SiteName", GlobalStrings.Page)
			{
				LockedWidth = false,
				MaxWidth = Unit.Pixel(430),
				MinWidth = Unit.Pixel(130),
				AutoSort = "SiteName"
			}).EnableSorting("SiteName asc", "SiteName desc");

			// The Type column is shown only when the type filter is "All"; with one type chosen,
			// every row would hold the same value.
			superHyperGrid.AddColumn(new HGDataColumn("Type", GlobalStrings.Type)
			{
				LockedWidth = false,
				MaxWidth = Unit.Pixel(130),
				MinWidth = Unit.Pixel(130),
				AutoSort = "Type",
				Visible = mmd.Type == "All"
			}).EnableSorting("Type asc", "Type desc");
			// The Severity column follows the same rule and is shown only when the status filter
			// is "All".
			superHyperGrid.AddColumn(new HGNumberColumn("Status", GlobalStrings.Severity)
			{
				LockedWidth = true,
				MaxWidth = Unit.Pixel(55),
				MinWidth = Unit.Pixel(55),
				AutoSort = "Status",
				Visible = mmd.Status == "All",
				HorizontalAlign = HorizontalAlign.Center,
			}).EnableSorting("Status asc", "Status desc");
			superHyperGrid.AddColumn(new HGNumberColumn("High", GlobalStrings.High)
			{
				LockedWidth = true,
				MaxWidth = Unit.Pixel(90),
				MinWidth = Unit.Pixel(90),
				AutoSort = "High",
				Visible = GroupVisible(true, mmd),
				HorizontalAlign = HorizontalAlign.Center,
			}).EnableSorting("High asc", "High desc");
			superHyperGrid.AddColumn(new HGNumberColumn("Medium", GlobalStrings.Medium)
			{
				LockedWidth = true,
				MaxWidth = Unit.Pixel(90),
				MinWidth = Unit.Pixel(90),
				AutoSort = "Medium",
				Visible = GroupVisible(true, mmd),
				HorizontalAlign = HorizontalAlign.Center,
			}).EnableSorting("Medium asc", "Medium desc");
			superHyperGrid.AddColumn(new HGNumberColumn("Low", GlobalStrings.Low)
			{
				LockedWidth = true,
				MaxWidth = Unit.Pixel(90),
				MinWidth = Unit.Pixel(90),
				AutoSort = "Low",
				Visible = GroupVisible(true, mmd),
				HorizontalAlign = HorizontalAlign.Center,
			}).EnableSorting("Low asc", "Low desc");
			superHyperGrid.AddColumn(new HGNumberColumn("Dismissed", GlobalStrings.Dismissed)
			{
				LockedWidth = true,
				MaxWidth = Unit.Pixel(90),
				MinWidth = Unit.Pixel(90),
				AutoSort = "Dismissed",
				Visible = GroupVisible(true, mmd),
				HorizontalAlign = HorizontalAlign.Center,
			}).EnableSorting("Dismissed asc", "Dismissed desc");
		}

		public static List<TuningErrorGridRow> GetGridDataSource(string sessionKey, out int virtualCount, out long lastUpdate, int startRow, int endRow, TuningErrorMetaData mmd)
		{
			try
			{
				// lastUpdate is assigned first so the out parameter is set on every path. It is
				// set again after paging, and in the catch.
				lastUpdate = DateTime.UtcNow.Ticks;
				var errors = SiteInfoLookup();
				// The site settings supply the alias list that GetLocalPath uses for both the
				// search match and the displayed page name.
				var SiteSettings = ConfigSiteSettings.GetOne(mmd.SiteId);

				IEnumerable<TuningErrorGridRow> visibleRows;
				// Page mode keeps dismissed issues when Status is "All" or "Dismissed". It then
				// groups issues by their display path, so URLs that share an alias fall into one
				// row.
				if (mmd.GroupByPage)
				{
					visibleRows = from error in errors
								  where
									  (mmd.SearchQuery == "" || GetLocalPath(error.url, true, SiteSettings).ToLower().Contains(mmd.SearchQuery.ToLower()))
									  && (error.isDismissed == false || mmd.Status == "All" || mmd.Status == "Dismissed")
									  && (mmd.Status == "All" || mmd.Status == "Dismissed" && error.isDismissed || mmd.Status == "High" && error.errorPriority == ErrorPriority.High || mmd.Status == "Medium" && error.errorPriority == ErrorPriority.Medium || mmd.Status == "Low" && error.errorPriority == ErrorPriority.Low)
									  && (mmd.Type == "All" || mmd.Type == error.errorType.ToString())
									  && (mmd.Group == "" || (mmd.Group == "link" && IsLink(error)) || (mmd.Group == "performance" && IsPerformance(error)) || (mmd.Group == "seo" && IsSeo(error)))
								  select new
								  {
									  Id = error.id,
									  SiteName = GetLocalPath(error.url, true, SiteSettings),
									  SiteLink = GetLocalPath(error.url, false, SiteSettings),
									  isDismissed = error.isDismissed,
									  errorPriority = error.errorPriority
								  }
								  into group1
								  group group1 by group1.SiteName
								  into errorgroup
								  select new TuningErrorGridRow
								  {
									  // Each page row takes the Id of its first issue and the
									  // first non-empty SiteLink. Open issues are counted by
									  // priority and dismissed ones separately: with Status "All",
									  // two open High issues and one dismissed High issue give
									  // High 2 and Dismissed 1.
									  Id = errorgroup.FirstOrDefault().Id,
									  SiteName = errorgroup.Key,
									  SiteLink = errorgroup.FirstOrDefault(p => p.SiteLink != "").SiteLink,
									  High = errorgroup.Count(p => p.errorPriority == ErrorPriority.High && p.isDismissed == false),
									  Medium = errorgroup.Count(p => p.errorPriority == ErrorPriority.Medium && p.isDismissed == false),
									  Low = errorgroup.Count(p => p.errorPriority == ErrorPriority.Low && p.isDismissed == false),
									  Dismissed = errorgroup.Count(p => p.isDismissed),
								  };
				}
				else
				{
					// Issue mode drops every dismissed issue, so a Status of "Dismissed" matches
					// no rows here.
					visibleRows = from error in errors
								  where

									  (mmd.SearchQuery == "" || GetLocalPath(error.url, true, SiteSettings).ToLower().Contains(mmd.SearchQuery.ToLower()))
									  && error.isDismissed == false
									  && (mmd.Status == "All" || mmd.Status == "High" && error.errorPriority == ErrorPriority.High || mmd.Status == "Medium" && error.errorPriority == ErrorPriority.Medium || mmd.Status == "Low" && error.errorPriority == ErrorPriority.Low)
									  && (mmd.Type == "All" || mmd.Type == error.errorType.ToString())
									  && (mmd.Group == "" || (mmd.Group == "link" && IsLink(error)) || (mmd.Group == "performance" && IsPerformance(error)) || (mmd.Group == "seo" && IsSeo(error)))

								  select new TuningErrorGridRow
								  {
									  // Each row's Type text is the global resource named
									  // "~SiteTuning_" followed by the enum name.
									  Id = error.id,
									  SiteName = GetLocalPath(error.url, true, SiteSettings),
									  SiteLink = GetLocalPath(error.url, false, SiteSettings),
									  Type = ResourceManager.GetGlobalResourceString("~SiteTuning_" + error.errorType),
									  Priority = error.errorPriority,
									  IsDismissed = error.isDismissed
								  };
				}

				// Materializing once lets the count and the sort work on one array, instead of
				// running the filter query twice.
				var tuningErrorGridRows = visibleRows as TuningErrorGridRow[] ?? visibleRows.ToArray();
				virtualCount = tuningErrorGridRows.Count();
				// Sorting happens before paging, so the window holds the right rows of the whole
				// ordered list. Example: VisibleRow 100 gives startRow 50 and endRow 175, so Take keeps
				// at most 125 rows.
				// The sort string is parsed at run time by System.Linq.Dynamic, so the field it
				// names must be a property of TuningErrorGridRow. An unknown field throws, and the
				// catch then returns null with a count of zero.
				visibleRows = tuningErrorGridRows.AsQueryable().OrderBy(mmd.GetSortString(), new object[]{}).Skip(startRow).Take(endRow - startRow).ToArray();
				lastUpdate = DateTime.UtcNow.Ticks;

				return visibleRows.ToList();
			}
			catch
			{
				// On failure the grid receives no rows and a zero count.
				virtualCount = 0;
				lastUpdate = DateTime.UtcNow.Ticks;
				return null;
			}
		}

		private List<string> GetUidsFunc(string start, string end, bool all)
		{
			int vc;
			long lu;
			// All filtered rows are fetched, from 0 to int.MaxValue, with the stored sort, so the
			// ids come in the order the grid shows them.
			var rows = GetGridDataSource(sessionKey, out vc, out lu, 0, int.MaxValue, TuningErrorMetaData.GetLocalInstance());
			if (rows == null)
				return new List<string>();
			if (all)
				return rows.Select(p => p.Id.ToString()).ToList();

			// Collects ids from start through end, inclusive, in grid order: with order 7, 3, 9,
			// 4, start "3" and end "9" give ["3","9"]. If start is never found, or end comes
			// before start, the list is empty. If end is missing, collection runs to the last row.
			var include = false;
			var uids = new List<string>();
			foreach (var uid in rows.Select(d => d.Id.ToString()))
			{
				if (uid == start)
					include = true;
				if (include)
					uids.Add(uid);
				if (uid == end)
					break;
			}
			return uids;
		}
		#endregion
	}
}
