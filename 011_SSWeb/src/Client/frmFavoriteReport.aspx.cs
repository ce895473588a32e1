/*
 * Lets the current user create or edit a saved favorite report: if FavoriteReportId is present in
 * the query string the page is in edit mode, and if it is absent the page is in add mode. On the
 * first request the page fills its drop-down lists from the report configuration, the site's SEO
 * settings and the user's settings. In edit mode SetValues then selects the stored values; in add
 * mode, choosing a report in ddReport posts back and UpdateSelection rebuilds the options for that
 * report. Saving copies the control values into a FavoriteReportRequest, appends it to
 * CurrentUser.FavoriteReports when new, persists with CurrentUser.Save and redirects to the list
 * page. The lazily cached FavoriteReport and Collection properties carry the favorite and its SEO
 * collection between these methods within one request.
 */
using System;
using System.Data;
using System.Configuration;
using System.Linq;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using RalveLia.Config;
using RalveLia.Config.V3;
using RalveLia.Config.Remoting.Interfaces; using RalveLia.Config.Remoting.POCO;
using RalveLia.Data;
using EvbeDex.Common;
using EvbeDex.HyperControls;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.Utility;
using SSWeb.HelperClasses.Reports;


namespace SSWeb.Client
{
    public partial class frmFavoriteReport : CustomPage
    {
        /// <summary>
        /// Reads the id of the favorite being edited from the query string once per request and
        /// caches it. An absent key yields "", so callers always get a non-null string.
        /// </summary>
        public string FavoriteReportId
        {
            get
            {
                if (_favoriteReportId == null)
                {
                    _favoriteReportId = Request.QueryString["FavoriteReportId"] ?? "";
                }

                return _favoriteReportId;
            }
        }
		/// <summary>
		/// The report the page works on. In add mode it is the report chosen in ddReport; otherwise
		/// it is the reportId stored in the saved favorite. Outside add mode it goes through
		/// FavoriteReport, so the favorite must exist.
		/// </summary>
		public string theReportId
        {
            get
            {
                if (IsAddMode)
                    return ddReport.SelectedValue;
                else
                    return FavoriteReport.reportId;
            }
        }
        /// <summary>
        /// Add mode depends on the key being absent, not empty: "?FavoriteReportId=" gives an empty
        /// string rather than null and therefore counts as edit mode.
        /// </summary>
        public bool IsAddMode
        {
            get { return Request.QueryString["FavoriteReportId"] == null; }
        }
        /// <summary>
        /// Looks the favorite up through GetFavoriteReport on first use and caches it for the
        /// request. A null result leaves the cache empty, so every later access repeats the lookup.
        /// In edit mode Page_Load checks for null first and stops there when the favorite is
        /// missing.
        /// </summary>
        private FavoriteReportRequest FavoriteReport
        {
            get
            {
                if (_favoriteReport == null)
                    _favoriteReport = GetFavoriteReport(this.FavoriteReportId);

                return _favoriteReport;
            }
        }
        /// <summary>
        /// New favorites are always report items (SaveNew sets that type), so add mode answers true
        /// without reading a favorite. Otherwise the stored type is compared case-insensitively, so
        /// "ReportItem" and "reportitem" both match.
        /// </summary>
        private bool IsReportItem
        {
            get
            {
                if (IsAddMode) return true;

                return FavoriteReport.reportType.ToLowerInvariant() == "reportitem";
            }
        }
        /// <summary>
        /// Counterpart of IsReportItem for interactive favorites. A stored type that is neither
        /// leaves both properties false, and InitializeControls then fills nothing.
        /// </summary>
        private bool IsInteractiveReport
        {
            get
            {
                if (IsAddMode) return false;

                return FavoriteReport.reportType.ToLowerInvariant() == "interactive";
            }
        }
        /// <summary>
        /// In add mode, each access re-reads the collection picked in lstSeoCollection and
        /// overwrites the cache when a guid matches, so the value follows the user's selection.
        /// When nothing is cached yet, it falls back to the collection whose guid the saved
        /// favorite holds; once found, that result stays cached for the request.
        /// </summary>
        public SeoCollection Collection
        {
            get
            {
                if (IsAddMode)
                {
                    var tmpCol = SiteSeoSettings.collections.Where(c => c.guid == lstSeoCollection.SelectedValue).ToArray();
                    if (tmpCol.Length > 0) 
                        _collection = tmpCol[0];
                }
                if (_collection == null)
                {
                    var tmpCol = SiteSeoSettings.collections.Where(c => c.guid == FavoriteReport.seoCollectionGuid).ToArray();
                    if (tmpCol.Length > 0) _collection = tmpCol[0];
                }
                return _collection;
            }
        }


        /// <summary>
        /// Cache behind Collection; stays null while no collection in SiteSeoSettings matches.
        /// </summary>
        public SeoCollection _collection;
        private FavoriteReportRequest _favoriteReport;
        private string _favoriteReportId;


        /// <summary>
        /// Handlers are attached on every request, before base.OnInit, so they are in place for
        /// postback events such as ddReport changes and button clicks.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            btnCancel.Click += new EventHandler(btnCancel_Click);
            btnSave.Click += new EventHandler(btnSave_Click);
            this.Load += new EventHandler(Page_Load);
            // Changing the report in add mode posts back and rebuilds the option lists for the
            // newly chosen report.
            ddReport.SelectedIndexChanged += new EventHandler(ddReport_SelectedIndexChanged);

            base.OnInit(e);
        }


        #region Event Handlers
        private void ddReport_SelectedIndexChanged(object sender, EventArgs e)
        {
            UpdateSelection();
        }

