/*
 * Builds the settings bar of a report page and reads it back. The bar has date pickers and menus
 * for chart type and columns, grouping, sorting, filter sets, spiders, SEO engine, site and
 * keyword, servers and table rows. InitMenusFromReport fills each menu and sets its visibility
 * from TheReportItem, the site settings, the current user and SEO service data. LoadMenuDefaults
 * checks default entries in those built menus, and FillReportSettings copies the checked values,
 * dates and active filter set into a ReportSettings. The Selected* properties carry this state
 * between the controls and the rest of the code, and most menu getters return an empty string or 0
 * when their menu is hidden. The last spider chosen on a postback is kept in session and restored
 * as a default.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;

using SSWeb.HelperClasses;
using static SSWeb.HelperClasses.Strings.Client;
using SSWeb.HelperClasses.Utility;
using SSWeb.HelperClasses.Licensing;
using SSWeb.HelperClasses.Reports;
using RalveLia.Config;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.V3;

using EvbeDex.Web.WebControls;
using RalveLia.Config.SEO;
using EvbeDex.Common;
using EvbeDex.Common.Utilities;
using EvbeDex.Common.Utilities.Text;
using EvbeDex.Common.Licensing;
using EvbeDex.Common.Licensing.Models;

namespace SSWeb.UserControls
{
    /// <summary>
    /// User control whose state lives in its child date pickers and menus. The properties translate
    /// between those controls and plain report values, and the public methods build the menus, load
    /// their defaults and copy the selections into a ReportSettings.
    /// </summary>
    public class ReportSettingsBar : System.Web.UI.UserControl
    {
        /// <summary>
        /// Maximum width passed to the text-shortening helpers for the captions of filter sets, SEO
        /// engines, keywords, sites and spiders. The main-site entry of the SEO site menu is
        /// shortened without an ellipsis.
        /// </summary>
        private const int TextColumnsToShow = 40;

        /// <summary>
        /// Range picker used by most reports. In SingleDate mode its Date feeds both
        /// SelectedDateStart and SelectedDateEnd.
        /// </summary>
        protected DatePicker ReportDateRange;
        /// <summary>
        /// Single-date picker shown instead of the range for SEO reports whose control visibility
        /// has no date range. It is read through SelectedDate.
        /// </summary>
        protected DatePicker ReportDatePicker;
        protected MenuBar reportMenuLine2;
        protected MenuItem ChartMenu;
        protected MenuItem GroupMenu;
        protected MenuItem SortMenu;
        protected MenuItem FilterSetMenu;
        protected MenuItem SpiderMenu;
        protected MenuItem SEOEngineMenu;
        protected MenuItem SEOSiteMenu;
        protected MenuItem SEOKeywordMenu;
        protected MenuItem ServerMenu;
        protected MenuItem TableMenu;

        /// <summary> Report to load for setting the settings  </summary>
        public ReportItem TheReportItem { get; set; }

        /// <summary> returns the selected start date for the report </summary>
        public DateTime? SelectedDateStart
        {
            get {
                // In single-date mode the start and the end are the same picked date, so reading
                // the range gives a zero-length span.
                if (ReportDateRange.Mode == DatePicker.Modes.SingleDate)
                    return ReportDateRange.Date;
                return ReportDateRange.StartDate;
            }
            set { ReportDateRange.StartDate = value.Value; }
        }

        /// <summary> returns the selected end date for the report </summary>
        public DateTime? SelectedDateEnd
        {
            get
            {
                if (ReportDateRange.Mode == DatePicker.Modes.SingleDate)
                    return ReportDateRange.Date;
                return ReportDateRange.EndDate;
            }
            set { ReportDateRange.EndDate = value.Value; }
        }

        /// <summary> returns the selected single date for the report </summary>
        public DateTime? SelectedDate
        {
            get
            {
                // An empty single-date picker reads as the current UTC time, so this getter never
                // returns null.
                if(!ReportDatePicker.Date.HasValue)
                    return DateTime.UtcNow;
                return ReportDatePicker.Date;
            }
            set
            {
                ReportDatePicker.Date = value.Value;
            }
        }

        /// <summary>Get the number of rows to show for the report </summary>
        public int SelectedTableRows
        {
            get
            {
                // Reads the checked entry of the rowCount group. With nothing checked the result
                // is int.MaxValue, which GetMaxRowsToShow later caps at GetMaxRowOption. A checked
                // 0 entry is passed on as 0, which selects the last configured option.
                var val = TableMenu.CheckedValueInt("rowCount");
                if (val == null)
                    return int.MaxValue;
                return val.GetValueOrDefault();
            }
            set
            {
                // LoadMenuDefaults sets this to the user's DefaultRowCount.
                TableMenu.CheckItem(value, "rowCount");
            }
        }

        /// <summary>
        /// Get the selected SEO Search Engine.
        /// </summary>
        public int SelectedSeoEngine
        {
            get 
            {
                // A hidden engine menu (a non-SEO report, or no enabled engines) reads as 0.
                // FillReportSettings resolves a name only for ids above 0.
                if (!SEOEngineMenu.Visible)
                    return 0;

                var seoEngineId = SEOEngineMenu.CheckedValueInt();
                if (seoEngineId == null)
                    return 0;
                return seoEngineId.GetValueOrDefault();
            }
            set 
            {
                SEOEngineMenu.CheckItem(value);    
            }
        }

        /// <summary>
        /// Get the selected SEO Engine keyword.
        /// </summary>
        public int SelectedSeoKeyword
        {
            get 
            {
                // The menu is hidden when no collection matched the query string or the collection
                // has no enabled keywords. 0 means no keyword.
                if (!SEOKeywordMenu.Visible)
                    return 0;
                
                var seoSettingsKeywordId = SEOKeywordMenu.CheckedValueInt();
                if (seoSettingsKeywordId == null)
                    return 0;

                return seoSettingsKeywordId.GetValueOrDefault();
            }
            set 
            {
                SEOKeywordMenu.CheckItem(value);    
            }
        }

        /// <summary>
        /// Get the selected SEO Engine site.
        /// </summary>
        public int SelectedSeoSite
        {
            get 
            {
                // The menu may hold the main site as well as competitors. 0 means none, and
                // FillReportSettings stores the value as CompetitorId.
                if (!SEOSiteMenu.Visible)
                    return 0;
                                

                var seoSettingsCompetitorId = SEOSiteMenu.CheckedValueInt();
                if (seoSettingsCompetitorId == null)
                    return 0;

                return seoSettingsCompetitorId.GetValueOrDefault();
            }
            set 
            {
                SEOSiteMenu.CheckItem(value);    
            }
        }

        /// <summary> returns the selected server for the report </summary>
        public int SelectedServer
        {
            get 
            {
                // The menu is shown only for admin_ reports outside the Standard edition. The All
                // entry has value 0, so choosing it and hiding the menu both give 0.
                if (!ServerMenu.Visible)
                    return 0;

                var srvrId = ServerMenu.CheckedValueInt();
                if (srvrId == null)
                    return 0;

                return srvrId.GetValueOrDefault();
            }
            set 
            { 
                ServerMenu.CheckItem(value); 
            }
        }
        
        /// <summary> returns the selected Spider for the report </summary>
        public string SelectedSpider
        {
            get 
            {
                // The menu is hidden outside the eight spider reports listed in CreateSpiderMenu,
                // and when the site has no spiders.
                if (!SpiderMenu.Visible)
                    return string.Empty;

                var mySpider = SpiderMenu.CheckedValue();
                // No checked spider falls back to "Googlebot". The empty value of the checked
                // "all spiders" entry, as a hidden menu's, filters no spider.
                if (!SpiderMenu.CheckedItems().Any())
                    return "Googlebot";
                return mySpider.ToString();
            }
            set 
            { 
                // LoadMenuDefaults restores the session's last spider through this setter.
                SpiderMenu.CheckItem(value);
            }
        }

        /// <summary> returns the selected Sort for the report </summary>
        public string SelectedSort
        {
            get 
            {
                // Values are the lower-cased SortString of a column, as built in CreateSortMenu.
                if (!SortMenu.Visible) return "";

                return SortMenu.CheckedValue();
            }
            set
            {
                SortMenu.CheckItem(value);
            }
        }

        /// <summary> returns the selected chart type for the report </summary>

        public string SelectedChartType
        {
            get 
            {
                if (!ChartMenu.Visible)
                    return "";

                // Reads only the chart type group, so the column items in the same menu do not
                // affect the result. Values are NONE, AREA, BAR, LINE or PIE3D.
                return ChartMenu.CheckedValue("MenuChartType");
            }
            set 
            { 
                ChartMenu.CheckItem(value, "MenuChartType");
            }
        }

        /// <summary> returns the selected list of chart values for the report </summary>
        public List<string> SelectedChartValues
        {
            get 
            {
                // Column items are told apart from chart type items by the mnuValue_ id prefix.
                // Their values are lower-cased column ids, and the list is read even when the menu
                // is hidden.
                return ChartMenu.CheckedItems().Where(p => p.ID.StartsWithInvariant("mnuValue_")).Select(p => p.Value).ToList();
            }
            set
            {
                // Every column item is rechecked and ends up checked only if its value matches one
                // of the given strings, so an empty list unchecks all columns.
                foreach (var m in ChartMenu.Items.Cast<MenuItem>().Where(p => p.ID.StartsWithInvariant("mnuValue_")))
                    m.Checked = value.Any(p => m.Value.EqualsInvariant(p.ToString()));
            }

        }

        /// <summary> Set or get the report group by per hour/day/week/month selection </summary>
        public string SelectedGroup
        {
            get 
            {
                // Values are lower-case keys such as daily or weekly. LoadMenuDefaults checks
                // daily.
                if (!GroupMenu.Visible)
                    return "";
                return GroupMenu.CheckedValue();
            }
            set
            {
                GroupMenu.CheckItem(value);
            }
        }

        /// <summary> Set or get the report filter set selection </summary>
        public string SelectedFilterSet
        {
            get 
            {
                // Values are filter set guids, and the None entry has an empty value.
                // ActiveFilterSetContent resolves these to filter text.
                if (!FilterSetMenu.Visible)
                    return "";

                return FilterSetMenu.CheckedValue();
            }
            set
            {
                FilterSetMenu.CheckItem(value);
            }
        }

        /// <summary>
        /// Kept in session state so that the spider chosen on one postback becomes the default when
        /// the menus are reset in a later request. FillReportSettings writes it and
        /// LoadMenuDefaults reads it.
        /// </summary>
        private string LastSelectedSpider
        {
            get
            {
                // A missing session entry reads as an empty string.
                return (string)Session["lastSelectedSpider"] ?? "";
            }
            set
            {
                Session["lastSelectedSpider"] = value;
            }
        }

        /// <summary>
        /// Chart type items are added during init, so they exist before InitMenusFromReport appends
        /// the separator and the column items after them.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            CreateChartTypeMenu();
        }

        protected void Page_Load(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Gets the filter string for the active filter set
        /// </summary>
        /// <param name="name">[out] name of the filterset used, empty if no filters selected</param>
        /// <returns>list of filters in a string</returns>
        private string ActiveFilterSetContent(out string name)
        {
            // Resolves the checked filter set against the active user's saved sets and joins that
            // set's filter lines. The name output is the guid of the set used.
            name = "";

            // A selection equal to this fixed value yields no filters and an empty name.
            if (SelectedFilterSet == "32A21FBCC3ED4d24A2E81ABB427296FC")
                return "";

            var auth = HelperClasses.Authentication.ActiveAccount;
            // The user record is looked up on every call by the active account's site id and user
            // name. If there is no user, no filters are returned.
            var activeUser = ConfigUser.GetOne(auth.SiteID, auth.Username, false);

            if (activeUser == null)
                return "";

            FilterSet currentSet = null;
            // The loop does not stop at a match, so if several sets share a guid the last one
            // wins.
            foreach (var f in activeUser.filterSets)
            {
                if (f.guid == SelectedFilterSet)
                {
                    name = f.guid;
                    currentSet = f;
                }
            }

            // Only a non-empty selection with no matching set falls back to the user's default
            // set. The None entry's empty value gets no fallback and yields no filters.
            if (currentSet == null && SelectedFilterSet != "")
            {
                foreach (var f in activeUser.filterSets)
                {
                    if (f.guid == activeUser.DefaultFilterSetGuid)
                    {
                        name = f.guid;                        
                        currentSet = f;
                    }
                }
            }

            if (currentSet == null)
                return "";

            var sb = new StringBuilder();
            // Empty filter entries are skipped. Each kept entry is trimmed and followed by CRLF,
            // and the final Trim drops the trailing break. For example, entries "a ", "" and "b"
            // give a, CRLF, b.
            foreach (var theFilter in currentSet.filters)
            {
                if (theFilter.Length > 0)
                {
                    sb.Append(theFilter.Trim());
                    sb.Append("\r\n");
                }
            }
            return sb.ToString().Trim();
        }

        /// <summary>
        /// Returns report rows to return for the report
        /// </summary>
        /// <param name="numRows">max number of rows to return or -1 to get defaults</param>
        /// <returns>the number of rows for the report</returns>
        private int GetMaxRowsToShow(int numRows)
        {
            // Maps a requested row count to the count actually used, with options taken from the
            // comma-separated RowOptionsList. Example with options 10,50,100 and GetMaxRowOption
            // returning 100: -1 with a user default of 25 gives 10, 0 gives 100, 500 gives 100 and
            // 30 gives 30.
            var auth = HelperClasses.Authentication.ActiveAccount;
            var user = ConfigUser.GetOne(auth.SiteID, auth.Username, false);

            var rowOptions = AppConfigFile.Settings.RowOptionsList.Split(',');

            //number of rows to show in the report
            var rows = (user != null) ? user.DefaultRowCount : 10;

            // With -1, the user's default row count (10 without a user) is used only if it appears
            // in the configured options. Otherwise the first option is used.
            if (numRows == -1)
            {
                //get defaults from config file if the number submitted is -1
                rows = rowOptions.Any(s => s == rows.ToString()) ? rows : Convert.ToInt32(rowOptions[0]);

            } else if ( numRows == 0) 
            {
                // Zero selects the last configured option. CreateTableRowsMenu labels a 0 option
                // as all rows.
                rows = Convert.ToInt32(rowOptions[rowOptions.Length - 1]);
            } else
            {
                // Any other value is capped at GetMaxRowOption. This includes int.MaxValue from an
                // unchecked row menu and negatives other than -1.
                var maxRow = MiscFunctions.GetMaxRowOption();
                rows = (numRows < maxRow) ? numRows : maxRow;
            }

            return rows;
        }

        /// <summary>
        /// Creates all the Report Settings Bar Menus based on the report that was loaded 
        /// and whether the report is a SEO Report. This method uses TheReportItem.
        /// </summary>
        /// <param name="siteSettings">The configured site setting</param>
        /// <param name="currentUser">The current user</param>
        /// <param name="isSeoReport">Whether the report is a SEO report</param>
        public void InitMenusFromReport(RalveLia.Config.ConfigSiteSettings siteSettings, ConfigUser currentUser, bool isSeoReport)
        {
            //Report is not loaded. Hide all settings and no further processing
            if (TheReportItem == null)
            {
                // With no report every menu is hidden, but the two date pickers keep their
                // visibility.
                TableMenu.Visible = false;
                ChartMenu.Visible = false;
                GroupMenu.Visible = false;
                SortMenu.Visible = false;
                FilterSetMenu.Visible = false;
                SpiderMenu.Visible = false;
                SEOEngineMenu.Visible = false;
                SEOSiteMenu.Visible = false;
                SEOKeywordMenu.Visible = false;
                ServerMenu.Visible = false;
                return;
            }

            // Fetched for every report. For non-SEO reports it has no effect, because each use is
            // combined with isSeoReport.
            var seoReportControlVisibility = SeoReportHelper.GetSeoReportControlVisibility(TheReportItem.ReportID);

            ConfigSeoSettings theSiteSeoSettings = null;
            SeoCollection theSeoCollection = null;
            // The empty engine list and the null settings and collection stand for a non-SEO
            // report. The SEO menu builders check isSeoReport before touching them.
            var siteSeoSearchEngines = new SeoSearchEngine[] { };

            if (isSeoReport)
            {
                siteSeoSearchEngines = ServiceCommunication.GetSeoSearchEngines(siteSettings.ServerID);
                theSiteSeoSettings = ServiceCommunication.GetSeoSettings(siteSettings.SiteID);
                // The SEO collection is chosen by the collection query parameter. Without a
                // matching guid, theSeoCollection stays null and the keyword and site menus stay
                // empty.
                var collectionGuid = Request.QueryString["collection"] ?? "";
                if (collectionGuid.HasValue())
                {
                    // The first collection with that guid is used.
                    var collection = theSiteSeoSettings.collections.Where(c => c.guid == collectionGuid).ToArray();
                    if (collection.Length > 0) theSeoCollection = collection[0];
                }
            }

            //show datepicker with single date if SEO Report Bar and not ShowDateRange
            if (isSeoReport && !seoReportControlVisibility.ShowDateRange)
            {
                // Exactly one of the two pickers is visible. TryGetDateRangeFromDatePicker and
                // SetDateRangeToDatePickerIfEmpty branch on which one it is.
                ReportDatePicker.Visible = true;
                ReportDateRange.Visible = false;
            }
            else
            {
                ReportDatePicker.Visible = false;
                ReportDateRange.Visible = true;
            }

            //set chart menu resource to Map for GEO reports, as they are on the ChartMenu
            ChartMenu.ResourceID = TheReportItem.ReportID.StartsWithInvariant("GEO_") ? "@Map" : "@Chart";

            //chart visibility
            ChartMenu.Visible = TheReportItem.ChartRenderEngine == "DEFAULT"; //cannot change type of a custom chart engine chart

            //set type of chart to the report's default value (only the first time the report is loaded not on each postback)
            if (TheReportItem.ChartRenderInfo != "" && !IsPostBack)
            {
                // Checks the item whose value equals ChartRenderInfo and unchecks the rest of the
                // chart type group. On postbacks this step is skipped.
                foreach (var m in ChartMenu.Items.Cast<MenuItem>().Where(m => m.GroupID == "MenuChartType"))                
                    m.Checked = m.Value == TheReportItem.ChartRenderInfo;
            }

            //create the other menus (need to happen after Chart Section)
            CreateChartValueMenu();
            CreateTableRowsMenu(isSeoReport, seoReportControlVisibility);
            CreateSortMenu();
            CreateGroupMenu();

            // Needs CreateGroupMenu first because it checks the item count. The menu is shown when
            // the report lists group options, or for SEO reports whose visibility allows grouping,
            // and at least one item exists. Options with unrecognised names alone leave the menu
            // empty and hidden.
            GroupMenu.Visible = ((TheReportItem.GroupByOptions != null && TheReportItem.GroupByOptions.Count > 0) || (isSeoReport && seoReportControlVisibility.ShowGroupBy)) && GroupMenu.Items.Count > 0;

            // Filter sets come from the user, spiders from the spider service and servers from the
            // server config. The three SEO builders share the settings and collection loaded
            // above.
            CreateFilterSetMenu(currentUser, isSeoReport);
            CreateSpiderMenu(siteSettings);
            CreateSeoEngineMenu(isSeoReport, theSiteSeoSettings, seoReportControlVisibility, siteSeoSearchEngines);
            CreateSeoSiteMenu(isSeoReport, theSeoCollection, seoReportControlVisibility, theSiteSeoSettings);
            CreateSeoKeywordMenu(isSeoReport, theSiteSeoSettings, seoReportControlVisibility, theSeoCollection);
            CreateServerMenu();

            // These last checks must stay after CreateChartValueMenu, which would otherwise show
            // the chart again. Matching is by substring, so any id containing the text is
            // affected.
            if (TheReportItem.ReportID.ContainsInvariant("SEO_PhraseSources"))
            {
                ChartMenu.Visible = false;
            }

            if (TheReportItem.ReportID.ContainsInvariant("SEO_KeywordSources"))
            {
                ChartMenu.Visible = false;
            }
        }

        /// <summary>
        /// Resetting all the Report Setting Bar menu items to their defaults for the currently loaded report.
        /// </summary>
        /// <param name="currentUser">Currently active user</param>
        public void LoadMenuDefaults(ConfigUser currentUser)
        {
            // Must run after InitMenusFromReport, because the SEO defaults below read the first
            // item of each built menu.
            if (TheReportItem == null) return;

            //add to each type of bar only if menu is present
            if (TheReportItem.ChartRenderInfo != "")
            {
                SelectedChartType = TheReportItem.ChartRenderInfo;
            }
            // ChartYColumns is split on commas, and the setter unchecks every column not listed.
            SelectedChartValues = TheReportItem.ChartYColumns.Split(',').ToList();
            if (currentUser != null)
            {
                // Without a user the row selection is left as it was.
                SelectedTableRows = currentUser.DefaultRowCount;
            }
            SelectedSort = TheReportItem.DefaultSort;
            // The filter set comes from the filterSet query parameter first, then the user's
            // default set, and otherwise the None entry's empty value.
            SelectedFilterSet = Request.QueryString["filterSet"] ?? currentUser?.DefaultFilterSetGuid ?? "";
            SelectedSpider = LastSelectedSpider;
            // Each SEO menu defaults to its first item. For the site menu that is the main site
            // when it was included. An empty menu gives 0.
            SelectedSeoEngine = SEOEngineMenu.Items.Count > 0 ? int.Parse(SEOEngineMenu.Items[0].Value) : 0;
            SelectedSeoKeyword = SEOKeywordMenu.Items.Count > 0 ? int.Parse(SEOKeywordMenu.Items[0].Value) : 0;
            SelectedSeoSite = SEOSiteMenu.Items.Count > 0 ? int.Parse(SEOSiteMenu.Items[0].Value) : 0;
            // 0 is the value of the All server entry. Grouping is reset to daily regardless of the
            // report's DefaultGroupBy.
            SelectedServer = 0;
            SelectedGroup = "daily";
        }

        /// <summary>
        /// Sets the datePicker dates to the defined variables
        /// </summary>
        /// <param name="startDate">the start date to set</param>
        /// <param name="endDate">the end date to set</param>
        public void SetDateRangeToDatePicker(DateTime startDate, DateTime endDate)
        {
            // Orders the pair before writing, so a reversed pair is still stored as an ascending
            // range. For example, a start on day 10 and an end on day 1 become day 1 to day 10.
            if (startDate > endDate)
            {
                var tmpDate = startDate;
                startDate = endDate;
                endDate = tmpDate;
            }

            SelectedDateStart = startDate;
            SelectedDateEnd = endDate;
        }

        /// <summary>
        /// Sets the datePicker dates to the defined variables if they are empty
        /// </summary>
        /// <param name="startDate">the start date to set</param>
        /// <param name="endDate">the end date to set</param>
        public void SetDateRangeToDatePickerIfEmpty(DateTime startDate, DateTime endDate)
        {
            // In range mode existing dates win, and the range is set only when either end is
            // missing. In single-date mode the date is always overwritten with startDate, and
            // endDate is not used.
            if (ReportDateRange.Visible)
            {
                if ((!ReportDateRange.StartDate.HasValue) || (!ReportDateRange.EndDate.HasValue))
                {
                    SetDateRangeToDatePicker(startDate, endDate);
                }
            }
            else
            {
                SelectedDate = startDate;
            }
        }

        /// <summary>
        /// Fills report settings for creating the report
        /// </summary>
        /// <param name="reportSettings">the report settings to fill</param>
        public void FillReportSettings(RalveLia.Config.ConfigSiteSettings siteSettings, ReportSettings reportSettings, bool IsSeo)
        {
            // A rows query parameter overrides the menu, and values below -1 are raised to -1. So
            // rows=-5 asks for the default row count and rows=0 for the last option.
            var maxRow = Request.QueryString["rows"] != null ? GetMaxRowsToShow(Math.Max(int.Parse(Request.QueryString["rows"]), -1)) : GetMaxRowsToShow(SelectedTableRows);

            //set the dates
            var startDate = IsSeo && !reportSettings.ReportItemId.ToLower().Contains("trend") ? SelectedDate.GetValueOrDefault() : SelectedDateStart.GetValueOrDefault();
            // SEO reports whose id lacks "trend" show a single date, so start and stop both take
            // that date. Other reports use the two range ends.
            var stopDate = IsSeo && !reportSettings.ReportItemId.ToLower().Contains("trend") ? SelectedDate.GetValueOrDefault() : SelectedDateEnd.GetValueOrDefault();
            // A missing date reads as DateTime.MinValue through GetValueOrDefault and leaves the
            // existing setting unchanged.
            if (startDate != DateTime.MinValue)
            {                
                reportSettings.StartDate = startDate;
            }

            if (stopDate != DateTime.MinValue)
            {                
                reportSettings.StopDate = stopDate;
            }

            reportSettings.MaxRows = maxRow;
            reportSettings.OrderBy = SelectedSort;
            reportSettings.ChartType = SelectedChartType;
            reportSettings.ChartYVals = SelectedChartValues;
            // FilterSetName is filled through the out parameter in the same call that returns the
            // filter text.
            reportSettings.Filters = ActiveFilterSetContent(out reportSettings.FilterSetName);
            // Only postbacks store the spider in session. A first load reads it without saving it.
            if (IsPostBack)
                LastSelectedSpider = SelectedSpider;
            reportSettings.SpiderFilter = SelectedSpider;
            reportSettings.CompetitorId = SelectedSeoSite;
            reportSettings.SeoSearchEngineId = SelectedSeoEngine;
            reportSettings.KeywordId = SelectedSeoKeyword;
            reportSettings.GroupBy = SelectedGroup;
            reportSettings.ServerId = SelectedServer;
            // The collection guid is copied straight from the query string, the same parameter
            // InitMenusFromReport used to pick the collection.
            reportSettings.SeoCollectionGuid = Request.QueryString["collection"] ?? "";            

            if (siteSettings != null)
            {
                // Engines and SEO settings are fetched again here to turn the selected ids into
                // display names. Only ids above 0 are looked up.
                SeoSearchEngine[] siteSeoSearchEngines = ServiceCommunication.GetSeoSearchEngines(siteSettings.ServerID);
                var currentSeoSettings = ServiceCommunication.GetSeoSettings(siteSettings.SiteID);

                if (reportSettings.CompetitorId > 0)
                {
                    reportSettings.CompetitorName = ReportHelper.GetSeoCompetitorName(reportSettings.CompetitorId, currentSeoSettings);
                }

                if (reportSettings.SeoSearchEngineId > 0)
                {
                    reportSettings.SearchEngineName = ReportHelper.GetSeoSearchEngineName(reportSettings.SeoSearchEngineId, currentSeoSettings, siteSeoSearchEngines);
                }

                if (reportSettings.KeywordId > 0)
                {
                    reportSettings.KeywordText = ReportHelper.GetSeoKeywordText(reportSettings.KeywordId, currentSeoSettings);
                }
            }
        }

        /// <summary>
        /// Tries to get the selected dates from the DatePicker
        /// </summary>
        /// <param name="startDate">[out] the start datetime</param>
        /// <param name="endDate">[out] the end datetime</param>
        /// <param name="errorText">[out] potential error</param>
        /// <returns>true/false</returns>
        public bool TryGetDateRangeFromDatePicker(out DateTime startDate, out DateTime endDate, out string errorText)
        {
            // Both outputs start as the current local time, so they are set even when false is
            // returned.
            startDate = DateTime.Now;
            endDate = DateTime.Now;
            errorText = "";
            try
            {
                // An incomplete range is accepted only when the single-date picker is visible.
                // SelectedDate never returns null, so in that mode this check passes.
                if ((!SelectedDateStart.HasValue || !SelectedDateEnd.HasValue))
                {
                    if (!ReportDatePicker.Visible || !SelectedDate.HasValue)
                    {
                        errorText = frmViewReports.Error_DatePickerHasNoDate;
                        return false;
                    }
                }

                // Single-date mode fills only startDate, and endDate keeps the current time set
                // above.
                if (ReportDatePicker.Visible)
                {
                    startDate = SelectedDate.Value;
                }
                else if (SelectedDateStart.Value <= SelectedDateEnd.Value)
                {
                    // A reversed range is swapped, as in SetDateRangeToDatePicker.
                    startDate = SelectedDateStart.Value;
                    endDate = SelectedDateEnd.Value;
                }
                else
                {
                    startDate = SelectedDateEnd.Value;
                    endDate = SelectedDateStart.Value;
                }
            }
            catch (Exception ex)
            {
                // Any exception while reading the pickers becomes a formatted error text and a
                // false result instead of propagating.
                errorText = string.Format(frmViewReports.Error_FailedRetrieveDatePickerDates, ex.Message);
                return false;
            }

            return true;
        }


        private void CreateChartTypeMenu()
        {
            // Five fixed chart types in the MenuChartType group. Each key is both the item value
            // and the id suffix, and it is matched against ChartRenderInfo in InitMenusFromReport.
            IEnumerable<MenuItem> Items = new Dictionary<string, string>
            {
                {"NONE", GlobalStrings.ChartType_None},
                {"AREA", GlobalStrings.ChartType_Area},
                {"BAR", GlobalStrings.ChartType_Bar},
                {"LINE", GlobalStrings.ChartType_Line},
                {"PIE3D", GlobalStrings.ChartType_Pie}
            }.Select(o => new MenuItem
            {
                Checkable = true,
                Checkgroup = "MenuChartType",
                ID = "MenuChartType_" + o.Key,
                Text = o.Value,
                Value = o.Key
            });

            ChartMenu.Items.AddRange(Items);
        }

        private void CreateChartValueMenu()
        {
            // first stays false until a chartable column is seen. It makes the separator appear
            // once, before the first column item, and later decides visibility.
            bool first = false;
            foreach (var col in TheReportItem.TableColumns)
            {
                if (!col.CanChart) continue;
                if (!first)
                {
                    ChartMenu.Items.Add(new MenuItem { ID = "mnuChartValueSeparator", Mode = MenuItem.Modes.Separator });
                }
                first = true;
                // Header text comes from the resource @ReportHeader_ plus HeaderResourceID, or
                // plus ColumnID when HeaderResourceID is empty, with <br> turned into a space.
                var headerText = ResourceManager.GetGlobalResourceString("@ReportHeader_" + (string.IsNullOrEmpty(col.HeaderResourceID) ? col.ColumnID : col.HeaderResourceID)).Replace("<br>", " ");

                // A column starts checked when its id is in the report's comma-separated
                // ChartYColumns.
                var chartYColumn = TheReportItem.ChartYColumns.Split(',').Any(p => p.EqualsInvariant(col.ColumnID));
                ChartMenu.Items.Add(new MenuItem { Checked = chartYColumn, Checkable = true, ID = "mnuValue_" + col.ColumnID, Text = headerText, Value = col.ColumnID.ToLowerInvariant() });
            }

            // The menu is visible only if at least one chartable column exists and the report is
            // neither pages_notindexed nor pages_indexed_nothitbypeople.
            ChartMenu.Visible = first && TheReportItem.ReportID != "pages_notindexed" && TheReportItem.ReportID != "pages_indexed_nothitbypeople";
        }

        /// <summary>
        /// Creates a filter set menu based on the config file for the currently logged in user. This method will
        /// only create the menu for particular reports
        /// </summary>
        /// <param name="currentUser">The active user</param>
        /// <param name="isSeoReport">Determines if the report is to be a SEO report, SEO reports get no filter sets</param>
        private void CreateFilterSetMenu(ConfigUser currentUser, bool isSeoReport)
        {
            // Filter sets are offered only for non-SEO reports whose id contains neither act_ nor
            // _trend, and only when there is a known user.
            if (!isSeoReport && !TheReportItem.ReportID.ContainsInvariant("act_") && !TheReportItem.ReportID.ContainsInvariant("_trend") && currentUser != null)
            {
                // The None entry has an empty value, which ActiveFilterSetContent treats as no
                // filter.
                FilterSetMenu.Items.Add(new MenuItem { Text = GlobalStrings.None, Value = "", Checkable = true, Checkgroup = "mnuFilter" });
                foreach (var theFilterSet in currentUser.filterSets.OrderBy(f => f.name))
                {
                    var theText = TextHelper.SizeDownStringElipses(theFilterSet.name, TextColumnsToShow);
                    FilterSetMenu.Items.Add(new MenuItem { Text = theText, Value = theFilterSet.guid, Checkable = true, Checkgroup = "mnuFilter" });
                }
            }

            // More than one item means at least one saved set exists besides None.
            FilterSetMenu.Visible = FilterSetMenu.Items.Count > 1;
        }

        /// <summary>
        /// Creates a group by menu. The menu items cannot be changed, the menu chosed should be set in the report itself
        /// </summary>
        private void CreateGroupMenu()
        {
            // Only the six known option names become items, keyed in lower case so that duplicates
            // collapse, and unknown names are dropped. Without report options, daily, weekly,
            // monthly and quarterly are offered.
            var Items = new Dictionary<string, string>();
            if (TheReportItem.GroupByOptions != null && TheReportItem.GroupByOptions.Count > 0)
            {
                foreach (string s in TheReportItem.GroupByOptions)
                {
                    switch (s.ToLowerInvariant())
                    {
                        case "hourly":
                            Items["hourly"] = GlobalStrings.Hour;
                            break;
                        case "daily":
                            Items["daily"] = GlobalStrings.Day;
                            break;
                        case "weekly":
                            Items["weekly"] = GlobalStrings.Week;
                            break;
                        case "monthly":
                            Items["monthly"] = GlobalStrings.Month;
                            break;
                        case "quarterly":
                            Items["quarterly"] = GlobalStrings.Quarter;
                            break;
                        case "dayofweek":
                            Items["dayofweek"] = GlobalStrings.DayOfWeek;
                            break;
                    }
                }
            }
            else
            {
                Items["daily"] = GlobalStrings.Day;
                Items["weekly"] = GlobalStrings.Week;
                Items["monthly"] = GlobalStrings.Month;
                Items["quarterly"] = GlobalStrings.Quarter;
            }

            // An item starts checked when its key equals the report's DefaultGroupBy.
            var groupBy = Items.Select(o => new MenuItem
            {
                Checkable = true,
                Checked = TheReportItem.DefaultGroupBy.HasValue() && o.Key.EqualsInvariant(TheReportItem.DefaultGroupBy),
                Checkgroup = "mnuGroup",
                ID = "mnuGroup_" + o.Key,
                Text = o.Value,
                Value = o.Key
            });

            //clear first then add items
            GroupMenu.Items.Clear();
            GroupMenu.Items.AddRange(groupBy);
        }

        private void CreateSeoEngineMenu(bool isSeoReport, ConfigSeoSettings siteSeoSettings, SeoReportControlVisibility ctrlVisibility, SeoSearchEngine[] siteSeoSearchEngines)
        {
            // Only engines whose ids are enabled in the site SEO settings are listed.
            if (isSeoReport && ctrlVisibility.ShowSearchEngines)
            {
                foreach (var sse in siteSeoSearchEngines.Where(s => siteSeoSettings.EnabledSearchEngineIds.Contains(s.id)))
                {
                    var theText = TextHelper.SizeDownStringElipses(sse.name, TextColumnsToShow);
                    SEOEngineMenu.Items.Add(new MenuItem { Text = theText, Value = sse.id.ToString(), Checkable = true, Checkgroup = "SEOEngineMenu" });
                }
            }
            SEOEngineMenu.Visible = SEOEngineMenu.Items.Count > 0;
        }

        private void CreateSeoKeywordMenu(bool isSeoReport, ConfigSeoSettings siteSeoSettings, SeoReportControlVisibility ctrlVisibility, SeoCollection theSeoCollection)
        {
            if (isSeoReport && ctrlVisibility.ShowKeywords && theSeoCollection != null)
            {
                // Keywords must be enabled and part of the chosen collection, and at most
                // maxKeywords are listed.
                var keywords = siteSeoSettings.EnabledKeywords;
                keywords = keywords.Where(k => theSeoCollection.keywordIds.Contains(k.id)).ToArray();
                for (int i = 0; i < keywords.Length && i < siteSeoSettings.maxKeywords; i++)
                {
                    // The phrase is HTML-encoded before shortening, so the shortening applies to
                    // the encoded text, where an ampersand already takes five characters.
                    var theText = TextHelper.SizeDownStringElipses(HttpUtility.HtmlEncode(keywords[i].searchPhrase), TextColumnsToShow);
                    SEOKeywordMenu.Items.Add(new MenuItem
                    {
                        Checkable = true,
                        Checkgroup = "SEOKeywordMenu",                        
                        Text = theText,
                        Value = keywords[i].id.ToString()
                    });
                }
            }
            SEOKeywordMenu.Visible = SEOKeywordMenu.Items.Count > 0;
        }

        private void CreateSeoSiteMenu(bool isSeoReport, SeoCollection theSeoCollection, SeoReportControlVisibility ctrlVisibility, ConfigSeoSettings siteSeoSettings)
        {
            if (isSeoReport && ctrlVisibility.ShowCompetitors && theSeoCollection != null)
            {
                // The main site is added first when the visibility asks for it and the site is
                // among the enabled competitors. It does not count against maxCompetitors. For
                // example, with maxCompetitors 3 and five matching competitors, the menu gets four
                // items.
                if (ctrlVisibility.IncludeMainSiteWithCompetitors)
                {
                    var siteInList = siteSeoSettings.EnabledCompetitors.Where(c => c.id == theSeoCollection.siteId).ToArray();
                    if (siteInList.Length > 0)
                    {
                        var theText = TextHelper.SizeDownString(HttpUtility.HtmlEncode(siteInList[0].name), TextColumnsToShow);
                        SEOSiteMenu.Items.Add(new MenuItem
                        {
                            Checkable = true,
                            Checkgroup = "SEOSiteMenu",                            
                            Text = theText,
                            Value = siteInList[0].id.ToString()
                        });
                    }
                }
                var competitors = siteSeoSettings.EnabledCompetitors;
                competitors = competitors.Where(c => theSeoCollection.competitorIds.Contains(c.id)).ToArray();
                for (int i = 0; i < competitors.Length && i < siteSeoSettings.maxCompetitors; i++)
                {
                    var theText = TextHelper.SizeDownStringElipses(HttpUtility.HtmlEncode(competitors[i].name), TextColumnsToShow);
                    SEOSiteMenu.Items.Add(new MenuItem
                    {
                        Checkable = true,
                        Checkgroup = "SEOSiteMenu",
                        Text = theText,
                        Value = competitors[i].id.ToString()
                    });
                }
            }
            // The caption resource is set even when the menu ends up empty and hidden.
            SEOSiteMenu.ResourceID = ctrlVisibility.IncludeMainSiteWithCompetitors? "@Site": "@Competitor";
            SEOSiteMenu.Visible = SEOSiteMenu.Items.Count > 0;
        }

        /// <summary>
        /// Creates server menu. Only create on certain reports. Only loads Menu Items
        /// </summary>
        private void CreateServerMenu()
        {
            // The server menu exists only for admin_ reports, and never in the Standard edition.
            if (!TheReportItem.ReportID.StartsWithInvariant("admin_") || LicensingHelper.Edition == EditionType.Standard)
            {
                ServerMenu.Visible = false;
                return;
            }

            // The All entry uses value 0, the same value SelectedServer returns when nothing is
            // selected.
            ServerMenu.Items.Add(new MenuItem { Checkgroup = "mnuServer", Checkable = true, Text = GlobalStrings.All, Value = "0" });
            foreach (ConfigServer s in ConfigServer.GetAll())
            {
                ServerMenu.Items.Add(new MenuItem { Checkgroup = "mnuServer", Checkable = true, Text = HttpUtility.HtmlEncode(s.Name), Value = s.ID.ToString() });
            }

            // Visible when at least one configured server was added after All.
            ServerMenu.Visible = ServerMenu.Items.Count > 1 && LicensingHelper.Edition != EditionType.Standard;
        }

        private void CreateSortMenu()
        {
            foreach (var col in TheReportItem.TableColumns)
            {
                // Only columns with a sort string get an item, and its value is that string
                // lower-cased.
                if (!string.IsNullOrEmpty(col.SortString))
                {
                    var headerText = ResourceManager.GetGlobalResourceString("@ReportHeader_" + (col.HeaderResourceID != "" ? col.HeaderResourceID : col.ColumnID)).Replace("<br>", " ");
                    SortMenu.Items.Add(new MenuItem { Checkgroup = "mnuSort", Checkable = true, Text = headerText, Value = col.SortString.ToLowerInvariant() });
                }
            }

            SortMenu.Visible = (SortMenu.Items.Count > 0);
        }

        /// <summary>
        /// Creates a spider menu. Will only create it on specific reports. Only loads Menu Items,
        /// doesn't keep track of selection
        /// </summary>
        /// <param name="siteSettings">the site settings</param>
        private void CreateSpiderMenu(ConfigSiteSettings siteSettings)
        {
            // The spider menu is offered only for these eight report ids.
            if (TheReportItem.ReportID.EqualsInvariant("pages_notindexed")
                || TheReportItem.ReportID.EqualsInvariant("pages_indexed_nothitbypeople")
                || TheReportItem.ReportID.EqualsInvariant("Top_Pages_Spider")
                || TheReportItem.ReportID.EqualsInvariant("Top_Directories_Spider")
                || TheReportItem.ReportID.EqualsInvariant("Top_Files_Spider")
                || TheReportItem.ReportID.EqualsInvariant("PageOptimization_BandwidthIn_Spider")
                || TheReportItem.ReportID.EqualsInvariant("PageOptimization_BandwidthOut_Spider")
                || TheReportItem.ReportID.EqualsInvariant("PageOptimization_TimeTaken_Spider"))
            {
                // The all-spiders entry has an empty value. The spider list comes from the service
                // for the site.
                SpiderMenu.Items.Add(new MenuItem { Text = GlobalStrings.AllSpiders, Value = "", Checkable = true, Mode = MenuItem.Modes.Normal, Checkgroup = "SpiderMenu" });
               
                foreach (string sSpider in ServiceCommunication.GetSpiderList(siteSettings.SiteID))
                {
                    var theText = TextHelper.SizeDownStringElipses(sSpider, TextColumnsToShow);
                    SpiderMenu.Items.Add(new MenuItem { Text = theText, Value = sSpider, Checkable = true, Mode = MenuItem.Modes.Normal, Checkgroup = "SpiderMenu" });
                }
            }

            // More than one item means the site has at least one spider besides the all-spiders
            // entry.
            SpiderMenu.Visible = SpiderMenu.Items.Count > 1;
        }

        /// <summary>
        /// Creates the table row menu
        /// </summary>
        /// <param name="isSeoReport">Whether this is a SEO report</param>
        /// <param name="ctrlVisibility">Visibility toggles for Seo reports</param>
        private void CreateTableRowsMenu(bool isSeoReport, SeoReportControlVisibility ctrlVisibility)
        {
            // No row choices are added for ids containing act_ or _trend. SEO reports add them
            // only when their visibility shows rows.
            if (!TheReportItem.ReportID.ContainsInvariant("act_") && !TheReportItem.ReportID.ContainsInvariant("_trend"))
            {
                var rowOptions = AppConfigFile.Settings.RowOptionsList.Split(',');
                if (ctrlVisibility.ShowRows || !isSeoReport)
                {
                    foreach (var s in rowOptions)
                    {
                        int i;
                        // Entries that are not integers are skipped. 0 is labelled as all rows,
                        // and other values use thousands grouping, so 1000 shows as 1,000 in an
                        // English culture.
                        if (int.TryParse(s, out i))
                        {
                            var content = (i == 0) ? GlobalStrings.AllRows : string.Format("{0:n0}", i);
                            TableMenu.Items.Add(new MenuItem { Checkable = true, Checkgroup = "rowCount", Text = content, Value = i.ToString(), ID = "rowCount_" + i });
                        }
                    }
                    
                }
            }

            // SEO reports always hide the table menu, even when rows were added above.
            if (isSeoReport)
            {
                TableMenu.Visible = false;
                return;
            }

            TableMenu.Visible = (TableMenu.Items.Count > 0);
        }       
    }
}
