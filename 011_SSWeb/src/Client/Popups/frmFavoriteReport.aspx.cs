/*
 * Lets the user save the report request held in the session as a named favorite, for either a
 * report item or an interactive question. On the first request, Page_Load picks a branch from the
 * request type, fills that branch's lists from report config, site SEO settings and user settings,
 * and then SetValues copies the session's settings onto those lists. On postback, the save button
 * builds a FavoriteReportRequest from the current control selections, adds it to
 * CurrentUser.FavoriteReports and persists the user. The session slot "ClientReportRequestInfo" is
 * the shared state; the SEO collection looked up from it is cached per page instance.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using RalveLia.Config.V3;

namespace SSWeb.Client.Popups
{
    using System.Linq;
    using RalveLia.Config;
    using SSWeb.HelperClasses;
    using SSWeb.HelperClasses.Utility;
    using EvbeDex.Common;
    using EvbeDex.Common.Utilities.Text;

    public partial class frmFavoriteReport : CustomPage
    {
        /// <summary>
        /// Reads the session-backed request on every access. The report-item and interactive
        /// branches in Page_Load, SetValues and Save all hinge on this property and
        /// IsInteractiveReport, and a type matching neither takes neither branch.
        /// </summary>
        private bool IsReportItem
        { get { return ReportRequestData.type == ReportTypes.ReportItem; } }

        private bool IsInteractiveReport
        { get { return ReportRequestData.type == ReportTypes.Interactive; } }

        /// <summary>
        /// For report items this id keys the Global.ReportConfig lookups and the spider and SEO
        /// checks. The interactive path instead saves the question chosen in
        /// lstInteractiveQuestions.
        /// </summary>
        private string ReportId
        { get { return ReportRequestData.reportSettings.reportItemId; } }

        public ReportRequestInfo ReportRequestData
        {
            // When the session slot is empty, the getter returns a fresh ReportRequestInfo without
            // writing it back, so each such read builds a new instance; only the setter stores
            // into the session.
            get { return Session["ClientReportRequestInfo"] != null ? (ReportRequestInfo)Session["ClientReportRequestInfo"] : new ReportRequestInfo(); }
            set { Session["ClientReportRequestInfo"] = value; }
        }

        protected override void OnInit(EventArgs e)
        {
            // Handlers are attached before base.OnInit, so Load and the save button's Click are
            // wired on every request, including the postback on which the click is raised.
            this.btnSave.Click += new EventHandler(btnSave_Click);
            this.Load += new EventHandler(Page_Load);

            base.OnInit(e);
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            // Lists are built and preset only on the first request, so on postback Save reads the
            // user's choices rather than rebuilt defaults.
            if (!IsPostBack)
            {
                if (IsReportItem)
                    InitializeReportItem();
                else
                if (IsInteractiveReport)
                    InitializeInteractiveReport();

                // Runs after the fill step because settings can only be applied to lists that
                // already hold items. It also touches controls of the hidden branch, most of which
                // are skipped by Count checks because their lists were never filled.
                SetValues();
            }
        }

        private void InitializeReportItem()
        {
            // Only one of the two settings containers is shown, so the form offers either
            // report-item settings or interactive settings.
            tblReportItem.Visible = true;
            tblInteractive.Visible = false;

            FillLists_ReportItem();
        }

        private void InitializeInteractiveReport()
        {
            tblInteractive.Visible = true;
            tblReportItem.Visible = false;

            FillLists_Interactive();
        }

        /// <summary>
        /// Copies the session's saved settings onto the controls. For example, maxRows 50 becomes
        /// "50" and is handed to SetListValue for both lstRows and lstRows_Int. SEO ids are applied
        /// only when positive, so 0 leaves whatever the fill step chose.
        /// </summary>
        private void SetValues()
        {
            var settings = ReportRequestData.reportSettings;

            if (IsReportItem)
            {
                try
                {
                    // Any failure resolving the item or its title is swallowed, leaving the label
                    // unchanged. A title starting with "@" is resolved through GlobalString; any
                    // other title is shown as is.
                    var reportItem = Global.ReportConfig.GetReportItem(settings.reportItemId);
                    lblReportItemCont.Text = reportItem.TitleResourceName.StartsWith("@") ? this.GlobalString(reportItem.TitleResourceName) : reportItem.TitleResourceName;
                }
                catch { }

                // FillLists_ReportItem hides this list for reports without a spider filter, and
                // its value is then not applied.
                if(lstSpiderFilter.Visible)
                {
                    SetListValue(lstSpiderFilter.DropDownList, settings.SpiderFilter);
                }
            }

            if (lstChart.Items.Count > 0)
                SetListValue(lstChart.DropDownList, settings.chartType);

            if (lstValue1.Items.Count > 0)
                SetListValue(lstValue1.DropDownList, settings.chartYVal1);

            if (lstValue2.Items.Count > 0)
                SetListValue(lstValue2.DropDownList, settings.chartYVal2);

            if (lstRows.Items.Count > 0)
                SetListValue(lstRows.DropDownList, settings.maxRows.ToString());

            if (lstSort.Items.Count > 0)
                SetListValue(lstSort.DropDownList, settings.orderBy);

            SetListValue(lstFilterSet.DropDownList, settings.FilterSetName);

            if (lstInteractiveQuestions.Items.Count > 0)
                SetListValue(lstInteractiveQuestions.DropDownList, settings.reportItemId);

            txtResourceURL.Text = settings.InteractiveFileName ?? "";

            if (lstRows_Int.Items.Count > 0)
                SetListValue(lstRows_Int.DropDownList, settings.maxRows.ToString());

            SetListValue(lstFilterSet_Int.DropDownList, settings.FilterSetName);

            // The group-by list receives orderBy, the same setting lstSort gets, but only when
            // HasValue holds for it.
            if (settings.orderBy.HasValue())
            {
                SetListValue(lstGroupBy.DropDownList, settings.orderBy);
            }

            if (settings.CompetitorId > 0)
            {
                SetListValue(lstSeoCompetitor.DropDownList, settings.CompetitorId.ToString());
            }

            if (settings.SeoSearchEngineId > 0)
            {
                SetListValue(lstSeoSearchEngine.DropDownList, settings.SeoSearchEngineId.ToString());
            }

            if (settings.KeywordId > 0)
            {
                SetListValue(lstSeoKeyword.DropDownList, settings.KeywordId.ToString());
            }
        }

        /// <summary>
        /// Builds the report-item controls from the ReportItem config in this order: sort options
        /// from the sortable columns, then the row, date range, filter set and chart lists, then
        /// the spider and SEO controls. Non-SEO reports hide all four SEO-related lists and return
        /// early; for SEO reports SetSeoReportVisibility decides.
        /// </summary>
        private void FillLists_ReportItem()
        {
            ReportItem ri = Global.ReportConfig.GetReportItem(this.ReportId);

            foreach (var table in ri.TableColumns)
            {
                // Only columns with a non-empty SortString are sortable. Values are lowercased so
                // they can match ri.DefaultSort, which is lowercased the same way below.
                if (table.SortString != null && table.SortString != "")
                {
                    var headerResourceString = "";
                    // An empty HeaderResourceID falls back to the ColumnID, so column X looks up
                    // "@ReportHeader_X". Any "<br>" in the header becomes a space so the list text
                    // stays on one line.
                    if (table.HeaderResourceID != "") 
                        headerResourceString = ResourceManager.GetGlobalResourceString("@ReportHeader_" + table.HeaderResourceID);
                    else
                        headerResourceString = ResourceManager.GetGlobalResourceString("@ReportHeader_" + table.ColumnID);

                    lstSort.Items.Add(new ListItem(headerResourceString.Replace("<br>", " "), table.SortString.ToLowerInvariant()));
                }
            }

            // The sort list is shown only when at least one column is sortable.
            if (lstSort.Items.Count > 0)
            {
                lstSort.Visible = true;
                SetListValue(lstSort.DropDownList, ri.DefaultSort.ToLowerInvariant());
            }
            else
            {
                lstSort.Visible = false;
            }

            FillRowOptions(lstRows.DropDownList);
            FillDateRange(lstDateRange.DropDownList);
            FillFilterSet(lstFilterSet.DropDownList);
            FillChartLists();

            bool showSpider = ShowSpiderFilter(ReportId);
            if (showSpider == true)
            {
                FillSpiderFilter();
            }
            else
            {
                lstSpiderFilter.Visible = false;
            }
            
            if(SeoReportHelper.IsSeoReport(ReportId) == false)
            {
                lstSeoCompetitor.Visible = false;
                lstSeoSearchEngine.Visible = false;
                lstSeoKeyword.Visible = false;
                lstGroupBy.Visible = false;

                return;
            }

            SetSeoReportVisibility(ReportId);
        }

        /// <summary>
        /// Maps each flag of the helper's visibility result onto a list and fills a list only when
        /// it is shown; a fill method can still hide its list again when it adds no items. The row
        /// and date range lists share the showDateRange flag, and the filter-set list is hidden for
        /// every SEO report.
        /// </summary>
        private void SetSeoReportVisibility(string reportId)
        {
            var vis = SeoReportHelper.GetSeoReportControlVisibility(reportId);

            if (vis.showCompetitors == true)
            {
                lstSeoCompetitor.Visible = true;
                FillSeoCompetitorList(vis.includeMainSiteWithCompetitors);
            }
            else
            {
                lstSeoCompetitor.Visible = false;
            }

            if(vis.showSearchEngines == true)
            {
                lstSeoSearchEngine.Visible = true;
                FillSeoSearchEngineList();
            }
            else
            {
                lstSeoSearchEngine.Visible = false;
            }

            if(vis.showKeywords == true)
            {
                lstSeoKeyword.Visible = true;
                FillSeoKeywordList();
            }
            else
            {
                lstSeoKeyword.Visible = false;
            }

            if(vis.showGroupBy == true)
            {
                lstGroupBy.Visible = true;
                FillGroupByList();
            }
            else
            {
                lstGroupBy.Visible = false;
            }

            lstRows.Visible = vis.showDateRange;
            lstDateRange.Visible = vis.showDateRange;
            lstFilterSet.Visible = false;
        }

        private void FillSeoKeywordList()
        {
            // Lists enabled keywords that belong to the session's SEO collection, capped at
            // SiteSeoSettings.maxKeywords. With no matching collection the filter yields nothing
            // and the list is hidden below.
            var keywords = SiteSeoSettings.EnabledKeywords
                .Where(k => this.Collection != null && this.Collection.keywordIds.Contains(k.id))
                .ToArray();

            for (int i = 0; i < keywords.Length && i < SiteSeoSettings.maxKeywords; i++)
            {
                // The phrase goes through SizeDownString with 18, and "..." is appended only when
                // the result came back shorter than the original, which the length comparison
                // detects.
                var displayName = TextHelper.SizeDownString(keywords[i].searchPhrase, 18);
                if (displayName.Length < keywords[i].searchPhrase.Length)
                {
                    displayName += "...";
                }
                lstSeoKeyword.Items.Add(new ListItem(displayName, keywords[i].id.ToString()));
            }

            if(lstSeoKeyword.Items.Count == 0)
            {
                lstSeoKeyword.Visible = false;
            }
        }

        /// <summary>
        /// Cache behind Collection. Null means no match has been found yet, so a failed lookup is
        /// repeated on every access to Collection.
        /// </summary>
        public SeoCollection _collection;
        /// <summary>
        /// The collection is looked up once per page instance by the GUID from the session. It
        /// stays null when no collection matches, and callers then list no entries from it.
        /// </summary>
        public SeoCollection Collection
        {
            get
            {
                if(_collection == null)
                {
                    // The first collection whose guid equals the session's SeoCollectionGuid wins;
                    // any later match is ignored.
                    var matches = SiteSeoSettings.collections.Where(c => c.guid == ReportRequestData.reportSettings.SeoCollectionGuid).ToArray();
                    if (matches.Length > 0)
                    {
                        _collection = matches[0];
                    }
                }
                return _collection;
            }
        }

        /// <summary>
        /// When includeCurrentSite is set, the collection's own site goes first, provided it is
        /// among the enabled competitors. The cap of maxCompetitors applies only to the loop below,
        /// so with a cap of 5 the list can hold 6 entries. The main site's name is HTML-encoded
        /// before shortening and gets no "...".
        /// </summary>
        private void FillSeoCompetitorList(bool includeCurrentSite)
        {
            if(includeCurrentSite == true)
            {
                //Add main site to top of list so it can be easily accessed
                var mainSite = SiteSeoSettings.EnabledCompetitors.Where(c => Collection != null && c.id == Collection.siteId).ToArray();
                if(mainSite.Length > 0)
                {
                    lstSeoCompetitor.Items.Add(new ListItem(TextHelper.SizeDownString(HttpUtility.HtmlEncode(mainSite[0].name), 18), mainSite[0].id.ToString()));
                }
            }

            var competitors = SiteSeoSettings.EnabledCompetitors
                .Where(c => Collection != null && Collection.competitorIds.Contains(c.id))
                .ToArray();

            for (int i = 0; i < competitors.Length && i < SiteSeoSettings.maxCompetitors; i++)
            {
                var displayName = TextHelper.SizeDownString(competitors[i].name, 18);
                if (displayName.Length < competitors[i].name.Length)
                {
                    displayName += "...";
                }
                lstSeoCompetitor.Items.Add(new ListItem(displayName, competitors[i].id.ToString()));
            }

            if(lstSeoCompetitor.Items.Count == 0)
            {
                lstSeoCompetitor.Visible = false;
            }
        }

        private void FillSeoSearchEngineList()
        {
            // Filtered by the site's enabled search engine ids rather than by the collection, and
            // no cap applies; an empty result hides the list.
            var searchEnginesInCollection = SiteSeoSearchEngines.Where(s => SiteSeoSettings.EnabledSearchEngineIds.Contains(s.id));
            foreach (var se in searchEnginesInCollection)
            {
                var displayName = TextHelper.SizeDownString(se.name, 18);
                if (displayName.Length < se.name.Length)
                {
                    displayName += "...";
                }
                lstSeoSearchEngine.Items.Add(new ListItem(displayName, se.id.ToString()));
            }

            if (lstSeoSearchEngine.Items.Count == 0)
            {
                lstSeoSearchEngine.Visible = false;
            }
        }

        private void FillGroupByList()
        {
            // These lowercase values are what Save stores as groupBy, and SetValues presets this
            // list from orderBy.
            lstGroupBy.Items.Add(new ListItem(GlobalStrings.Daily, "daily"));
            lstGroupBy.Items.Add(new ListItem(GlobalStrings.Weekly, "weekly"));
            lstGroupBy.Items.Add(new ListItem(GlobalStrings.Monthly, "monthly"));
            lstGroupBy.Items.Add(new ListItem(GlobalStrings.Quarterly, "quarterly"));
        }

        private void FillSpiderFilter()
        {
            // The first entry carries an empty value that stands for all spiders.
            lstSpiderFilter.Items.Add(new ListItem(GlobalStrings.AllSpiders, ""));
            foreach (string sp in ServiceCommunication.GetSpiderList(SiteSettings.SiteID))
            {
                // Names longer than 28 characters are cut to 25 plus "...", so a 30-character name
                // shows its first 25 characters and "..."; the item value keeps the full name.
                string spiderName = (sp.Length > 28) ? sp.Substring(0, 25) + "..." : sp;
                lstSpiderFilter.Items.Add(new ListItem(spiderName, sp));
            }
        }

        private void FillLists_Interactive()
        {
            FillRowOptions(lstRows_Int.DropDownList);
            FillDateRange(lstDateRange_Int.DropDownList);
            FillFilterSet(lstFilterSet_Int.DropDownList);
            // Starts with an empty selection; SetValues then applies the session's reportItemId to
            // this list.
            FillQuestion("");
        }

        /// <summary>
        /// Each comma-separated entry of RowOptionsList is parsed as an int, so " 25" becomes the
        /// value "25", and 0 is shown as the All entry. The user's DefaultRowCount is then passed
        /// to SetListValue for this list.
        /// </summary>
        private void FillRowOptions(DropDownList rowsList)
        {
            ConfigSettings ssConfig = AppConfigFile.Settings;
            string[] rowOpts = ssConfig.RowOptionsList.Split(',');
            string defaultRowCount = CurrentUser.DefaultRowCount.ToString();

            foreach (string rCount in rowOpts)
            {
                ListItem li = new ListItem();

                if (Convert.ToInt32(rCount) == 0)
                    li.Text = GlobalStrings.All;
                else
                    li.Text = rCount;

                li.Value = Convert.ToInt32(rCount).ToString();
                rowsList.Items.Add(li);
            }

            SetListValue(rowsList, defaultRowCount);
        }

        private void FillFilterSet(DropDownList filterSetList)
        {
            filterSetList.Items.Clear();

            // The None entry has an empty value, which Save stores as filterSetGuid when no filter
            // set is chosen; the user's filter sets follow, sorted by name and keyed by guid.
            filterSetList.Items.Add(new ListItem(GlobalStrings.None, ""));

            var sortedFilters = CurrentUser.filterSets.OrderBy(f => f.name).ToArray();
            foreach (var fs in sortedFilters)
            {
                filterSetList.Items.Add(new ListItem(fs.name, fs.guid));
            }
        }

        private void FillDateRange(DropDownList dateRangeList)
        {
            dateRangeList.Items.Clear();

            // Values are the enum names, which Save parses back with Enum.Parse ignoring case.
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_Today, ReportRequestDateRangeOption.today.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_Yesterday, ReportRequestDateRangeOption.yesterday.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_Last7Days, ReportRequestDateRangeOption.last7days.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_Last30Days, ReportRequestDateRangeOption.last30days.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_WeekToDate, ReportRequestDateRangeOption.weektodate.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_MonthToDate, ReportRequestDateRangeOption.monthtodate.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_QuarterToDate, ReportRequestDateRangeOption.quartertodate.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_YearToDate, ReportRequestDateRangeOption.yeartodate.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_LastWeek, ReportRequestDateRangeOption.lastweek.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_LastMonth, ReportRequestDateRangeOption.lastmonth.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_LastQuarter, ReportRequestDateRangeOption.lastquarter.ToString()));
            dateRangeList.Items.Add(new ListItem(GlobalStrings.DateRange_LastYear, ReportRequestDateRangeOption.lastyear.ToString()));

            // Last 7 days is the preset on every fill, and SetValues does not change it.
            SetListValue(dateRangeList, ReportRequestDateRangeOption.last7days.ToString());
        }

        private void FillQuestion(string selectedValue)
        {
            lstInteractiveQuestions.Items.Clear();

            // Fixed set of questions whose values Save stores as reportId for interactive
            // favorites.
            lstInteractiveQuestions.Items.Add(new ListItem(GlobalStrings.InteractiveQuestions_DailyActivity, "INT_DailyActivity"));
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
        /// The chart lists are hidden entirely when CheckIfGenerateChart returns false. Otherwise
        /// both Y-value lists start with a None entry whose value is empty, and chart types are
        /// offered only for the DEFAULT render engine.
        /// </summary>
        private void FillChartLists()
        {
            bool isSeoReport = SeoReportHelper.IsSeoReport(ReportId);
            bool genChart = ReportRenderItem.CheckIfGenerateChart(CurrentUser, isSeoReport, this.ReportId);

            if (genChart == false)
            {
                lstChart.Visible = false;
                lstValue1.Visible = false;
                lstValue2.Visible = false;
                return;
            }

            lstChart.Items.Clear();
            lstValue1.Items.Clear();
            lstValue2.Items.Clear();

            lstValue1.Items.Add(new ListItem(GlobalStrings.None, ""));
            lstValue2.Items.Add(new ListItem(GlobalStrings.None, ""));

            ReportItem ri = Global.ReportConfig.GetReportItem(this.ReportId);
            string type = ri.ChartRenderEngine;

            if (ri.ChartRenderEngine == "DEFAULT")
            {
                lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_Bar3D, "BAR3D"));
                lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_BarFlat, "BAR"));
                lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_Line3D, "LINE3D"));
                lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_LineFlat, "LINE"));
                lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_Pie3D, "PIE3D"));
                lstChart.Items.Add(new ListItem(GlobalStrings.ChartType_PieFlat, "PIE"));

                // A non-empty ChartRenderInfo is passed to SetListValue as the chart type preset.
                if (ri.ChartRenderInfo != "")
                    SetListValue(lstChart.DropDownList, ri.ChartRenderInfo);
            }

            string yvalue1 = "";
            string yvalue2 = "";
            // The first two entries of ChartYColumns give the Y-value presets, so "Hits, Visits"
            // yields "hits" and "visits". An empty string splits into one empty entry, making
            // yvalue1 "", which equals the None entry's value.
            string[] specYValues = ri.ChartYColumns.Split(',');
            if (specYValues.Length >= 1) yvalue1 = specYValues[0].Trim().ToLowerInvariant();
            if (specYValues.Length >= 2) yvalue2 = specYValues[1].Trim().ToLowerInvariant();

            foreach (TableColumn c in ri.TableColumns)
            {
                // Only CanChart columns are offered, and the lowercased ColumnID is used so it can
                // match the lowercased Y-value presets.
                if (c.CanChart)
                {
                    string headerResourceString = "";
                    if (c.HeaderResourceID != "") 
                        headerResourceString = ResourceManager.GetGlobalResourceString("@ReportHeader_" + c.HeaderResourceID);
                    else
                        headerResourceString = ResourceManager.GetGlobalResourceString("@ReportHeader_" + c.ColumnID);

                    lstValue1.Items.Add(new ListItem(headerResourceString.Replace("<br>", " "), c.ColumnID.ToLowerInvariant()));
                    lstValue2.Items.Add(new ListItem(headerResourceString.Replace("<br>", " "), c.ColumnID.ToLowerInvariant()));
                }
            }

            SetListValue(lstValue1.DropDownList, yvalue1);
            SetListValue(lstValue2.DropDownList, yvalue2);


            // Visibility toggles

            string rItemName = ri.ReportID.Trim().ToLowerInvariant();
            // These two report ids hide the chart lists regardless of their contents.
            if (rItemName == "pages_notindexed" || rItemName == "pages_indexed_nothitbypeople")
            {
                lstChart.Visible = false;
                lstValue1.Visible = false;
                lstValue2.Visible = false;
                return;
            }

            // The thresholds account for the None entries. lstChart needs more than one chart type
            // and at least one chartable column; lstValue2 needs at least two chartable columns
            // and the DEFAULT engine. With one chartable column, lstValue1 holds two items and is
            // shown, while lstValue2 holds two items and stays hidden.
            lstChart.Visible = (lstChart.Items.Count > 1 && lstValue1.Items.Count > 1);
            lstValue1.Visible = (lstValue1.Items.Count > 1);
            lstValue2.Visible = (lstValue2.Items.Count > 2 && type == "DEFAULT");
        }

        /// <summary>
        /// On failure the error text goes to ResultFailure and no script runs. On success a startup
        /// script calls ReloadLeftBar in the browser.
        /// </summary>
        void btnSave_Click(object sender, EventArgs e)
        {
            string errorText;
            if (!Save(out errorText))
            {
                ResultFailure = errorText;
                return;
            }

            ScriptManager.RegisterStartupScript(Page, GetType(), "OkWindow", "ReloadLeftBar();", true);
        }

        /// <summary>
        /// Builds a new favorite whose guid is 32 hex characters (the 36-character form with its
        /// dashes removed) and whose reportType is the lowercased type name, fills it by branch,
        /// and only then adds it to FavoriteReports and saves the user. Any exception, including a
        /// parse failure in the branch methods or one from CurrentUser.Save, becomes the
        /// FailedToSaveSettings message.
        /// </summary>
        bool Save(out string errorText)
        {
            errorText = "";

            try
            {
                bool saved = false;
                FavoriteReportRequest favReport = new FavoriteReportRequest();
                favReport.guid = Guid.NewGuid().ToString().Replace("-", "");
                favReport.reportType = this.ReportRequestData.type.ToString().ToLowerInvariant();

                if (IsReportItem)
                    saved = SaveFavorite_ReportItem(favReport, out errorText);
                else
                if (IsInteractiveReport)
                    saved = SaveFavorite_Interactive(favReport, out errorText);

                // A request type matching neither branch leaves saved false, so nothing is added
                // and errorText stays empty.
                if (!saved)
                    return false;

                CurrentUser.FavoriteReports.Add(favReport);

                // Save data to config
                CurrentUser.Save();
            }
            catch
            {
                errorText = GlobalStrings.FailedToSaveSettings;
                return false;
            }

            return true;
        }

        /// <summary>
        /// Rejects a blank or whitespace-only name, then copies each control's selection onto the
        /// favorite. The date range is parsed case-insensitively against the enum names from
        /// FillDateRange, and the row count parses values such as "0" or "50" from FillRowOptions.
        /// </summary>
        bool SaveFavorite_ReportItem(FavoriteReportRequest favReport, out string errorText)
        {
            errorText = "";

            if (txtName.Text.Trim().Length == 0)
            {
                errorText = GlobalStrings.Error_Favorite_EmptyName;
                return false;
            }

            favReport.friendlyName = txtName.Text.Trim();
            favReport.dateRangeType = (ReportRequestDateRangeOption)Enum.Parse(typeof(ReportRequestDateRangeOption), lstDateRange.SelectedValue, true);
            favReport.reportId = this.ReportId;
            favReport.rowCount = int.Parse(lstRows.SelectedValue);
            // Hidden lists are still read here; only the three SEO ids are forced to 0 for hidden
            // lists, by GetSelectedSeoIdValue.
            favReport.sortBy = (lstSort.SelectedValue == null) ? "" : lstSort.SelectedValue;
            favReport.chartType = lstChart.SelectedValue ?? "";
            favReport.chartValue1 = lstValue1.SelectedValue ?? "";
            favReport.chartValue2 = lstValue2.SelectedValue ?? "";
            favReport.filterSetGuid = lstFilterSet.SelectedValue;
            favReport.spiderFilter = lstSpiderFilter.SelectedValue ?? "";
            favReport.groupBy = lstGroupBy.SelectedValue ?? "";
            favReport.seoCompetitorId = GetSelectedSeoIdValue(lstSeoCompetitor);
            favReport.seoSearchEngineId = GetSelectedSeoIdValue(lstSeoSearchEngine);
            favReport.seoKeywordId = GetSelectedSeoIdValue(lstSeoKeyword);
            // The collection guid comes from the session request, not from a control.
            favReport.seoCollectionGuid = ReportRequestData.reportSettings.SeoCollectionGuid;

            return true;
        }

        /// <summary>
        /// Same name check as the report-item path. It fills only the name, date range, question
        /// id, row count, trimmed resource path and filter set, leaving the sort, chart, spider and
        /// SEO fields unset.
        /// </summary>
        bool SaveFavorite_Interactive(FavoriteReportRequest favReport, out string errorText)
        {
            errorText = "";

            if (txtName_Int.Text.Trim().Length == 0)
            {
                errorText = GlobalStrings.Error_Favorite_EmptyName;
                return false;
            }

            favReport.friendlyName = txtName_Int.Text.Trim();
            favReport.dateRangeType = (ReportRequestDateRangeOption)Enum.Parse(typeof(ReportRequestDateRangeOption), lstDateRange_Int.SelectedValue, true);
            favReport.reportId = lstInteractiveQuestions.SelectedValue;
            favReport.rowCount = int.Parse(lstRows_Int.SelectedValue);
            favReport.interactiveFilePath = txtResourceURL.Text.Trim();
            favReport.filterSetGuid = lstFilterSet_Int.SelectedValue;

            return true;
        }

        /// <summary>
        /// Returns 0 for a hidden or empty list or a non-numeric selection, which matches the
        /// "greater than 0" tests SetValues uses to decide whether an id was set. A selected "12"
        /// gives 12, and "" gives 0.
        /// </summary>
        private int GetSelectedSeoIdValue(EvbeDex.HyperControls.DropDownSetting lstTarget)
        {
            if(lstTarget.Visible == false)
            {
                return 0;
            }

            if(lstTarget.Items.Count == 0)
            {
                return 0;
            }

            int val;
            if(int.TryParse(lstTarget.SelectedValue, out val) == false)
            {
                val = 0;
            }

            return val;
        }
    }
}