        /// <summary>
        /// Controls are filled only on the first request. On postbacks the page leaves their
        /// contents alone, and only the event handlers change them.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            if (!IsPostBack)
            {
                if (IsAddMode)
                {
                    #region Add Mode

                    // Change the GUI to support the "AddMode", i.e. hide all controls for real report existing
                    foreach (TableRow thisRow in tblReportItem.Rows)
                    {
                        // Hides every row of the report-item table. The following lines turn back
                        // on only the report picker and the name box, and later calls decide the
                        // rest.
                        thisRow.Visible = false;
                    }

                    ddReport.Visible = true;
                    txtName.Visible = true;
                    tblInteractive.Visible = false;

                    // Order matters here. The collection list is filled before anything reads
                    // Collection, and ddReport is filled before InitializeControls reads
                    // theReportId from it. UpdateSelection runs last to reset the controls and
                    // show the ones the selected report needs.
                    FillSeoCollectionList();
                    FillReportsList();
                    InitializeControls();
                    UpdateSelection();
                    
                    #endregion
                }
                else
                {
                    // We are not in AddMode, which means it is an existing favorite report
                    if (FavoriteReport == null)
                    {
                        // Trying to process a favorite report that can't be found in the current user's favorite reports
                        HandleReportNotFound();
                    }
                    else
                    {
                        // The lists must be filled first, because SetValues selects the saved
                        // values among the items these calls add.
                        InitializeControls();
                        SetValues();
                    }
                }
            }
        }
        #endregion


        #region Utility Functions & Methods
        /// <summary>
        /// Updates the GUI to show/hide/populate controls accordingly based off the currently selected report.
        /// </summary>
        private void UpdateSelection()
        {
            // Reset all visible controls to hidden
            ShowHideAll(false);

            // Reads ddReport directly, so the result reflects the report the user just picked, not
            // a saved favorite.
            string reportId = ddReport.SelectedValue;
            SetReportItem(reportId);
        }
        /// <summary>
        /// Shows/Hides all controls; lstSeoCollection is only shown in add mode
        /// </summary>
        private void ShowHideAll(bool visible)
        {
            // lstRows and lstFilterSet are not touched here; SetReportItem makes them visible
            // again afterwards through ShowInputsHideLabels.
            lstDateRange.Visible = visible;
            lstSort.Visible = visible;
            lstChart.Visible = visible;
            lstValue1.Visible = visible;
            lstValue2.Visible = visible;
            lstSpiderFilter.Visible = visible;
            lstGroupBy.Visible = visible;
            // Even when visible is true, the collection picker stays hidden outside add mode,
            // because SaveFavorite_ReportItem writes seoCollectionGuid only when creating a
            // favorite.
            lstSeoCollection.Visible = visible && IsAddMode;
            lstSeoCompetitor.Visible = visible;
            lstSeoSearchEngine.Visible = visible;
            lstSeoKeyword.Visible = visible;
        }
        /// <summary>
        /// Makes all labels visible and all inputs hidden
        /// </summary>
        private void ShowLabelsHideInputs()
        {
            // Both helpers set the same eleven controls, so the second call decides the outcome
            // and all of them end up hidden.
            SetLabelVisibility(true);
            SetInputVisibility(false);
        }
        /// <summary>
        /// Path to show all input controls and hides the labels that show the current non-editable settings.
        /// </summary>
        private void ShowInputsHideLabels()
        {
            // As with ShowLabelsHideInputs, the second call wins, so all eleven controls end up
            // visible. SetReportItem then hides the ones the selected report does not use.
            SetLabelVisibility(false);
            SetInputVisibility(true);
        }
        /// <summary>
        /// Sets all input controls to visible or hidden based on the passed boolean
        /// </summary>
        private void SetLabelVisibility(bool visible)
        {
            // Sets exactly the same controls as SetInputVisibility.
            lstRows.Visible = visible;
            lstSort.Visible = visible;
            lstDateRange.Visible = visible;
            lstChart.Visible = visible;
            lstValue1.Visible = visible;
            lstValue2.Visible = visible;
            lstFilterSet.Visible = visible;
            lstGroupBy.Visible = visible;
            lstSeoSearchEngine.Visible = visible;
            lstSeoCompetitor.Visible = visible;
            lstSeoKeyword.Visible = visible;
        }
        /// <summary>
        /// Sets all label controls to visible or hidden based on the passed boolean
        /// </summary>
        private void SetInputVisibility(bool visible)
        {
            lstRows.Visible = visible;
            lstDateRange.Visible = visible;
            lstSort.Visible = visible;
            lstChart.Visible = visible;
            lstValue1.Visible = visible;
            lstValue2.Visible = visible;
            lstFilterSet.Visible = visible;
            lstGroupBy.Visible = visible;
            lstSeoSearchEngine.Visible = visible;
            lstSeoCompetitor.Visible = visible;
            lstSeoKeyword.Visible = visible;
        }
        /// <summary>
        /// Fills in the SEO Collection drop down list
        /// </summary>
        private void FillSeoCollectionList()
        {
            // Cleared first so a repeated call does not duplicate entries. Each item shows the
            // collection name and carries its guid, which Collection and SaveFavorite_ReportItem
            // match against.
            lstSeoCollection.Items.Clear();

            // Check for seo collections
            foreach (SeoCollection col in SiteSeoSettings.collections)
            {
                lstSeoCollection.Items.Add(new ListItem(col.name, col.guid));
            }
        }
        /// <summary>
        /// Sets the possible sort options used to display the data in the specified ReportItem
        /// </summary>
        private void SetSortByList(string reportId, string selectedValue)
        {
            // Only report items have sort options here, so this overload fixes the type to
            // "ReportItem".
            SetSortByList("ReportItem", reportId, selectedValue);
        }
        /// <summary>
        /// Sets the possible options that can be charted for the specified report if any, and sets a default chart/values for the chart
        /// </summary>
        private void SetChartLists(string reportType, string reportId, string selectedChartType, string selectedValue1, string selectedValue2)
        {

            // Whether the report is an SEO report is passed to CheckIfGenerateChart along with the
            // current user. When that returns false, the lists keep whatever items they had and
            // are only hidden.
            var seoReport = SeoReportHelper.IsSeoReport(reportId);

            var generateChart = ReportRenderItem.CheckIfGenerateChart(CurrentUser, seoReport, reportId);

            // Exit if no chart should be generated for the given report
            if (!generateChart)
            {
                lstChart.Visible = false;
                lstValue1.Visible = false;
                lstValue2.Visible = false;
                return;
            }

            lstChart.Items.Clear();
            lstValue1.Items.Clear();
            lstValue2.Items.Clear();

            string chartRenderEngine = "";

            // Now fill in the possible options
            lstValue1.Items.Add(new ListItem(GlobalStrings.None, ""));
            // Both value lists start with a "none" entry whose value is "". The visibility checks
            // below count this entry, so a list with one item has no chartable column.
            lstValue2.Items.Add(new ListItem(GlobalStrings.None, ""));
            switch (reportType)
            {
                case "ReportItem":
                    #region Setting the controls up for a report item

                    ReportItem reportItem = Global.ReportConfig.GetReportItem(reportId);
                    chartRenderEngine = reportItem.ChartRenderEngine;

                    // Only the "DEFAULT" render engine offers a choice of chart type. For any
                    // other engine lstChart stays empty and is hidden below.
                    if (reportItem.ChartRenderEngine == "DEFAULT")
                    {
                        #region Set up the chart type options

                        // Add the appropriate chart types
                        lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_Bar3D, "BAR3D"));
                        lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_BarFlat, "BAR"));
                        lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_Line3D, "LINE3D"));
                        lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_LineFlat, "LINE"));
                        lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_Pie3D, "PIE3D"));
                        lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_PieFlat, "PIE"));


                        // Set the report item's chart, if there is one
                        if (reportItem.ChartRenderInfo != "")
                            SetListValue(lstChart.DropDownList, reportItem.ChartRenderInfo);

                        #endregion
                    }

                    // When no values are passed in, the report's own ChartYColumns supply them.
                    // Example: "Hits, Visits" splits into "hits" and "visits". An empty string
                    // gives one empty entry, so value1 becomes "" and value2 stays "".
                    if (selectedValue1.Length == 0 && selectedValue2.Length == 0)
                    {
                        #region If nothing passed for the chart values, use the defaults from the report item itself

                        string[] parameterVals = reportItem.ChartYColumns.Split(',');
                        if (parameterVals.Length >= 1)
                            selectedValue1 = parameterVals[0].Trim().ToLower(System.Globalization.CultureInfo.InvariantCulture);
                        if (parameterVals.Length >= 2)
                            selectedValue2 = parameterVals[1].Trim().ToLower(System.Globalization.CultureInfo.InvariantCulture);
                        #endregion
                    }

                    #region Set up the possible values for the chart based on what columns can be charted in the report
                    // Each chartable column is offered in both value lists. Its title comes from
                    // the resource "@ReportHeader_" plus HeaderResourceID, or plus ColumnID when
                    // HeaderResourceID is empty, with "<br>" replaced by a space. The value is the
                    // lowercased ColumnID, so it matches the lowercased defaults above.
                    foreach (TableColumn tc in reportItem.TableColumns)
                    {
                        if (tc.CanChart)
                        {
                            string chartTitle = "";

                            if (tc.HeaderResourceID != "")
                            {
                                chartTitle = ResourceManager.GetGlobalResourceString("@ReportHeader_" + tc.HeaderResourceID);
                            }
                            else
                            {
                                chartTitle = ResourceManager.GetGlobalResourceString("@ReportHeader_" + tc.ColumnID);
                            }
                            lstValue1.Items.Add(new ListItem(chartTitle.Replace("<br>", " "), tc.ColumnID.ToLower(System.Globalization.CultureInfo.InvariantCulture)));
                            lstValue2.Items.Add(new ListItem(chartTitle.Replace("<br>", " "), tc.ColumnID.ToLower(System.Globalization.CultureInfo.InvariantCulture)));
                        }
                    }
                    SetListValue(lstChart.DropDownList, selectedChartType);
                    SetListValue(lstValue1.DropDownList, selectedValue1);
                    SetListValue(lstValue2.DropDownList, selectedValue2);
                    #endregion

                    #endregion
                    break;
            }

            // Two reports never show chart controls. For every other report, lstChart needs chart
            // types and at least one chartable column, while lstValue2 needs two chartable columns
            // plus the DEFAULT engine. Example: with one chartable column, lstValue1 has two items
            // and is shown, while lstValue2 has two items and stays hidden.
            switch (reportId.Trim().ToLowerInvariant())
            {
                case "pages_notindexed":
                case "pages_indexed_nothitbypeople":
                    lstChart.Visible = false;
                    lstValue1.Visible = false;
                    lstValue2.Visible = false;
                    break;
                default:
                    lstChart.Visible = lstChart.Items.Count > 1 && lstValue1.Items.Count > 1;
                    lstValue1.Visible = lstValue1.Items.Count > 1;
                    lstValue2.Visible = lstValue2.Items.Count > 2 && chartRenderEngine == "DEFAULT";
                    break;
            }
        }
        /// <summary>
        /// Sets the possible sort options used to display the data in various reports
        /// </summary>
        private void SetSortByList(string reportType, string reportId, string selectedValue)
        {
            // Rebuilt from scratch on each call, so switching reports in add mode does not leave
            // the previous report's sort columns behind.
            lstSort.Items.Clear();

            switch (reportType)
            {
                case "ReportItem":
                    ReportItem reportItem = Global.ReportConfig.GetReportItem(reportId);
                    foreach (TableColumn tc in reportItem.TableColumns)
                    {
                        // Only columns with a sort string are sortable. The option value is that
                        // string lowercased, and callers pass the selection already lowercased so
                        // it can match.
                        if (!string.IsNullOrEmpty(tc.SortString))
                        {
                            string colTitle = "";

                            if (tc.HeaderResourceID != "")
                            {
                                colTitle = ResourceManager.GetGlobalResourceString("@ReportHeader_" + tc.HeaderResourceID);
                            }
                            else
                            {
                                colTitle = ResourceManager.GetGlobalResourceString("@ReportHeader_" + tc.ColumnID);
                            }

                            this.lstSort.Items.Add(new ListItem(colTitle.Replace("<br>", " "), tc.SortString.ToLower(System.Globalization.CultureInfo.InvariantCulture)));
                        }
                    }
                    break;
            }

            // With no sortable column the list is hidden and no selection is attempted.
            if (this.lstSort.Items.Count > 0)
            {
                this.lstSort.Visible = true;
                SetListValue(this.lstSort.DropDownList, selectedValue);
            }
            else
            {
                this.lstSort.Visible = false;
            }

        }
        /// <summary>
        /// Remembers the name the page last filled in automatically. It is kept in view state so
        /// the comparison in SetReportItem still works after a postback, and it reads "" when
        /// nothing has been stored yet.
        /// </summary>
        private string ViewState_FriendlyName
        {
            get { return (string)ViewState["--friendlyName--"] ?? ""; }
            set { ViewState["--friendlyName--"] = value; }
        }
        private void SetReportItem(string reportId)
        {
            // Starts with every option shown; the steps below hide what the selected report does
            // not use.
            ShowInputsHideLabels();

            // Fill in the GUI- for Sort, FilterSets, & Chart lists
            ReportItem ri = Global.ReportConfig.GetReportItem(reportId);
            // DefaultSort is lowercased because the sort options' values are lowercased.
            string reportItemId = ri.DefaultSort.ToLowerInvariant();
            SetSortByList(reportId, reportItemId);

            // Fill out any chart lists
            SetChartLists("ReportItem", reportId, "", "", "");
            // The name box is overwritten only while it still holds the name filled in last time,
            // so a name the user typed survives a report change. Example: on first load "" equals
            // "", so the report title is filled in and stored. After the user types "My traffic",
            // the two values differ and the typed name stays.
            if (this.txtName.Text == this.ViewState_FriendlyName)
            {
                // Titles beginning with "@" are resource keys resolved through GlobalString; any
                // other title is used as it is.
                this.txtName.Text = ri.TitleResourceName.StartsWith("@") ? GlobalString(ri.TitleResourceName) : ri.TitleResourceName;
                this.ViewState_FriendlyName = this.txtName.Text;
            }

            // Now show/hide controls where appropriate..
            this.ShowSpiderFilter(reportId);
            // The spider filter is hidden here whatever ShowSpiderFilter returned; its result is
            // not used on this path.
            this.lstSpiderFilter.Visible = false;
            // A chart type with no value to chart is not offered.
            if (this.lstValue1.Visible == false && this.lstValue2.Visible == false)
                this.lstChart.Visible = false;
            this.lstDateRange.Visible = true;


            // SEO reports get their own control set and skip the resets below.
            if (SeoReportHelper.IsSeoReport(reportId))
            {
                SetSeoReportVisibility(reportId);
                return;
            }

            this.lstSeoCompetitor.Visible = false;
            this.lstSeoSearchEngine.Visible = false;
            this.lstSeoKeyword.Visible = false;
            this.lstGroupBy.Visible = false;
        }
        /// <summary>
        /// Populates the Reports drop down list with all available ReportItems for the user
        /// </summary>
        private void FillReportsList()
        {
            // When the site has no SEO collections, SEO reports are left out. Menu entries are
            // added in order, and the list is not cleared, which relies on this running only on
            // the first request.
            int collectionCount = this.SiteSeoSettings.collections.Length;
            foreach (ReportMenuSection section in Global.ReportMenuFile.ReportSections)
            {
                foreach (ReportMenuFileItem item in section.reportItems)
                {
                    if (collectionCount == 0)
                    {
                        if (SeoReportHelper.IsSeoReport(item.reportId))
                            continue;
                    }
                    this.ddReport.Items.Add(new ListItem(item.name, item.reportId));
                }
            }
        }
        /// <summary>
        /// Initializes the controls on the GUI depending upon if we are dealing with a ReportItem or an Interactive report.
        /// </summary>
        private void InitializeControls()
        {
            // Exactly one table is shown, chosen from the favorite's type. Add mode always takes
            // the report-item branch.
            if (this.IsReportItem)
                this.InitializeReportItem();
            else if (IsInteractiveReport)
                this.InitializeInteractiveReport();
        }
        private void InitializeReportItem()
        {
            this.tblReportItem.Visible = true;
            this.tblInteractive.Visible = false;
            this.FillLists_ReportItem();
        }
        private void InitializeInteractiveReport()
        {
            this.tblInteractive.Visible = true;
            this.tblReportItem.Visible = false;
            this.FillLists_Interactive();
        }
        /// <summary>
        /// Sets the GUI to show/hide/populate controls accordingly.
        /// </summary>
        private void SetValues()
        {
            // Copies the saved settings into controls that InitializeControls filled earlier.
            // SetListValue works on the items already in a list, which is why most calls below are
            // guarded by an item count.
            FavoriteReportRequest favoriteReport = this.FavoriteReport;

            // Set title textboxes.
            this.txtName.Text = favoriteReport.friendlyName;
            // Both name boxes get the name, since only one of the two tables is shown and either
            // may be saved.
            this.txtName_Int.Text = favoriteReport.friendlyName;

            // Set lblReportItem text if report item
            if (this.IsReportItem)
            {
                // Any failure while looking up the report or its title leaves the label as it was
                // instead of stopping the page.
                try
                {
                    ReportItem item = Global.ReportConfig.GetReportItem(this.theReportId);

                    this.lblReportItem.Text = item.TitleResourceName.StartsWith("@") ? GlobalString(item.TitleResourceName) : item.TitleResourceName;
                }
                catch { }

                // Then set the spider filter if needed, for the report item only
                if (this.lstSpiderFilter.Visible && this.lstSpiderFilter.Items.Count > 0)
                {
                    SetListValue(this.lstSpiderFilter.DropDownList, favoriteReport.spiderFilter);
                }
            }

            // Set The selected date range
            if (this.lstDateRange.Items.Count > 0)
                SetListValue(this.lstDateRange.DropDownList, favoriteReport.dateRangeType.ToString());

            // Only set Sorting / Chart options if this is a reportItem favorite report (or if is enabled for the other report type)
            if (this.lstChart.Items.Count > 0)
            {
                // Chart
                SetListValue(this.lstChart.DropDownList, favoriteReport.chartType);
            }
            if (this.lstValue1.Items.Count > 0)
            {
                // Chart Options
                SetListValue(this.lstValue1.DropDownList, favoriteReport.chartValue1);
            }
            if (this.lstValue2.Items.Count > 0)
            {
                SetListValue(this.lstValue2.DropDownList, favoriteReport.chartValue2);
            }
            if (this.lstRows.Items.Count > 0)
            {
                SetListValue(this.lstRows.DropDownList, favoriteReport.rowCount.ToString());
            }
            if (this.lstSort.Items.Count > 0)
            {
                SetListValue(this.lstSort.DropDownList, favoriteReport.sortBy);
            }

            SetListValue(this.lstFilterSet.DropDownList, favoriteReport.filterSetGuid);

            // SEO
            if (favoriteReport.groupBy.HasValue())
            {
                SetListValue(this.lstGroupBy.DropDownList, favoriteReport.groupBy);
            }
            // Zero is what GetSelectedSeoIdValue stores when no SEO choice applied, so only
            // positive ids are selected.
            if (favoriteReport.seoCompetitorId > 0)
            {
                SetListValue(this.lstSeoCompetitor.DropDownList, favoriteReport.seoCompetitorId.ToString());
            }
            if (favoriteReport.seoSearchEngineId > 0)
            {
                SetListValue(this.lstSeoSearchEngine.DropDownList, favoriteReport.seoSearchEngineId.ToString());
            }
            if (favoriteReport.seoKeywordId > 0)
            {
                SetListValue(this.lstSeoKeyword.DropDownList, favoriteReport.seoKeywordId.ToString());
            }

            // Interactive
            this.txtResourceURL.Text = favoriteReport.interactiveFilePath ?? "";
            // For interactive favorites the report id is the question's value, so the question
            // list is set from theReportId.
            if (this.lstInteractiveQuestions.Items.Count > 0)
            {
                SetListValue(this.lstInteractiveQuestions.DropDownList, this.theReportId);
            }
            if (this.lstRows_Int.Items.Count > 0)
            {
                SetListValue(this.lstRows_Int.DropDownList, favoriteReport.rowCount.ToString());
            }
            SetListValue(this.lstFilterSet_Int.DropDownList, favoriteReport.filterSetGuid);
            if (this.lstDateRange_Int.Items.Count > 0)
            {
                SetListValue(this.lstDateRange_Int.DropDownList, favoriteReport.dateRangeType.ToString());
            }
        }
        /// <summary>
        /// Fills the options that correspond to a ReportItem
        /// </summary>
        private void FillLists_ReportItem()
        {
            // Used both in add mode, with the report from ddReport, and for a saved report item.
            ReportItem ri = Global.ReportConfig.GetReportItem(this.theReportId);
			string columnTitle;

            // Only populate the Sorting lists if this is a reportItem or if Sorting is enabled for another type of favorite report
            foreach (TableColumn tc in ri.TableColumns)
            {
                // Items are appended without clearing the list. In add mode UpdateSelection runs
                // next, and SetSortByList rebuilds the list from scratch.
                if (tc.SortString != null && tc.SortString != "")
                {
                    columnTitle = "";
                    if (tc.HeaderResourceID != "")
                    {
                        columnTitle = ResourceManager.GetGlobalResourceString("@ReportHeader_" + tc.HeaderResourceID);
                    }
                    else
                    {
                        columnTitle = ResourceManager.GetGlobalResourceString("@ReportHeader_" + tc.ColumnID);
                    }

                    this.lstSort.Items.Add(new ListItem(columnTitle.Replace("<br>", " "), tc.SortString.ToLowerInvariant()));
                }
            }
            if (lstSort.Items.Count > 0)
            {
                this.lstSort.Visible = true;
                SetListValue(this.lstSort.DropDownList, ri.DefaultSort.ToLowerInvariant());
            }
            else
            {
                this.lstSort.Visible = false;
            }

            // These helpers set default selections; for a saved favorite, SetValues later
            // overrides them with the stored values.
            this.FillRowOptions(lstRows);
            this.FillDateRange(lstDateRange);
            this.FillFilterSet(lstFilterSet);
            this.FillChartLists();

            // The spider list is filled only when ShowSpiderFilter returns true for this report;
            // otherwise it stays hidden.
            bool useSpiderFilter = this.ShowSpiderFilter(this.theReportId);
            if (useSpiderFilter)
            {
                this.FillSpiderFilter();
            }
            else
            {
                this.lstSpiderFilter.Visible = false;
            }
            // Shown for ordinary reports; SetSeoReportVisibility hides it again for SEO reports.
            this.lstFilterSet.Visible = true;

            // Handle SEO reports
            if (SeoReportHelper.IsSeoReport(this.theReportId))
            {
                SetSeoReportVisibility(this.theReportId);
                return;
            }

            this.lstSeoCompetitor.Visible = false;
            this.lstSeoSearchEngine.Visible = false;
            this.lstSeoKeyword.Visible = false;
            this.lstGroupBy.Visible = false;
        }
        /// <summary>
        /// Shows the collection picker. Then, following the flags from
        /// GetSeoReportControlVisibility, it shows and fills the competitor, search engine, keyword
        /// and group-by lists, and hides the ones not wanted.
        /// </summary>
        private void SetSeoReportVisibility(string reportId)
        {
            this.lstSeoCollection.Visible = true;
            SeoReportControlVisibility ctrlVisibility = SeoReportHelper.GetSeoReportControlVisibility(reportId);

            if (ctrlVisibility.ShowCompetitors)
            {
                this.lstSeoCompetitor.Visible = true;
                this.FillSeoCompetitorList(ctrlVisibility.IncludeMainSiteWithCompetitors);
            }
            else
                this.lstSeoCompetitor.Visible = false;

            if (ctrlVisibility.ShowSearchEngines)
            {
                lstSeoSearchEngine.Visible = true;
                FillSeoSearchEngineList();
            }
            else
                this.lstSeoSearchEngine.Visible = false;

            if (ctrlVisibility.ShowKeywords)
            {
                this.lstSeoKeyword.Visible = true;
                FillSeoKeywordList();
            }
            else
                this.lstSeoKeyword.Visible = false;

            if (ctrlVisibility.ShowGroupBy)
            {
                this.lstGroupBy.Visible = true;
                FillGroupByList();
            }
            else
                this.lstGroupBy.Visible = false;

            // The row count follows the date-range flag as well, and SEO reports never offer a
            // filter set.
            this.lstRows.Visible = ctrlVisibility.ShowDateRange;
            this.lstDateRange.Visible = ctrlVisibility.ShowDateRange;
            this.lstFilterSet.Visible = false;
        }
        /// <summary>
        /// Only enabled keywords that belong to the current collection are listed; none when no
        /// collection matches.
        /// </summary>
        private void FillSeoKeywordList()
        {
            lstSeoKeyword.Items.Clear();
            // Add keywords
            var enabledKeywords = SiteSeoSettings.EnabledKeywords
                                                 .Where(k => Collection != null && Collection.keywordIds.Contains(k.id))
                                                 .ToArray();
            // Keywords outside the current collection are dropped, and all of them are dropped
            // when Collection is null. At most SiteSeoSettings.maxKeywords are listed, in the
            // order EnabledKeywords gives. The text is HTML-encoded and the value is the keyword
            // id.
            for (int i = 0; i < enabledKeywords.Length && i < SiteSeoSettings.maxKeywords; i++)
            {
                lstSeoKeyword.Items.Add(new ListItem(System.Web.HttpUtility.HtmlEncode(enabledKeywords[i].searchPhrase), enabledKeywords[i].id.ToString()));
            }
            // An empty list is hidden, which also makes GetSelectedSeoIdValue save 0 for it.
            if (lstSeoKeyword.Items.Count == 0)
                lstSeoKeyword.Visible = false;
        }
        private void FillSeoCompetitorList(bool includeCurrentSite)
        {
            lstSeoCompetitor.Items.Clear();
            // When asked, the collection's own site is put first, found among the enabled
            // competitors by the collection's siteId. Its name is HTML-encoded and passed through
            // SizeDownString with a limit of 18.
            if (includeCurrentSite)
            {
                var site = SiteSeoSettings.EnabledCompetitors.Where(c => Collection != null && c.id == Collection.siteId).ToArray();
                if (site.Length > 0)
                    lstSeoCompetitor.Items.Add(new ListItem(EvbeDex.Common.Utilities.Text.TextHelper.SizeDownString(System.Web.HttpUtility.HtmlEncode(site[0].name), 18), site[0].id.ToString()));
            }

            var enabledCompetitors = SiteSeoSettings.EnabledCompetitors
                                                    .Where(c => Collection != null && Collection.competitorIds.Contains(c.id))
                                                    .ToArray();
            // The cap counts only the collection's competitors. With maxCompetitors 5 and the own
            // site included, up to six entries appear.
            for (int i = 0; i < enabledCompetitors.Length && i < SiteSeoSettings.maxCompetitors; i++)
            {
                this.lstSeoCompetitor.Items.Add(new ListItem(enabledCompetitors[i].name, enabledCompetitors[i].id.ToString()));
            }
            if (lstSeoCompetitor.Items.Count == 0)
                lstSeoCompetitor.Visible = false;
        }
        private void FillSeoSearchEngineList()
        {
            lstSeoSearchEngine.Items.Clear();
            // Only engines whose ids appear in the site's enabled list are offered, with no cap.
            var enabledEngines = this.SiteSeoSearchEngines.Where(s => this.SiteSeoSettings.EnabledSearchEngineIds.Contains(s.id));
            foreach (SeoSearchEngine engine in enabledEngines)
            {
                lstSeoSearchEngine.Items.Add(new ListItem(engine.name, engine.id.ToString()));
            }
            if (lstSeoSearchEngine.Items.Count == 0)
                lstSeoSearchEngine.Visible = false;
        }
        private void FillGroupByList()
        {
            this.lstGroupBy.Items.Clear();
            // The values are the lowercase strings saved in groupBy and matched again by
            // SetValues.
            this.lstGroupBy.Items.Add(new ListItem(GlobalStrings.Daily, "daily"));
            this.lstGroupBy.Items.Add(new ListItem(GlobalStrings.Weekly, "weekly"));
            this.lstGroupBy.Items.Add(new ListItem(GlobalStrings.Monthly, "monthly"));
            this.lstGroupBy.Items.Add(new ListItem(GlobalStrings.Quarterly, "quarterly"));
        }
        private void FillSpiderFilter()
        {
            // The first entry, with value "", stands for no spider filter. The list is not
            // cleared, so it relies on being filled once per first request.
            lstSpiderFilter.Items.Add(new ListItem(GlobalStrings.AllSpiders, ""));

            foreach (string spiderName in ServiceCommunication.GetSpiderList(SiteSettings.SiteID))
            {
                // Names over 28 characters are shown as their first 25 characters plus "...", 28
                // characters in all. The value keeps the full name, so the saved filter is exact.
                // Example: a 40-character name is shown as its first 25 characters followed by the
                // ellipsis.
                string trimmedSpiderName = (spiderName.Length > 28 ? spiderName.Substring(0, 25) + "..." : spiderName);

                lstSpiderFilter.Items.Add(new ListItem(trimmedSpiderName, spiderName));
            }
        }
        /// <summary>
        /// Fills the options that correspond to an Interacitve favroite report
        /// </summary>
        private void FillLists_Interactive()
        {
            // Same helpers as for report items, aimed at the interactive table's controls.
            FillRowOptions(lstRows_Int);
            FillDateRange(lstDateRange_Int);
            FillFilterSet(lstFilterSet_Int);
            // No question is preselected here; SetValues selects the saved one afterwards.
            FillQuestion("");
        }
        /// <summary>
        /// Fills in a given rows count drown down list with the possible row count options selectable for a report
        /// </summary>
        /// <param name="rowsList"></param>
        private void FillRowOptions(DropDownSetting rowsList)
        {
            ConfigSettings set = AppConfigFile.Settings;
            // RowOptionsList is a comma-separated list of counts, where 0 means all rows. Example:
            // "10,25,0" gives the items 10, 25 and "All", with values "10", "25" and "0".
            // Converting through Convert.ToInt32 normalises the value text, so " 25" becomes "25",
            // and a non-numeric entry throws.
            string[] rowOptions = set.RowOptionsList.Split(',');
            string defCount = CurrentUser.DefaultRowCount.ToString();
            ListItem rowsLi;
            foreach (string rowCount in rowOptions)
            {
                rowsLi = new ListItem();
                if (Convert.ToInt32(rowCount) == 0)
                {
                    rowsLi.Text = GlobalStrings.All;
                }
                else
                {
                    rowsLi.Text = rowCount;
                }
                rowsLi.Value = Convert.ToInt32(rowCount).ToString();
                rowsList.Items.Add(rowsLi);
            }
            // The user's default row count is preselected. The list is not cleared first.
            SetListValue(rowsList.DropDownList, defCount);
        }
        /// <summary>
        /// Fills the possible filter set options based upon the current user.
        /// </summary>
        private void FillFilterSet(DropDownSetting filterSetList)
        {
            filterSetList.Items.Clear();
            // The leading "none" item has value "", which is what gets saved when no filter set
            // applies.
            filterSetList.Items.Add(new ListItem(GlobalStrings.None, ""));
            // Filter sets are listed alphabetically by name and valued by guid.
            var sortedFilters = this.CurrentUser.filterSets.OrderBy(f => f.name).ToArray();
            foreach (FilterSet fs in sortedFilters)
            {
                filterSetList.Items.Add(new ListItem(fs.name, fs.guid));
            }
        }
        /// <summary>
        /// Fills a given drop down list with all possible DateRangeType enum options.
        /// </summary>
        private void FillDateRange(DropDownSetting dateRangeList)
        {
            dateRangeList.Items.Clear();
            // Each value is the enum name, so SaveFavorite_ReportItem can turn the selection back
            // into the enum with Enum.Parse and SetValues can reselect it with ToString.
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_Today, ReportRequestDateRangeOption.Today.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_Yesterday, ReportRequestDateRangeOption.Yesterday.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_Last7Days, ReportRequestDateRangeOption.Last7Days.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_Last30Days, ReportRequestDateRangeOption.Last30Days.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_WeekToDate, ReportRequestDateRangeOption.WeekToDate.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_MonthToDate, ReportRequestDateRangeOption.MonthToDate.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_QuarterToDate, ReportRequestDateRangeOption.QuarterToDate.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_YearToDate, ReportRequestDateRangeOption.YearToDate.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_LastWeek, ReportRequestDateRangeOption.LastWeek.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_LastMonth, ReportRequestDateRangeOption.LastMonth.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_LastQuarter, ReportRequestDateRangeOption.LastQuarter.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_LastYear, ReportRequestDateRangeOption.LastYear.ToString()));
            // Last 7 days is the default until a saved value replaces it.
            SetListValue(dateRangeList.DropDownList, ReportRequestDateRangeOption.Last7Days.ToString());
        }
        /// <summary>
        /// Fills in a given Interactive Question given a selected report id, used any time we render user controls on the Interactive Report page
        /// </summary>
        private void FillQuestion(string selectedValue)
        {
            lstInteractiveQuestions.Items.Clear();

            // Add the values
            lstInteractiveQuestions.Items.Add(new ListItem(GlobalStrings.InteractiveQuestions_DailyActivity, "INT_DailyActivity"));
            // The values are the report ids stored as reportId for interactive favorites.
            lstInteractiveQuestions.Items.Add(new ListItem(GlobalStrings.InteractiveQuestions_DirectReferrers, "INT_DirectReferrers"));
            lstInteractiveQuestions.Items.Add(new ListItem(GlobalStrings.InteractiveQuestions_InitialReferrers, "INT_InitialReferrers"));
            lstInteractiveQuestions.Items.Add(new ListItem(GlobalStrings.InteractiveQuestions_IPBandwidth, "INT_IPBandwidth"));

            lstInteractiveQuestions.Items.Add(new ListItem(GlobalStrings.InteractiveQuestions_EntryPages, "INT_EntryPages"));
            lstInteractiveQuestions.Items.Add(new ListItem(GlobalStrings.InteractiveQuestions_ExitPages, "INT_ExitPages"));
            lstInteractiveQuestions.Items.Add(new ListItem(GlobalStrings.InteractiveQuestions_VisitsBeforeHit, "INT_VisitsBeforeHit"));

            lstInteractiveQuestions.Items.Add(new ListItem(GlobalStrings.InteractiveQuestions_QueryStrings, "INT_QueryStrings"));
            lstInteractiveQuestions.Items.Add(new ListItem(GlobalStrings.InteractiveQuestions_QueryItems, "INT_QueryItems"));

            lstInteractiveQuestions.Items.Add(new ListItem(GlobalStrings.InteractiveQuestions_TopPathsByIP, "INT_TopPathsByIP"));
            lstInteractiveQuestions.Items.Add(new ListItem(GlobalStrings.InteractiveQuestions_TopFilesByIP, "INT_TopFilesByIP"));
            lstInteractiveQuestions.Items.Add(new ListItem(GlobalStrings.InteractiveQuestions_TopIPsByFile, "INT_TopIPsByFile"));
            lstInteractiveQuestions.Items.Add(new ListItem(GlobalStrings.InteractiveQuestions_TopPathsByVisitorsToPage, "INT_TopPathsByVisitorsToPage"));

            lstInteractiveQuestions.Items.Add(new ListItem(GlobalStrings.InteractiveQuestions_GeoGraphicsByFile, "INT_GeographicsByFile"));
            SetListValue(lstInteractiveQuestions.DropDownList, selectedValue);

         }
        /// <summary>
        /// Fills in the lists used to display different chart options
        /// </summary>
        private void FillChartLists()
        {

            // Same steps as SetChartLists for a report item, but the defaults always come from the
            // report's ChartYColumns and ChartRenderInfo. For a saved favorite, SetValues then
            // overrides them with the stored chart values.
            var seoReport = SeoReportHelper.IsSeoReport(theReportId);

            var generateChart = ReportRenderItem.CheckIfGenerateChart(this.CurrentUser, seoReport, theReportId);

            // Exit if no chart should be generated for the given report
            if (!generateChart)
            {
                lstChart.Visible = false;
                lstValue1.Visible = false;
                lstValue2.Visible = false;
                return;
            }

            lstChart.Items.Clear();
            lstValue1.Items.Clear();
            lstValue2.Items.Clear();

            string chartRenderEngine = "";

            // Now fill in the possible options
            lstValue1.Items.Add(new ListItem(GlobalStrings.None, ""));
            lstValue2.Items.Add(new ListItem(GlobalStrings.None, ""));

            ReportItem reportItem = Global.ReportConfig.GetReportItem(theReportId);
            chartRenderEngine = reportItem.ChartRenderEngine;

            if (reportItem.ChartRenderEngine == "DEFAULT")
            {
                #region Set up the chart type options for a report item

                // Add the appropriate chart types
                lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_Bar3D, "BAR3D"));
                lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_BarFlat, "BAR"));
                lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_Line3D, "LINE3D"));
                lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_LineFlat, "LINE"));
                lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_Pie3D, "PIE3D"));
                lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_PieFlat, "PIE"));


                // Set the report item's chart, if there is one
                SetListValue(lstChart.DropDownList, reportItem.ChartRenderInfo);

                #endregion
            }

            string chartValue1 = "";
            string chartValue2 = "";
            string[] parameterVals = reportItem.ChartYColumns.Split(',');
            if (parameterVals.Length >= 1)
                chartValue1 = parameterVals[0].Trim().ToLowerInvariant();
            if (parameterVals.Length >= 2)
                chartValue2 = parameterVals[1].Trim().ToLowerInvariant();

            // Set up the possible values for the chart based on what columns can be charted in the report
            foreach (TableColumn tc in reportItem.TableColumns)
            {
                if (tc.CanChart)
                {
                    string chartTitle = "";

                    if (tc.HeaderResourceID != "")
                    {
                        chartTitle = ResourceManager.GetGlobalResourceString("@ReportHeader_" + tc.HeaderResourceID);
                    }
                    else
                    {
                        chartTitle = ResourceManager.GetGlobalResourceString("@ReportHeader_" + tc.ColumnID);
                    }
                    lstValue1.Items.Add(new ListItem(chartTitle.Replace("<br>", " "), tc.ColumnID.ToLowerInvariant()));
                    lstValue2.Items.Add(new ListItem(chartTitle.Replace("<br>", " "), tc.ColumnID.ToLowerInvariant()));
                }
            }

            SetListValue(lstValue1.DropDownList, chartValue1);
            SetListValue(lstValue2.DropDownList, chartValue2);
            

            #region Check Chart visibility
            // Same visibility rules as in SetChartLists, keyed on the report item's own ReportID.
            switch (reportItem.ReportID.Trim().ToLowerInvariant())
            {
                case "pages_notindexed":
                case "pages_indexed_nothitbypeople":
                    lstChart.Visible = false;
                    lstValue1.Visible = false;
                    lstValue2.Visible = false;
                    break;
                default:
                    lstChart.Visible = lstChart.Items.Count > 1 && lstValue1.Items.Count > 1;
                    lstValue1.Visible = lstValue1.Items.Count > 1;
                    lstValue2.Visible = lstValue2.Items.Count > 2 && chartRenderEngine == "DEFAULT";
                    break;
            }

            #endregion


        }
        #endregion

        #region Event Handlers
        /// <summary>
        /// Cancels input and returns the user back to frmFavoriteReports
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Leaves without saving, using a relative address.
            Response.Redirect("frmFavoriteReports.aspx");
        }
        /// <summary>
        /// Saves the currently selected options to the user's configuration file and returns the user back to frmFavoriteReports
        /// </summary>
        private void btnSave_Click(object sender, EventArgs e)
        {
            string errorText = "";

            // New favorites go through SaveNew and existing ones through Save. Either way, a
            // failure shows its message and keeps the user on the page with the entered values.
            if (this.IsAddMode)
            {
                if (!SaveNew(out errorText))
                {
                    ResultFailure = errorText;
                    return;
                }
            }
            else
            {
                bool requiresSave = FavoriteReport.friendlyName != txtName.Text.Trim();

                if (this.IsInteractiveReport)
                    requiresSave = FavoriteReport.friendlyName != txtName_Int.Text.Trim();

                if (!Save(false/*isAddMode*/, out errorText))
                {
                    ResultFailure = errorText;
                    return;
                }
            }

            // Redirect back to the Favorite Reports page
            String saveResult = String.Format("{0}Client/frmFavoriteReports.aspx?saved=true", this.VPath);
            // Only reached after a successful save. The saved=true flag is added to the list
            // page's address, which is built from VPath.
            Response.Redirect(saveResult);
        }
        /// <summary>
        /// Save the options selected for an update report.  
        /// </summary>
        /// <returns>True if successful, false otherwise</returns>
        private bool Save(bool isAddMode, out string errorText)
        {
            errorText = "";
            bool success = false;

            try
            {

                // The cached favorite is updated in place, and the user's settings are saved only
                // when that update succeeded. A blank name, for example, returns false before
                // anything is persisted.
                if (this.IsReportItem)
                {
                    success = this.SaveFavorite_ReportItem(this.FavoriteReport, isAddMode, out errorText);
                }
                else if (this.IsInteractiveReport)
                {
                    success = this.SaveFavorite_Interactive(this.FavoriteReport, isAddMode, out errorText);
                }

                if (!success)
                {
                    return false;
                }

                this.CurrentUser.Save();
            }
            catch
            {
                // Any exception, including an unparsable row count or date range, replaces the
                // specific message with a general one.
                errorText = GlobalStrings.FailedToSaveSettings;
                return false;
            }

            return true;
        }
        /// <summary>
        /// Saves a given new ReportItem favorite report.
        /// </summary>
        private bool SaveNew(out string errorText)
        {
            errorText = "";

            try
            {
                FavoriteReportRequest favReport = new FavoriteReportRequest();
                // Guid.ToString() gives 32 hex digits in five hyphen-separated groups; removing
                // the hyphens leaves a 32-character id.
                favReport.guid = System.Guid.NewGuid().ToString().Replace("-", "");
                // Lowercase "reportitem" matches the case-insensitive type check in IsReportItem.
                favReport.reportType = "reportitem";

                if (!SaveFavorite_ReportItem(favReport, true, out errorText))
                {
                    return false;
                }

                // The favorite is added to the user's list only after its fields were filled
                // successfully, so a rejected name does not leave an empty entry behind.
                this.CurrentUser.FavoriteReports.Add(favReport);
                this.CurrentUser.Save();
            }
            catch
            {
                errorText = GlobalStrings.FailedToSaveSettings;
                return false;
            }

            return true;
        }


        /// <summary>
        /// Saves a ReportItem favorite report with the given options, based off the current options displayed in the GUI.
        /// </summary>
        /// <param name="favReport">The favorite report being modified/created</param>
        /// <returns></returns>
        private bool SaveFavorite_ReportItem(FavoriteReportRequest favReport, bool isAddMode, out string errorText)
        {
            errorText = "";

            // Base Settings
            string saveName = txtName.Text.Trim();
            // The trimmed name must not be empty, so "   " is rejected too.
            if (saveName.Length == 0)
            {
                errorText = GlobalStrings.Error_Favorite_EmptyName;
                return false;
            }

            favReport.friendlyName = saveName;
            // Case-insensitive parse of the enum name held by the date range list.
            favReport.dateRangeType = (ReportRequestDateRangeOption)Enum.Parse(typeof(ReportRequestDateRangeOption), lstDateRange.SelectedValue, true);

            // The report and collection are chosen only when creating; editing keeps the ones the
            // favorite already has.
            if (isAddMode)
            {
                favReport.reportId = this.ddReport.SelectedValue;
            }

            // Save all of the options
            if (isAddMode)
                favReport.seoCollectionGuid = this.lstSeoCollection.SelectedValue ?? "";
            // Row values are the integers written by FillRowOptions, where 0 stands for all rows.
            favReport.rowCount = int.Parse(lstRows.SelectedValue);
            favReport.sortBy = lstSort.SelectedValue ?? "";
            favReport.chartType = lstChart.SelectedValue ?? "";
            favReport.chartValue1 = lstValue1.SelectedValue ?? "";
            favReport.chartValue2 = lstValue2.SelectedValue ?? "";
            favReport.filterSetGuid = lstFilterSet.SelectedValue ?? "";
            favReport.spiderFilter = lstSpiderFilter.SelectedValue ?? "";

            favReport.groupBy = lstGroupBy.SelectedValue ?? "";
            // Hidden or empty SEO lists save 0, which SetValues treats as nothing to select.
            favReport.seoCompetitorId = GetSelectedSeoIdValue(this.lstSeoCompetitor);
            favReport.seoSearchEngineId = GetSelectedSeoIdValue(this.lstSeoSearchEngine);
            favReport.seoKeywordId = GetSelectedSeoIdValue(this.lstSeoKeyword);

            return true;
        }
        /// <summary>
        /// Saves an Interactive favorite report with the given options, based off the current options displayed in the GUI.
        /// </summary>
        private bool SaveFavorite_Interactive(FavoriteReportRequest favReport, bool isAddMode, out string errorText)
        {
            errorText = "";

            // Base Settings
            string saveName = txtName_Int.Text.Trim();
            if (saveName.Length == 0)
            {
                errorText = GlobalStrings.Error_Favorite_EmptyName;
                return false;
            }

            favReport.friendlyName = saveName;
            // Same parse as for report items, from the interactive date range list.
            favReport.dateRangeType = (ReportRequestDateRangeOption)Enum.Parse(typeof(ReportRequestDateRangeOption), lstDateRange_Int.SelectedValue, true);

            if (isAddMode)
            {
                favReport.reportId = this.lstInteractiveQuestions.SelectedValue;
            }

            favReport.rowCount = int.Parse(lstRows_Int.SelectedValue);
            // Stored trimmed. SetValues shows "" when no path was stored.
            favReport.interactiveFilePath = txtResourceURL.Text.Trim();
            favReport.filterSetGuid = lstFilterSet_Int.SelectedValue;

            return true;
        }

        private int GetSelectedSeoIdValue(DropDownSetting lstTarget)
        {
            // Returns 0 for a hidden list, an empty list, or a value that is not an integer.
            // Example: a keyword list hidden because the collection has no keywords gives 0.
            if (!lstTarget.Visible) return 0;
            if (lstTarget.Items.Count == 0) return 0;
            int seoId = 0;
            if (!int.TryParse(lstTarget.SelectedValue, out seoId))
                seoId = 0;
            return seoId;
        }

        /// <summary>
        /// Handles FavoriteReport not found.
        /// </summary>
        private void HandleReportNotFound()
        {
            // The missing id is put into the error text, and the save button is hidden so nothing
            // can be written for a favorite that is not there. Cancel still leads back to the
            // list.
            this.ResultFailure = string.Format(SSWeb.HelperClasses.Strings.Client.frmFavoriteReport.Error_ReportNotFound, FavoriteReportId);
            this.btnSave.Visible = false;
        }
        #endregion

    }
}
