namespace SSWeb.HelperClasses {
    using System;
    using EvbeDex.Common;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("STLanguage", "1.0.6341.16068")]
    public static class GlobalStrings {
        
        public static string AboutThisProduct {
            get {
                    return ResourceManager.GetGlobalResourceString("@AboutThisProduct");
            }
        }
        
        public static string Abrev_Billions {
            get {
                    return ResourceManager.GetGlobalResourceString("@Abrev_Billions");
            }
        }
        
        public static string Abrev_Gigabyte {
            get {
                    return ResourceManager.GetGlobalResourceString("@Abrev_Gigabyte");
            }
        }
        
        public static string Abrev_KiloByte {
            get {
                    return ResourceManager.GetGlobalResourceString("@Abrev_KiloByte");
            }
        }
        
        public static string Abrev_MegaByte {
            get {
                    return ResourceManager.GetGlobalResourceString("@Abrev_MegaByte");
            }
        }
        
        public static string Abrev_Millions {
            get {
                    return ResourceManager.GetGlobalResourceString("@Abrev_Millions");
            }
        }
        
        public static string Abrev_Thousands {
            get {
                    return ResourceManager.GetGlobalResourceString("@Abrev_Thousands");
            }
        }
        
        public static string AccountSettings {
            get {
                    return ResourceManager.GetGlobalResourceString("@AccountSettings");
            }
        }
        
        public static string Actions {
            get {
                    return ResourceManager.GetGlobalResourceString("@Actions");
            }
        }
        
        public static string Activate {
            get {
                    return ResourceManager.GetGlobalResourceString("@Activate");
            }
        }
        
        public static string Activated {
            get {
                    return ResourceManager.GetGlobalResourceString("@Activated");
            }
        }
        
        public static string ActivatedLease {
            get {
                    return ResourceManager.GetGlobalResourceString("@ActivatedLease");
            }
        }
        
        public static string ActivatedTrial {
            get {
                    return ResourceManager.GetGlobalResourceString("@ActivatedTrial");
            }
        }
        
        public static string Activation {
            get {
                    return ResourceManager.GetGlobalResourceString("@Activation");
            }
        }
        
        public static string ActiveProcesses {
            get {
                    return ResourceManager.GetGlobalResourceString("@ActiveProcesses");
            }
        }
        
        public static string Add {
            get {
                    return ResourceManager.GetGlobalResourceString("@Add");
            }
        }
        
        public static string AddAction {
            get {
                    return ResourceManager.GetGlobalResourceString("@AddAction");
            }
        }
        
        public static string AddCompetitor {
            get {
                    return ResourceManager.GetGlobalResourceString("@AddCompetitor");
            }
        }
        
        public static string AddDynamicPages {
            get {
                    return ResourceManager.GetGlobalResourceString("@AddDynamicPages");
            }
        }
        
        public static string AddFavoriteReport {
            get {
                    return ResourceManager.GetGlobalResourceString("@AddFavoriteReport");
            }
        }
        
        public static string AddFolder {
            get {
                    return ResourceManager.GetGlobalResourceString("@AddFolder");
            }
        }
        
        public static string AddItem {
            get {
                    return ResourceManager.GetGlobalResourceString("@AddItem");
            }
        }
        
        public static string AddToCompetitors {
            get {
                    return ResourceManager.GetGlobalResourceString("@AddToCompetitors");
            }
        }
        
        public static string AddToKeywords {
            get {
                    return ResourceManager.GetGlobalResourceString("@AddToKeywords");
            }
        }
        
        public static string AddUser {
            get {
                    return ResourceManager.GetGlobalResourceString("@AddUser");
            }
        }
        
        public static string Administration {
            get {
                    return ResourceManager.GetGlobalResourceString("@Administration");
            }
        }
        
        public static string AdministrativeEmails {
            get {
                    return ResourceManager.GetGlobalResourceString("@AdministrativeEmails");
            }
        }
        
        public static string Administrator {
            get {
                    return ResourceManager.GetGlobalResourceString("@Administrator");
            }
        }
        
        public static string AdminReportsMessage {
            get {
                    return ResourceManager.GetGlobalResourceString("@AdminReportsMessage");
            }
        }
        
        public static string Advanced {
            get {
                    return ResourceManager.GetGlobalResourceString("@Advanced");
            }
        }
        
        public static string AdvancedSettings {
            get {
                    return ResourceManager.GetGlobalResourceString("@AdvancedSettings");
            }
        }
        
        public static string All {
            get {
                    return ResourceManager.GetGlobalResourceString("@All");
            }
        }
        
        public static string AllEventAttachments {
            get {
                    return ResourceManager.GetGlobalResourceString("@AllEventAttachments");
            }
        }
        
        public static string AllFields {
            get {
                    return ResourceManager.GetGlobalResourceString("@AllFields");
            }
        }
        
        public static string AllIssues {
            get {
                    return ResourceManager.GetGlobalResourceString("@AllIssues");
            }
        }
        
        public static string AllowSiteSmtpOverride {
            get {
                    return ResourceManager.GetGlobalResourceString("@AllowSiteSmtpOverride");
            }
        }
        
        public static string AllRows {
            get {
                    return ResourceManager.GetGlobalResourceString("@AllRows");
            }
        }
        
        public static string AllServersForDropDown {
            get {
                    return ResourceManager.GetGlobalResourceString("@AllServersForDropDown");
            }
        }
        
        public static string AllSpiders {
            get {
                    return ResourceManager.GetGlobalResourceString("@AllSpiders");
            }
        }
        
        public static string Analytics {
            get {
                    return ResourceManager.GetGlobalResourceString("@Analytics");
            }
        }
        
        public static string and {
            get {
                    return ResourceManager.GetGlobalResourceString("@and");
            }
        }
        
        public static string Ascending {
            get {
                    return ResourceManager.GetGlobalResourceString("@Ascending");
            }
        }
        
        public static string AutoDeletion {
            get {
                    return ResourceManager.GetGlobalResourceString("@AutoDeletion");
            }
        }
        
        public static string AutoDetect {
            get {
                    return ResourceManager.GetGlobalResourceString("@AutoDetect");
            }
        }
        
        public static string AvailableSearchEngines {
            get {
                    return ResourceManager.GetGlobalResourceString("@AvailableSearchEngines");
            }
        }
        
        public static string AvgBandwidthIn {
            get {
                    return ResourceManager.GetGlobalResourceString("@AvgBandwidthIn");
            }
        }
        
        public static string AvgBandwidthOut {
            get {
                    return ResourceManager.GetGlobalResourceString("@AvgBandwidthOut");
            }
        }
        
        public static string Back {
            get {
                    return ResourceManager.GetGlobalResourceString("@Back");
            }
        }
        
        public static string Bandwidth {
            get {
                    return ResourceManager.GetGlobalResourceString("@Bandwidth");
            }
        }
        
        public static string BandwidthIn {
            get {
                    return ResourceManager.GetGlobalResourceString("@BandwidthIn");
            }
        }
        
        public static string BandwidthOut {
            get {
                    return ResourceManager.GetGlobalResourceString("@BandwidthOut");
            }
        }
        
        public static string BasePriority {
            get {
                    return ResourceManager.GetGlobalResourceString("@BasePriority");
            }
        }
        
        public static string BeginExport {
            get {
                    return ResourceManager.GetGlobalResourceString("@BeginExport");
            }
        }
        
        public static string BelowNormal {
            get {
                    return ResourceManager.GetGlobalResourceString("@BelowNormal");
            }
        }
        
        public static string Beta {
            get {
                    return ResourceManager.GetGlobalResourceString("@Beta");
            }
        }
        
        public static string BotSpider {
            get {
                    return ResourceManager.GetGlobalResourceString("@BotSpider");
            }
        }
        
        public static string BrokenLinks {
            get {
                    return ResourceManager.GetGlobalResourceString("@BrokenLinks");
            }
        }
        
        public static string Browse {
            get {
                    return ResourceManager.GetGlobalResourceString("@Browse");
            }
        }
        
        public static string BrowseAndAdd {
            get {
                    return ResourceManager.GetGlobalResourceString("@BrowseAndAdd");
            }
        }
        
        public static string BrowseAndReplace {
            get {
                    return ResourceManager.GetGlobalResourceString("@BrowseAndReplace");
            }
        }
        
        public static string BrowseForFile {
            get {
                    return ResourceManager.GetGlobalResourceString("@BrowseForFile");
            }
        }
        
        public static string BrowseForFolder {
            get {
                    return ResourceManager.GetGlobalResourceString("@BrowseForFolder");
            }
        }
        
        public static string Browsers {
            get {
                    return ResourceManager.GetGlobalResourceString("@Browsers");
            }
        }
        
        public static string BruteForceDetectionError {
            get {
                    return ResourceManager.GetGlobalResourceString("@BruteForceDetectionError");
            }
        }
        
        public static string CampaignDetails {
            get {
                    return ResourceManager.GetGlobalResourceString("@CampaignDetails");
            }
        }
        
        public static string CampaignName {
            get {
                    return ResourceManager.GetGlobalResourceString("@CampaignName");
            }
        }
        
        public static string CampaignSummary {
            get {
                    return ResourceManager.GetGlobalResourceString("@CampaignSummary");
            }
        }
        
        public static string Cancel {
            get {
                    return ResourceManager.GetGlobalResourceString("@Cancel");
            }
        }
        
        public static string CancelLogReprocess {
            get {
                    return ResourceManager.GetGlobalResourceString("@CancelLogReprocess");
            }
        }
        
        public static string CancelReprocessMessage {
            get {
                    return ResourceManager.GetGlobalResourceString("@CancelReprocessMessage");
            }
        }
        
        public static string CaptchaTextError {
            get {
                    return ResourceManager.GetGlobalResourceString("@CaptchaTextError");
            }
        }
        
        public static string CC {
            get {
                    return ResourceManager.GetGlobalResourceString("@CC");
            }
        }
        
        public static string CCAddresses {
            get {
                    return ResourceManager.GetGlobalResourceString("@CCAddresses");
            }
        }
        
        public static string Chart {
            get {
                    return ResourceManager.GetGlobalResourceString("@Chart");
            }
        }
        
        public static string Charts {
            get {
                    return ResourceManager.GetGlobalResourceString("@Charts");
            }
        }
        
        public static string ChartType {
            get {
                    return ResourceManager.GetGlobalResourceString("@ChartType");
            }
        }
        
        public static string ChartType_Area {
            get {
                    return ResourceManager.GetGlobalResourceString("@ChartType_Area");
            }
        }
        
        public static string ChartType_Bar {
            get {
                    return ResourceManager.GetGlobalResourceString("@ChartType_Bar");
            }
        }
        
        public static string ChartType_Bar3D {
            get {
                    return ResourceManager.GetGlobalResourceString("@ChartType_Bar3D");
            }
        }
        
        public static string ChartType_BarFlat {
            get {
                    return ResourceManager.GetGlobalResourceString("@ChartType_BarFlat");
            }
        }
        
        public static string ChartType_Line {
            get {
                    return ResourceManager.GetGlobalResourceString("@ChartType_Line");
            }
        }
        
        public static string ChartType_Line3D {
            get {
                    return ResourceManager.GetGlobalResourceString("@ChartType_Line3D");
            }
        }
        
        public static string ChartType_LineFlat {
            get {
                    return ResourceManager.GetGlobalResourceString("@ChartType_LineFlat");
            }
        }
        
        public static string ChartType_None {
            get {
                    return ResourceManager.GetGlobalResourceString("@ChartType_None");
            }
        }
        
        public static string ChartType_Pie {
            get {
                    return ResourceManager.GetGlobalResourceString("@ChartType_Pie");
            }
        }
        
        public static string ChartType_Pie3D {
            get {
                    return ResourceManager.GetGlobalResourceString("@ChartType_Pie3D");
            }
        }
        
        public static string ChartType_PieFlat {
            get {
                    return ResourceManager.GetGlobalResourceString("@ChartType_PieFlat");
            }
        }
        
        public static string Clear {
            get {
                    return ResourceManager.GetGlobalResourceString("@Clear");
            }
        }
        
        public static string Close {
            get {
                    return ResourceManager.GetGlobalResourceString("@Close");
            }
        }
        
        public static string Colors {
            get {
                    return ResourceManager.GetGlobalResourceString("@Colors");
            }
        }
        
        public static string CompetingSites {
            get {
                    return ResourceManager.GetGlobalResourceString("@CompetingSites");
            }
        }
        
        public static string Competitor {
            get {
                    return ResourceManager.GetGlobalResourceString("@Competitor");
            }
        }
        
        public static string Competitors {
            get {
                    return ResourceManager.GetGlobalResourceString("@Competitors");
            }
        }
        
        public static string CompetitorSuggestions {
            get {
                    return ResourceManager.GetGlobalResourceString("@CompetitorSuggestions");
            }
        }
        
        public static string Complete {
            get {
                    return ResourceManager.GetGlobalResourceString("@Complete");
            }
        }
        
        public static string CompressAfterXDays {
            get {
                    return ResourceManager.GetGlobalResourceString("@CompressAfterXDays");
            }
        }
        
        public static string CompressAfterXMonths {
            get {
                    return ResourceManager.GetGlobalResourceString("@CompressAfterXMonths");
            }
        }
        
        public static string CompressionLevel {
            get {
                    return ResourceManager.GetGlobalResourceString("@CompressionLevel");
            }
        }
        
        public static string Conditions {
            get {
                    return ResourceManager.GetGlobalResourceString("@Conditions");
            }
        }
        
        public static string Configuration {
            get {
                    return ResourceManager.GetGlobalResourceString("@Configuration");
            }
        }
        
        public static string ConfigurationTutorials {
            get {
                    return ResourceManager.GetGlobalResourceString("@ConfigurationTutorials");
            }
        }
        
        public static string ConfirmPassword {
            get {
                    return ResourceManager.GetGlobalResourceString("@ConfirmPassword");
            }
        }
        
        public static string ContactEvbeDex {
            get {
                    return ResourceManager.GetGlobalResourceString("@ContactEvbeDex");
            }
        }
        
        public static string CookieDisclaimer {
            get {
                    return ResourceManager.GetGlobalResourceString("@CookieDisclaimer");
            }
        }
        
        public static string CrawledUnCrawled {
            get {
                    return ResourceManager.GetGlobalResourceString("@CrawledUnCrawled");
            }
        }
        
        public static string currently {
            get {
                    return ResourceManager.GetGlobalResourceString("@currently");
            }
        }
        
        public static string CurrentlyScanning {
            get {
                    return ResourceManager.GetGlobalResourceString("@CurrentlyScanning");
            }
        }
        
        public static string currentstate {
            get {
                    return ResourceManager.GetGlobalResourceString("@currentstate");
            }
        }
        
        public static string Custom {
            get {
                    return ResourceManager.GetGlobalResourceString("@Custom");
            }
        }
        
        public static string CustomCSS {
            get {
                    return ResourceManager.GetGlobalResourceString("@CustomCSS");
            }
        }
        
        public static string CustomHelpLinks {
            get {
                    return ResourceManager.GetGlobalResourceString("@CustomHelpLinks");
            }
        }
        
        public static string CustomHelpText {
            get {
                    return ResourceManager.GetGlobalResourceString("@CustomHelpText");
            }
        }
        
        public static string CustomHelpUrl {
            get {
                    return ResourceManager.GetGlobalResourceString("@CustomHelpUrl");
            }
        }
        
        public static string CustomReport {
            get {
                    return ResourceManager.GetGlobalResourceString("@CustomReport");
            }
        }
        
        public static string CustomReports {
            get {
                    return ResourceManager.GetGlobalResourceString("@CustomReports");
            }
        }
        
        public static string Daily {
            get {
                    return ResourceManager.GetGlobalResourceString("@Daily");
            }
        }
        
        public static string Data {
            get {
                    return ResourceManager.GetGlobalResourceString("@Data");
            }
        }
        
        public static string DataMining {
            get {
                    return ResourceManager.GetGlobalResourceString("@DataMining");
            }
        }
        
        public static string DataMiningQuery {
            get {
                    return ResourceManager.GetGlobalResourceString("@DataMiningQuery");
            }
        }
        
        public static string DataMiningWarning {
            get {
                    return ResourceManager.GetGlobalResourceString("@DataMiningWarning");
            }
        }
        
        public static string Date {
            get {
                    return ResourceManager.GetGlobalResourceString("@Date");
            }
        }
        
        public static string DateEnd {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateEnd");
            }
        }
        
        public static string DateFormat_Quarter {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateFormat_Quarter");
            }
        }
        
        public static string DateGenerated {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateGenerated");
            }
        }
        
        public static string DateOptionsUnavailable {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateOptionsUnavailable");
            }
        }
        
        public static string DateRange {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRange");
            }
        }
        
        public static string DateRange_Last30Days {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRange_Last30Days");
            }
        }
        
        public static string DateRange_Last365Days {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRange_Last365Days");
            }
        }
        
        public static string DateRange_Last7Days {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRange_Last7Days");
            }
        }
        
        public static string DateRange_Last90Days {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRange_Last90Days");
            }
        }
        
        public static string DateRange_LastMonth {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRange_LastMonth");
            }
        }
        
        public static string DateRange_LastQuarter {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRange_LastQuarter");
            }
        }
        
        public static string DateRange_LastWeek {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRange_LastWeek");
            }
        }
        
        public static string DateRange_LastYear {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRange_LastYear");
            }
        }
        
        public static string DateRange_MonthToDate {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRange_MonthToDate");
            }
        }
        
        public static string DateRange_QuarterToDate {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRange_QuarterToDate");
            }
        }
        
        public static string DateRange_Today {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRange_Today");
            }
        }
        
        public static string DateRange_WeekToDate {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRange_WeekToDate");
            }
        }
        
        public static string DateRange_YearToDate {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRange_YearToDate");
            }
        }
        
        public static string DateRange_Yesterday {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRange_Yesterday");
            }
        }
        
        public static string DateRangeValue {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateRangeValue");
            }
        }
        
        public static string DateStart {
            get {
                    return ResourceManager.GetGlobalResourceString("@DateStart");
            }
        }
        
        public static string Day {
            get {
                    return ResourceManager.GetGlobalResourceString("@Day");
            }
        }
        
        public static string DayOfWeek {
            get {
                    return ResourceManager.GetGlobalResourceString("@DayOfWeek");
            }
        }
        
        public static string days {
            get {
                    return ResourceManager.GetGlobalResourceString("@days");
            }
        }
        
        public static string DaysFormatString {
            get {
                    return ResourceManager.GetGlobalResourceString("@DaysFormatString");
            }
        }
        
        public static string DaysOfWeek {
            get {
                    return ResourceManager.GetGlobalResourceString("@DaysOfWeek");
            }
        }
        
        public static string DebugLevel {
            get {
                    return ResourceManager.GetGlobalResourceString("@DebugLevel");
            }
        }
        
        public static string DebugLevel_Detailed {
            get {
                    return ResourceManager.GetGlobalResourceString("@DebugLevel_Detailed");
            }
        }
        
        public static string DebugLevel_Exceptions {
            get {
                    return ResourceManager.GetGlobalResourceString("@DebugLevel_Exceptions");
            }
        }
        
        public static string DebugLevel_Normal {
            get {
                    return ResourceManager.GetGlobalResourceString("@DebugLevel_Normal");
            }
        }
        
        public static string Default {
            get {
                    return ResourceManager.GetGlobalResourceString("@Default");
            }
        }
        
        public static string DefaultDateRange {
            get {
                    return ResourceManager.GetGlobalResourceString("@DefaultDateRange");
            }
        }
        
        public static string DefaultDocuments {
            get {
                    return ResourceManager.GetGlobalResourceString("@DefaultDocuments");
            }
        }
        
        public static string DefaultEventGroup {
            get {
                    return ResourceManager.GetGlobalResourceString("@DefaultEventGroup");
            }
        }
        
        public static string DefaultNotificationProfile {
            get {
                    return ResourceManager.GetGlobalResourceString("@DefaultNotificationProfile");
            }
        }
        
        public static string DefaultReportRows {
            get {
                    return ResourceManager.GetGlobalResourceString("@DefaultReportRows");
            }
        }
        
        public static string DefaultRows {
            get {
                    return ResourceManager.GetGlobalResourceString("@DefaultRows");
            }
        }
        
        public static string DefaultServerSettings {
            get {
                    return ResourceManager.GetGlobalResourceString("@DefaultServerSettings");
            }
        }
        
        public static string DefaultSkin {
            get {
                    return ResourceManager.GetGlobalResourceString("@DefaultSkin");
            }
        }
        
        public static string DefaultSmtpSettings {
            get {
                    return ResourceManager.GetGlobalResourceString("@DefaultSmtpSettings");
            }
        }
        
        public static string Delete {
            get {
                    return ResourceManager.GetGlobalResourceString("@Delete");
            }
        }
        
        public static string DeleteAfterXDays {
            get {
                    return ResourceManager.GetGlobalResourceString("@DeleteAfterXDays");
            }
        }
        
        public static string DeleteAfterXMonths {
            get {
                    return ResourceManager.GetGlobalResourceString("@DeleteAfterXMonths");
            }
        }
        
        public static string DeleteConfirm {
            get {
                    return ResourceManager.GetGlobalResourceString("@DeleteConfirm");
            }
        }
        
        public static string DeleteFolder {
            get {
                    return ResourceManager.GetGlobalResourceString("@DeleteFolder");
            }
        }
        
        public static string DeleteUnavailable {
            get {
                    return ResourceManager.GetGlobalResourceString("@DeleteUnavailable");
            }
        }
        
        public static string Demographics {
            get {
                    return ResourceManager.GetGlobalResourceString("@Demographics");
            }
        }
        
        public static string Descending {
            get {
                    return ResourceManager.GetGlobalResourceString("@Descending");
            }
        }
        
        public static string Description {
            get {
                    return ResourceManager.GetGlobalResourceString("@Description");
            }
        }
        
        public static string Details {
            get {
                    return ResourceManager.GetGlobalResourceString("@Details");
            }
        }
        
        public static string Devices {
            get {
                    return ResourceManager.GetGlobalResourceString("@Devices");
            }
        }
        
        public static string DeviceVersions {
            get {
                    return ResourceManager.GetGlobalResourceString("@DeviceVersions");
            }
        }
        
        public static string Directory {
            get {
                    return ResourceManager.GetGlobalResourceString("@Directory");
            }
        }
        
        public static string Disable {
            get {
                    return ResourceManager.GetGlobalResourceString("@Disable");
            }
        }
        
        public static string Disabled {
            get {
                    return ResourceManager.GetGlobalResourceString("@Disabled");
            }
        }
        
        public static string Dismiss {
            get {
                    return ResourceManager.GetGlobalResourceString("@Dismiss");
            }
        }
        
        public static string DismissAll {
            get {
                    return ResourceManager.GetGlobalResourceString("@DismissAll");
            }
        }
        
        public static string Dismissed {
            get {
                    return ResourceManager.GetGlobalResourceString("@Dismissed");
            }
        }
        
        public static string Documents {
            get {
                    return ResourceManager.GetGlobalResourceString("@Documents");
            }
        }
        
        public static string Domain {
            get {
                    return ResourceManager.GetGlobalResourceString("@Domain");
            }
        }
        
        public static string DomainEventAttachments {
            get {
                    return ResourceManager.GetGlobalResourceString("@DomainEventAttachments");
            }
        }
        
        public static string DomainUrl {
            get {
                    return ResourceManager.GetGlobalResourceString("@DomainUrl");
            }
        }
        
        public static string Done {
            get {
                    return ResourceManager.GetGlobalResourceString("@Done");
            }
        }
        
        public static string DontShowAgain {
            get {
                    return ResourceManager.GetGlobalResourceString("@DontShowAgain");
            }
        }
        
        public static string Download {
            get {
                    return ResourceManager.GetGlobalResourceString("@Download");
            }
        }
        
        public static string Downloads {
            get {
                    return ResourceManager.GetGlobalResourceString("@Downloads");
            }
        }
        
        public static string DynamicPage {
            get {
                    return ResourceManager.GetGlobalResourceString("@DynamicPage");
            }
        }
        
        public static string DynamicPages {
            get {
                    return ResourceManager.GetGlobalResourceString("@DynamicPages");
            }
        }
        
        public static string Edit {
            get {
                    return ResourceManager.GetGlobalResourceString("@Edit");
            }
        }
        
        public static string EditErrorText {
            get {
                    return ResourceManager.GetGlobalResourceString("@EditErrorText");
            }
        }
        
        public static string EditFolder {
            get {
                    return ResourceManager.GetGlobalResourceString("@EditFolder");
            }
        }
        
        public static string EditNoSelectionErrorText {
            get {
                    return ResourceManager.GetGlobalResourceString("@EditNoSelectionErrorText");
            }
        }
        
        public static string Email {
            get {
                    return ResourceManager.GetGlobalResourceString("@Email");
            }
        }
        
        public static string EmailAddress {
            get {
                    return ResourceManager.GetGlobalResourceString("@EmailAddress");
            }
        }
        
        public static string EmailAddresses {
            get {
                    return ResourceManager.GetGlobalResourceString("@EmailAddresses");
            }
        }
        
        public static string EmailFormat {
            get {
                    return ResourceManager.GetGlobalResourceString("@EmailFormat");
            }
        }
        
        public static string EmailFormatHtml {
            get {
                    return ResourceManager.GetGlobalResourceString("@EmailFormatHtml");
            }
        }
        
        public static string EmailFormatHtmlPlusCsv {
            get {
                    return ResourceManager.GetGlobalResourceString("@EmailFormatHtmlPlusCsv");
            }
        }
        
        public static string EmailFormatHtmlPlusPdf {
            get {
                    return ResourceManager.GetGlobalResourceString("@EmailFormatHtmlPlusPdf");
            }
        }
        
        public static string EmailFormatTextOnly {
            get {
                    return ResourceManager.GetGlobalResourceString("@EmailFormatTextOnly");
            }
        }
        
        public static string EmailSettings {
            get {
                    return ResourceManager.GetGlobalResourceString("@EmailSettings");
            }
        }
        
        public static string Enable {
            get {
                    return ResourceManager.GetGlobalResourceString("@Enable");
            }
        }
        
        public static string EnableAutoReminderPopups {
            get {
                    return ResourceManager.GetGlobalResourceString("@EnableAutoReminderPopups");
            }
        }
        
        public static string EnableCharts {
            get {
                    return ResourceManager.GetGlobalResourceString("@EnableCharts");
            }
        }
        
        public static string Enabled {
            get {
                    return ResourceManager.GetGlobalResourceString("@Enabled");
            }
        }
        
        public static string EnabledSMTP {
            get {
                    return ResourceManager.GetGlobalResourceString("@EnabledSMTP");
            }
        }
        
        public static string EnableLogFile {
            get {
                    return ResourceManager.GetGlobalResourceString("@EnableLogFile");
            }
        }
        
        public static string EnableOverrideSkin {
            get {
                    return ResourceManager.GetGlobalResourceString("@EnableOverrideSkin");
            }
        }
        
        public static string EnableSeo {
            get {
                    return ResourceManager.GetGlobalResourceString("@EnableSeo");
            }
        }
        
        public static string EnableSiteTuning {
            get {
                    return ResourceManager.GetGlobalResourceString("@EnableSiteTuning");
            }
        }
        
        public static string EnableUserPasswordRetrieval {
            get {
                    return ResourceManager.GetGlobalResourceString("@EnableUserPasswordRetrieval");
            }
        }
        
        public static string End {
            get {
                    return ResourceManager.GetGlobalResourceString("@End");
            }
        }
        
        public static string EndDate {
            get {
                    return ResourceManager.GetGlobalResourceString("@EndDate");
            }
        }
        
        public static string Enterprise {
            get {
                    return ResourceManager.GetGlobalResourceString("@Enterprise");
            }
        }
        
        public static string EntryPages {
            get {
                    return ResourceManager.GetGlobalResourceString("@EntryPages");
            }
        }
        
        public static string Error {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error");
            }
        }
        
        public static string Error_AdminPasswordBlank {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_AdminPasswordBlank");
            }
        }
        
        public static string Error_AdminUsernameBlank {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_AdminUsernameBlank");
            }
        }
        
        public static string Error_BadFromEmail {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_BadFromEmail");
            }
        }
        
        public static string Error_CurrentPassword {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_CurrentPassword");
            }
        }
        
        public static string Error_Custom_EmptyName {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_Custom_EmptyName");
            }
        }
        
        public static string Error_FailedToLoadSettings {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_FailedToLoadSettings");
            }
        }
        
        public static string Error_FailedToSaveSettings {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_FailedToSaveSettings");
            }
        }
        
        public static string Error_Favorite_EmptyName {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_Favorite_EmptyName");
            }
        }
        
        public static string Error_FtpServerBlank {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_FtpServerBlank");
            }
        }
        
        public static string Error_InvalidEmail {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_InvalidEmail");
            }
        }
        
        public static string Error_InvalidEmailCC {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_InvalidEmailCC");
            }
        }
        
        public static string Error_Loading {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_Loading");
            }
        }
        
        public static string Error_LoadingFailed {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_LoadingFailed");
            }
        }
        
        public static string Error_LogLocationMissingBackslash {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_LogLocationMissingBackslash");
            }
        }
        
        public static string Error_MoreAssistance {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_MoreAssistance");
            }
        }
        
        public static string Error_SaveFailed {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_SaveFailed");
            }
        }
        
        public static string Error_SendFailed {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_SendFailed");
            }
        }
        
        public static string Error_SiteAlreadyExists {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_SiteAlreadyExists");
            }
        }
        
        public static string Error_SiteIDMustBeNumeric {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_SiteIDMustBeNumeric");
            }
        }
        
        public static string Error_SiteNameBlank {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_SiteNameBlank");
            }
        }
        
        public static string Error_SiteSettingsSavedButMRSNotAuthorized {
            get {
                    return ResourceManager.GetGlobalResourceString("@Error_SiteSettingsSavedButMRSNotAuthorized");
            }
        }
        
        public static string ErrorCannotConnect {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorCannotConnect");
            }
        }
        
        public static string ErrorCannotConnectMore {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorCannotConnectMore");
            }
        }
        
        public static string ErrorCommunicatingWithService {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorCommunicatingWithService");
            }
        }
        
        public static string ErrorDeletingSite {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorDeletingSite");
            }
        }
        
        public static string ErrorEditDefaultEventGroup {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorEditDefaultEventGroup");
            }
        }
        
        public static string ErrorGeneratingReport {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorGeneratingReport");
            }
        }
        
        public static string ErrorGridSetup {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorGridSetup");
            }
        }
        
        public static string ErrorNoImportedData {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorNoImportedData");
            }
        }
        
        public static string ErrorNoSecureLink {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorNoSecureLink");
            }
        }
        
        public static string ErrorPasswordNoMatch {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorPasswordNoMatch");
            }
        }
        
        public static string ErrorProcessingLogs {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorProcessingLogs");
            }
        }
        
        public static string ErrorProcessingLogsActionKnown {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorProcessingLogsActionKnown");
            }
        }
        
        public static string ErrorReportNotFound {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorReportNotFound");
            }
        }
        
        public static string Errors {
            get {
                    return ResourceManager.GetGlobalResourceString("@Errors");
            }
        }
        
        public static string ErrorSeoKeywordRequired {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorSeoKeywordRequired");
            }
        }
        
        public static string ErrorSeoSettingsRequired {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorSeoSettingsRequired");
            }
        }
        
        public static string ErrorUnknown {
            get {
                    return ResourceManager.GetGlobalResourceString("@ErrorUnknown");
            }
        }
        
        public static string Event_LicenseExpiration {
            get {
                    return ResourceManager.GetGlobalResourceString("@Event_LicenseExpiration");
            }
        }
        
        public static string Event_LicenseExpirationDesc {
            get {
                    return ResourceManager.GetGlobalResourceString("@Event_LicenseExpirationDesc");
            }
        }
        
        public static string Event_UpgradeExpiration {
            get {
                    return ResourceManager.GetGlobalResourceString("@Event_UpgradeExpiration");
            }
        }
        
        public static string Event_UpgradeExpirationDesc {
            get {
                    return ResourceManager.GetGlobalResourceString("@Event_UpgradeExpirationDesc");
            }
        }
        
        public static string EventCategory {
            get {
                    return ResourceManager.GetGlobalResourceString("@EventCategory");
            }
        }
        
        public static string EventGroup {
            get {
                    return ResourceManager.GetGlobalResourceString("@EventGroup");
            }
        }
        
        public static string EventGroupCannotBeDefault {
            get {
                    return ResourceManager.GetGlobalResourceString("@EventGroupCannotBeDefault");
            }
        }
        
        public static string EventGroupDelete {
            get {
                    return ResourceManager.GetGlobalResourceString("@EventGroupDelete");
            }
        }
        
        public static string EventInput_TimeOfDay {
            get {
                    return ResourceManager.GetGlobalResourceString("@EventInput_TimeOfDay");
            }
        }
        
        public static string Events {
            get {
                    return ResourceManager.GetGlobalResourceString("@Events");
            }
        }
        
        public static string EventType {
            get {
                    return ResourceManager.GetGlobalResourceString("@EventType");
            }
        }
        
        public static string EveryDay {
            get {
                    return ResourceManager.GetGlobalResourceString("@EveryDay");
            }
        }
        
        public static string EveryHour {
            get {
                    return ResourceManager.GetGlobalResourceString("@EveryHour");
            }
        }
        
        public static string EveryWeek {
            get {
                    return ResourceManager.GetGlobalResourceString("@EveryWeek");
            }
        }
        
        public static string EveryXDays {
            get {
                    return ResourceManager.GetGlobalResourceString("@EveryXDays");
            }
        }
        
        public static string EveryXHours {
            get {
                    return ResourceManager.GetGlobalResourceString("@EveryXHours");
            }
        }
        
        public static string Exceptions {
            get {
                    return ResourceManager.GetGlobalResourceString("@Exceptions");
            }
        }
        
        public static string Exclusion {
            get {
                    return ResourceManager.GetGlobalResourceString("@Exclusion");
            }
        }
        
        public static string ExitPages {
            get {
                    return ResourceManager.GetGlobalResourceString("@ExitPages");
            }
        }
        
        public static string Expiration {
            get {
                    return ResourceManager.GetGlobalResourceString("@Expiration");
            }
        }
        
        public static string Export {
            get {
                    return ResourceManager.GetGlobalResourceString("@Export");
            }
        }
        
        public static string ExportReport {
            get {
                    return ResourceManager.GetGlobalResourceString("@ExportReport");
            }
        }
        
        public static string ExtensionSettings {
            get {
                    return ResourceManager.GetGlobalResourceString("@ExtensionSettings");
            }
        }
        
        public static string ExternalLinks {
            get {
                    return ResourceManager.GetGlobalResourceString("@ExternalLinks");
            }
        }
        
        public static string FailedToSaveServer {
            get {
                    return ResourceManager.GetGlobalResourceString("@FailedToSaveServer");
            }
        }
        
        public static string FailedToSaveSettings {
            get {
                    return ResourceManager.GetGlobalResourceString("@FailedToSaveSettings");
            }
        }
        
        public static string FavoriteReports {
            get {
                    return ResourceManager.GetGlobalResourceString("@FavoriteReports");
            }
        }
        
        public static string Feature {
            get {
                    return ResourceManager.GetGlobalResourceString("@Feature");
            }
        }
        
        public static string FileExtensions {
            get {
                    return ResourceManager.GetGlobalResourceString("@FileExtensions");
            }
        }
        
        public static string FileName {
            get {
                    return ResourceManager.GetGlobalResourceString("@FileName");
            }
        }
        
        public static string FilePath {
            get {
                    return ResourceManager.GetGlobalResourceString("@FilePath");
            }
        }
        
        public static string Files {
            get {
                    return ResourceManager.GetGlobalResourceString("@Files");
            }
        }
        
        public static string FileType_CSV {
            get {
                    return ResourceManager.GetGlobalResourceString("@FileType_CSV");
            }
        }
        
        public static string FileType_PDF {
            get {
                    return ResourceManager.GetGlobalResourceString("@FileType_PDF");
            }
        }
        
        public static string FileType_TAB {
            get {
                    return ResourceManager.GetGlobalResourceString("@FileType_TAB");
            }
        }
        
        public static string FilterBarSearchString {
            get {
                    return ResourceManager.GetGlobalResourceString("@FilterBarSearchString");
            }
        }
        
        public static string FilteredItems_Count {
            get {
                    return ResourceManager.GetGlobalResourceString("@FilteredItems_Count");
            }
        }
        
        public static string FilterSet {
            get {
                    return ResourceManager.GetGlobalResourceString("@FilterSet");
            }
        }
        
        public static string FindNow {
            get {
                    return ResourceManager.GetGlobalResourceString("@FindNow");
            }
        }
        
        public static string Finish {
            get {
                    return ResourceManager.GetGlobalResourceString("@Finish");
            }
        }
        
        public static string FirstName {
            get {
                    return ResourceManager.GetGlobalResourceString("@FirstName");
            }
        }
        
        public static string ForceHttpsTraffic {
            get {
                    return ResourceManager.GetGlobalResourceString("@ForceHttpsTraffic");
            }
        }
        
        public static string ForceSeoRetrieval {
            get {
                    return ResourceManager.GetGlobalResourceString("@ForceSeoRetrieval");
            }
        }
        
        public static string ForLowercase {
            get {
                    return ResourceManager.GetGlobalResourceString("@ForLowercase");
            }
        }
        
        public static string Free {
            get {
                    return ResourceManager.GetGlobalResourceString("@Free");
            }
        }
        
        public static string Frequency {
            get {
                    return ResourceManager.GetGlobalResourceString("@Frequency");
            }
        }
        
        public static string Friday {
            get {
                    return ResourceManager.GetGlobalResourceString("@Friday");
            }
        }
        
        public static string FromAddress {
            get {
                    return ResourceManager.GetGlobalResourceString("@FromAddress");
            }
        }
        
        public static string FromDisplayName {
            get {
                    return ResourceManager.GetGlobalResourceString("@FromDisplayName");
            }
        }
        
        public static string FromIIS {
            get {
                    return ResourceManager.GetGlobalResourceString("@FromIIS");
            }
        }
        
        public static string FTP {
            get {
                    return ResourceManager.GetGlobalResourceString("@FTP");
            }
        }
        
        public static string FtpConnectionType {
            get {
                    return ResourceManager.GetGlobalResourceString("@FtpConnectionType");
            }
        }
        
        public static string FTPLog {
            get {
                    return ResourceManager.GetGlobalResourceString("@FTPLog");
            }
        }
        
        public static string FtpsExplicit {
            get {
                    return ResourceManager.GetGlobalResourceString("@FtpsExplicit");
            }
        }
        
        public static string FtpsImplicit {
            get {
                    return ResourceManager.GetGlobalResourceString("@FtpsImplicit");
            }
        }
        
        public static string FtpTest {
            get {
                    return ResourceManager.GetGlobalResourceString("@FtpTest");
            }
        }
        
        public static string FtpTestFailed {
            get {
                    return ResourceManager.GetGlobalResourceString("@FtpTestFailed");
            }
        }
        
        public static string FtpTestFailedBadCredentials {
            get {
                    return ResourceManager.GetGlobalResourceString("@FtpTestFailedBadCredentials");
            }
        }
        
        public static string FtpTestFailedCoundNotFindDirectory {
            get {
                    return ResourceManager.GetGlobalResourceString("@FtpTestFailedCoundNotFindDirectory");
            }
        }
        
        public static string FtpTestSucceeded {
            get {
                    return ResourceManager.GetGlobalResourceString("@FtpTestSucceeded");
            }
        }
        
        public static string FtpTestSucceededButNoLogFilesFound {
            get {
                    return ResourceManager.GetGlobalResourceString("@FtpTestSucceededButNoLogFilesFound");
            }
        }
        
        public static string FullPath {
            get {
                    return ResourceManager.GetGlobalResourceString("@FullPath");
            }
        }
        
        public static string General {
            get {
                    return ResourceManager.GetGlobalResourceString("@General");
            }
        }
        
        public static string Generate {
            get {
                    return ResourceManager.GetGlobalResourceString("@Generate");
            }
        }
        
        public static string GenerateReport {
            get {
                    return ResourceManager.GetGlobalResourceString("@GenerateReport");
            }
        }
        
        public static string GenericDelete {
            get {
                    return ResourceManager.GetGlobalResourceString("@GenericDelete");
            }
        }
        
        public static string GenericErrorFormat {
            get {
                    return ResourceManager.GetGlobalResourceString("@GenericErrorFormat");
            }
        }
        
        public static string GetSuggestions {
            get {
                    return ResourceManager.GetGlobalResourceString("@GetSuggestions");
            }
        }
        
        public static string GettingStartedPrompt {
            get {
                    return ResourceManager.GetGlobalResourceString("@GettingStartedPrompt");
            }
        }
        
        public static string GooglePageRank {
            get {
                    return ResourceManager.GetGlobalResourceString("@GooglePageRank");
            }
        }
        
        public static string GreaterThan {
            get {
                    return ResourceManager.GetGlobalResourceString("@GreaterThan");
            }
        }
        
        public static string GridCounter {
            get {
                    return ResourceManager.GetGlobalResourceString("@GridCounter");
            }
        }
        
        public static string Group {
            get {
                    return ResourceManager.GetGlobalResourceString("@Group");
            }
        }
        
        public static string GroupBy {
            get {
                    return ResourceManager.GetGlobalResourceString("@GroupBy");
            }
        }
        
        public static string Help {
            get {
                    return ResourceManager.GetGlobalResourceString("@Help");
            }
        }
        
        public static string HelpForPage {
            get {
                    return ResourceManager.GetGlobalResourceString("@HelpForPage");
            }
        }
        
        public static string High {
            get {
                    return ResourceManager.GetGlobalResourceString("@High");
            }
        }
        
        public static string HighCurrentLow {
            get {
                    return ResourceManager.GetGlobalResourceString("@HighCurrentLow");
            }
        }
        
        public static string HighSite {
            get {
                    return ResourceManager.GetGlobalResourceString("@HighSite");
            }
        }
        
        public static string Hits {
            get {
                    return ResourceManager.GetGlobalResourceString("@Hits");
            }
        }
        
        public static string Hour {
            get {
                    return ResourceManager.GetGlobalResourceString("@Hour");
            }
        }
        
        public static string HourFormatString {
            get {
                    return ResourceManager.GetGlobalResourceString("@HourFormatString");
            }
        }
        
        public static string Hourly {
            get {
                    return ResourceManager.GetGlobalResourceString("@Hourly");
            }
        }
        
        public static string HourOfDay {
            get {
                    return ResourceManager.GetGlobalResourceString("@HourOfDay");
            }
        }
        
        public static string Hours {
            get {
                    return ResourceManager.GetGlobalResourceString("@Hours");
            }
        }
        
        public static string HoursFormatString {
            get {
                    return ResourceManager.GetGlobalResourceString("@HoursFormatString");
            }
        }
        
        public static string HttpsError {
            get {
                    return ResourceManager.GetGlobalResourceString("@HttpsError");
            }
        }
        
        public static string Idle {
            get {
                    return ResourceManager.GetGlobalResourceString("@Idle");
            }
        }
        
        public static string IdleTimeBetweenLoops {
            get {
                    return ResourceManager.GetGlobalResourceString("@IdleTimeBetweenLoops");
            }
        }
        
        public static string IgnoreItems {
            get {
                    return ResourceManager.GetGlobalResourceString("@IgnoreItems");
            }
        }
        
        public static string IISMicrosoftLogFormat {
            get {
                    return ResourceManager.GetGlobalResourceString("@IISMicrosoftLogFormat");
            }
        }
        
        public static string IISNCSALogFormat {
            get {
                    return ResourceManager.GetGlobalResourceString("@IISNCSALogFormat");
            }
        }
        
        public static string IISW3CexLogFormat {
            get {
                    return ResourceManager.GetGlobalResourceString("@IISW3CexLogFormat");
            }
        }
        
        public static string Images {
            get {
                    return ResourceManager.GetGlobalResourceString("@Images");
            }
        }
        
        public static string Impersonate {
            get {
                    return ResourceManager.GetGlobalResourceString("@Impersonate");
            }
        }
        
        public static string ImpersonateUser {
            get {
                    return ResourceManager.GetGlobalResourceString("@ImpersonateUser");
            }
        }
        
        public static string Import {
            get {
                    return ResourceManager.GetGlobalResourceString("@Import");
            }
        }
        
        public static string ImportantExclamation {
            get {
                    return ResourceManager.GetGlobalResourceString("@ImportantExclamation");
            }
        }
        
        public static string ImportFilter {
            get {
                    return ResourceManager.GetGlobalResourceString("@ImportFilter");
            }
        }
        
        public static string ImportFiltering {
            get {
                    return ResourceManager.GetGlobalResourceString("@ImportFiltering");
            }
        }
        
        public static string Importing {
            get {
                    return ResourceManager.GetGlobalResourceString("@Importing");
            }
        }
        
        public static string ImportPriority {
            get {
                    return ResourceManager.GetGlobalResourceString("@ImportPriority");
            }
        }
        
        public static string ImportSettings {
            get {
                    return ResourceManager.GetGlobalResourceString("@ImportSettings");
            }
        }
        
        public static string ImportSettingsFromIIS {
            get {
                    return ResourceManager.GetGlobalResourceString("@ImportSettingsFromIIS");
            }
        }
        
        public static string ImportSiteFromIIS {
            get {
                    return ResourceManager.GetGlobalResourceString("@ImportSiteFromIIS");
            }
        }
        
        public static string ImportThreads {
            get {
                    return ResourceManager.GetGlobalResourceString("@ImportThreads");
            }
        }
        
        public static string ImportTimePerSite {
            get {
                    return ResourceManager.GetGlobalResourceString("@ImportTimePerSite");
            }
        }
        
        public static string ImportTimeRange {
            get {
                    return ResourceManager.GetGlobalResourceString("@ImportTimeRange");
            }
        }
        
        public static string IncludeArchives {
            get {
                    return ResourceManager.GetGlobalResourceString("@IncludeArchives");
            }
        }
        
        public static string IncludeSubdirectories {
            get {
                    return ResourceManager.GetGlobalResourceString("@IncludeSubdirectories");
            }
        }
        
        public static string Info {
            get {
                    return ResourceManager.GetGlobalResourceString("@Info");
            }
        }
        
        public static string Inputs {
            get {
                    return ResourceManager.GetGlobalResourceString("@Inputs");
            }
        }
        
        public static string InternalPages {
            get {
                    return ResourceManager.GetGlobalResourceString("@InternalPages");
            }
        }
        
        public static string InteractiveQuestions_DailyActivity => ResourceManager.GetGlobalResourceString("@InteractiveQuestions_DailyActivity");
        public static string InteractiveQuestions_DirectReferrers => ResourceManager.GetGlobalResourceString("@InteractiveQuestions_DirectReferrers");
        public static string InteractiveQuestions_EntryPages => ResourceManager.GetGlobalResourceString("@InteractiveQuestions_EntryPages");
        public static string InteractiveQuestions_ExitPages => ResourceManager.GetGlobalResourceString("@InteractiveQuestions_ExitPages");
        public static string InteractiveQuestions_GeoGraphicsByFile => ResourceManager.GetGlobalResourceString("@InteractiveQuestions_GeoGraphicsByFile");
        public static string InteractiveQuestions_IPBandwidth => ResourceManager.GetGlobalResourceString("@InteractiveQuestions_IPBandwidth");
        public static string InteractiveQuestions_InitialReferrers => ResourceManager.GetGlobalResourceString("@InteractiveQuestions_InitialReferrers");
        public static string InteractiveQuestions_QueryItems => ResourceManager.GetGlobalResourceString("@InteractiveQuestions_QueryItems");
        public static string InteractiveQuestions_QueryStrings => ResourceManager.GetGlobalResourceString("@InteractiveQuestions_QueryStrings");
        public static string InteractiveQuestions_TopFilesByIP => ResourceManager.GetGlobalResourceString("@InteractiveQuestions_TopFilesByIP");
        public static string InteractiveQuestions_TopIPsByFile => ResourceManager.GetGlobalResourceString("@InteractiveQuestions_TopIPsByFile");
        public static string InteractiveQuestions_TopPathsByIP => ResourceManager.GetGlobalResourceString("@InteractiveQuestions_TopPathsByIP");
        public static string InteractiveQuestions_TopPathsByVisitorsToPage => ResourceManager.GetGlobalResourceString("@InteractiveQuestions_TopPathsByVisitorsToPage");
        public static string InteractiveQuestions_VisitsBeforeHit => ResourceManager.GetGlobalResourceString("@InteractiveQuestions_VisitsBeforeHit");
        
        public static string Interval {
            get {
                    return ResourceManager.GetGlobalResourceString("@Interval");
            }
        }
        
        public static string InvalidUrl {
            get {
                    return ResourceManager.GetGlobalResourceString("@InvalidUrl");
            }
        }
        
        public static string IPAddress {
            get {
                    return ResourceManager.GetGlobalResourceString("@IPAddress");
            }
        }
        
        public static string IpAddressActivity {
            get {
                    return ResourceManager.GetGlobalResourceString("@IpAddressActivity");
            }
        }
        
        public static string IPAddresses {
            get {
                    return ResourceManager.GetGlobalResourceString("@IPAddresses");
            }
        }
        
        public static string IPlanetLogFormat {
            get {
                    return ResourceManager.GetGlobalResourceString("@IPlanetLogFormat");
            }
        }
        
        public static string Issues {
            get {
                    return ResourceManager.GetGlobalResourceString("@Issues");
            }
        }
        
        public static string ItemCounterFormatterPlural {
            get {
                    return ResourceManager.GetGlobalResourceString("@ItemCounterFormatterPlural");
            }
        }
        
        public static string ItemCounterFormatterSingular {
            get {
                    return ResourceManager.GetGlobalResourceString("@ItemCounterFormatterSingular");
            }
        }
        
        public static string Items {
            get {
                    return ResourceManager.GetGlobalResourceString("@Items");
            }
        }
        
        public static string JavascriptWarning {
            get {
                    return ResourceManager.GetGlobalResourceString("@JavascriptWarning");
            }
        }
        
        public static string Keyword {
            get {
                    return ResourceManager.GetGlobalResourceString("@Keyword");
            }
        }
        
        public static string Keywords {
            get {
                    return ResourceManager.GetGlobalResourceString("@Keywords");
            }
        }
        
        public static string KeywordsOnePerLine {
            get {
                    return ResourceManager.GetGlobalResourceString("@KeywordsOnePerLine");
            }
        }
        
        public static string KeywordSuggestions {
            get {
                    return ResourceManager.GetGlobalResourceString("@KeywordSuggestions");
            }
        }
        
        public static string KeywordVolume {
            get {
                    return ResourceManager.GetGlobalResourceString("@KeywordVolume");
            }
        }
        
        public static string Language {
            get {
                    return ResourceManager.GetGlobalResourceString("@Language");
            }
        }
        
        public static string LastChecked {
            get {
                    return ResourceManager.GetGlobalResourceString("@LastChecked");
            }
        }
        
        public static string LastName {
            get {
                    return ResourceManager.GetGlobalResourceString("@LastName");
            }
        }
        
        public static string LastScan {
            get {
                    return ResourceManager.GetGlobalResourceString("@LastScan");
            }
        }
        
        public static string LastSent {
            get {
                    return ResourceManager.GetGlobalResourceString("@LastSent");
            }
        }
        
        public static string LastTimeStampFormatted {
            get {
                    return ResourceManager.GetGlobalResourceString("@LastTimeStampFormatted");
            }
        }
        
        public static string License {
            get {
                    return ResourceManager.GetGlobalResourceString("@License");
            }
        }
        
        public static string LicenseConflictMessage {
            get {
                    return ResourceManager.GetGlobalResourceString("@LicenseConflictMessage");
            }
        }
        
        public static string LicenseConflictSubject {
            get {
                    return ResourceManager.GetGlobalResourceString("@LicenseConflictSubject");
            }
        }
        
        public static string LicenseKey {
            get {
                    return ResourceManager.GetGlobalResourceString("@LicenseKey");
            }
        }
        
        public static string Licensing {
            get {
                    return ResourceManager.GetGlobalResourceString("@Licensing");
            }
        }
        
        public static string LimitRange {
            get {
                    return ResourceManager.GetGlobalResourceString("@LimitRange");
            }
        }
        
        public static string Limits {
            get {
                    return ResourceManager.GetGlobalResourceString("@Limits");
            }
        }
        
        public static string LinkColor {
            get {
                    return ResourceManager.GetGlobalResourceString("@LinkColor");
            }
        }
        
        public static string LoadDefaults {
            get {
                    return ResourceManager.GetGlobalResourceString("@LoadDefaults");
            }
        }
        
        public static string Loading {
            get {
                    return ResourceManager.GetGlobalResourceString("@Loading");
            }
        }
        
        public static string LoadingRequest {
            get {
                    return ResourceManager.GetGlobalResourceString("@LoadingRequest");
            }
        }
        
        public static string LocalOrUNCPath {
            get {
                    return ResourceManager.GetGlobalResourceString("@LocalOrUNCPath");
            }
        }
        
        public static string LocalPath {
            get {
                    return ResourceManager.GetGlobalResourceString("@LocalPath");
            }
        }
        
        public static string LogAnalysis {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogAnalysis");
            }
        }
        
        public static string LogFileDisabled {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogFileDisabled");
            }
        }
        
        public static string LogFiles {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogFiles");
            }
        }
        
        public static string LogFormat {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogFormat");
            }
        }
        
        public static string LogFTP {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogFTP");
            }
        }
        
        public static string LogImportStatus {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogImportStatus");
            }
        }
        
        public static string LogImportStatusTitle {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogImportStatusTitle");
            }
        }
        
        public static string Login {
            get {
                    return ResourceManager.GetGlobalResourceString("@Login");
            }
        }
        
        public static string LogLocation {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogLocation");
            }
        }
        
        public static string LogLocations {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogLocations");
            }
        }
        
        public static string LogOptions {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogOptions");
            }
        }
        
        public static string Logout {
            get {
                    return ResourceManager.GetGlobalResourceString("@Logout");
            }
        }
        
        public static string LogProcessingRule {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogProcessingRule");
            }
        }
        
        public static string LogProcessingRules {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogProcessingRules");
            }
        }
        
        public static string LogsImported {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogsImported");
            }
        }
        
        public static string LogType_Friendly_ApacheCLF {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogType_Friendly_ApacheCLF");
            }
        }
        
        public static string LogType_Friendly_ApacheNCSAEx {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogType_Friendly_ApacheNCSAEx");
            }
        }
        
        public static string LogType_Friendly_CLF {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogType_Friendly_CLF");
            }
        }
        
        public static string LogType_Friendly_IIS {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogType_Friendly_IIS");
            }
        }
        
        public static string LogType_Friendly_IPlanetCLF {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogType_Friendly_IPlanetCLF");
            }
        }
        
        public static string LogType_Friendly_NCSA {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogType_Friendly_NCSA");
            }
        }
        
        public static string LogType_Friendly_W3Cex {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogType_Friendly_W3Cex");
            }
        }
        
        public static string LogWildCard {
            get {
                    return ResourceManager.GetGlobalResourceString("@LogWildCard");
            }
        }
        
        public static string Low {
            get {
                    return ResourceManager.GetGlobalResourceString("@Low");
            }
        }
        
        public static string Map {
            get {
                    return ResourceManager.GetGlobalResourceString("@Map");
            }
        }
        
        public static string MatchOption {
            get {
                    return ResourceManager.GetGlobalResourceString("@MatchOption");
            }
        }
        
        public static string MaxCompression {
            get {
                    return ResourceManager.GetGlobalResourceString("@MaxCompression");
            }
        }
        
        public static string MaxPageCrawl {
            get {
                    return ResourceManager.GetGlobalResourceString("@MaxPageCrawl");
            }
        }
        
        public static string MaxPagesPerMinute {
            get {
                    return ResourceManager.GetGlobalResourceString("@MaxPagesPerMinute");
            }
        }
        
        public static string MaxQueryPages {
            get {
                    return ResourceManager.GetGlobalResourceString("@MaxQueryPages");
            }
        }
        
        public static string MaxSessionsPerSite {
            get {
                    return ResourceManager.GetGlobalResourceString("@MaxSessionsPerSite");
            }
        }
        
        public static string Medium {
            get {
                    return ResourceManager.GetGlobalResourceString("@Medium");
            }
        }
        
        public static string Message {
            get {
                    return ResourceManager.GetGlobalResourceString("@Message");
            }
        }
        
        public static string Milliseconds {
            get {
                    return ResourceManager.GetGlobalResourceString("@Milliseconds");
            }
        }
        
        public static string Minutes {
            get {
                    return ResourceManager.GetGlobalResourceString("@Minutes");
            }
        }
        
        public static string MinutesFormatString {
            get {
                    return ResourceManager.GetGlobalResourceString("@MinutesFormatString");
            }
        }
        
        public static string MobilePhones {
            get {
                    return ResourceManager.GetGlobalResourceString("@MobilePhones");
            }
        }
        
        public static string Monday {
            get {
                    return ResourceManager.GetGlobalResourceString("@Monday");
            }
        }
        
        public static string Month {
            get {
                    return ResourceManager.GetGlobalResourceString("@Month");
            }
        }
        
        public static string Monthly {
            get {
                    return ResourceManager.GetGlobalResourceString("@Monthly");
            }
        }
        
        public static string Moving {
            get {
                    return ResourceManager.GetGlobalResourceString("@Moving");
            }
        }
        
        public static string MRSNotAuthorized {
            get {
                    return ResourceManager.GetGlobalResourceString("@MRSNotAuthorized");
            }
        }
        
        public static string MSN {
            get {
                    return ResourceManager.GetGlobalResourceString("@MSN");
            }
        }
        
        public static string MyEventAttachments {
            get {
                    return ResourceManager.GetGlobalResourceString("@MyEventAttachments");
            }
        }
        
        public static string NA {
            get {
                    return ResourceManager.GetGlobalResourceString("@NA");
            }
        }
        
        public static string Name {
            get {
                    return ResourceManager.GetGlobalResourceString("@Name");
            }
        }
        
        public static string Never {
            get {
                    return ResourceManager.GetGlobalResourceString("@Never");
            }
        }
        
        public static string NeverCompress {
            get {
                    return ResourceManager.GetGlobalResourceString("@NeverCompress");
            }
        }
        
        public static string NeverDelete {
            get {
                    return ResourceManager.GetGlobalResourceString("@NeverDelete");
            }
        }
        
        public static string New {
            get {
                    return ResourceManager.GetGlobalResourceString("@New");
            }
        }
        
        public static string NewEvent {
            get {
                    return ResourceManager.GetGlobalResourceString("@NewEvent");
            }
        }
        
        public static string NewPassword {
            get {
                    return ResourceManager.GetGlobalResourceString("@NewPassword");
            }
        }
        
        public static string NewUser {
            get {
                    return ResourceManager.GetGlobalResourceString("@NewUser");
            }
        }
        
        public static string Next {
            get {
                    return ResourceManager.GetGlobalResourceString("@Next");
            }
        }
        
        public static string NextScan {
            get {
                    return ResourceManager.GetGlobalResourceString("@NextScan");
            }
        }
        
        public static string No {
            get {
                    return ResourceManager.GetGlobalResourceString("@No");
            }
        }
        
        public static string NoBlankFolders {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoBlankFolders");
            }
        }
        
        public static string NoCompression {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoCompression");
            }
        }
        
        public static string NoCustomReports {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoCustomReports");
            }
        }
        
        public static string NoData {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoData");
            }
        }
        
        public static string NoFileSelected {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoFileSelected");
            }
        }
        
        public static string NoItems {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoItems");
            }
        }
        
        public static string NoItemSelected {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoItemSelected");
            }
        }
        
        public static string NoItemsInThisView {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoItemsInThisView");
            }
        }
        
        public static string NoLogLocations {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoLogLocations");
            }
        }
        
        public static string None {
            get {
                    return ResourceManager.GetGlobalResourceString("@None");
            }
        }
        
        public static string NoReferrer {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoReferrer");
            }
        }
        
        public static string NoReport {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoReport");
            }
        }
        
        public static string NoReports {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoReports");
            }
        }
        
        public static string NoReportSelected {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoReportSelected");
            }
        }
        
        public static string Normal {
            get {
                    return ResourceManager.GetGlobalResourceString("@Normal");
            }
        }
        
        public static string NoSeoCampaigns {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoSeoCampaigns");
            }
        }
        
        public static string NoSiteResources {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoSiteResources");
            }
        }
        
        public static string NoSMTPSettingsMessage {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoSMTPSettingsMessage");
            }
        }
        
        public static string NoStatsOptionsEnabled {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoStatsOptionsEnabled");
            }
        }
        
        public static string NotAvailable {
            get {
                    return ResourceManager.GetGlobalResourceString("@NotAvailable");
            }
        }
        
        public static string NotificationProfile {
            get {
                    return ResourceManager.GetGlobalResourceString("@NotificationProfile");
            }
        }
        
        public static string NotificationProfileName {
            get {
                    return ResourceManager.GetGlobalResourceString("@NotificationProfileName");
            }
        }
        
        public static string NotificationProfiles {
            get {
                    return ResourceManager.GetGlobalResourceString("@NotificationProfiles");
            }
        }
        
        public static string NoTrialAvailable {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoTrialAvailable");
            }
        }
        
        public static string NotRunning {
            get {
                    return ResourceManager.GetGlobalResourceString("@NotRunning");
            }
        }
        
        public static string NoUserAgent {
            get {
                    return ResourceManager.GetGlobalResourceString("@NoUserAgent");
            }
        }
        
        public static string OK {
            get {
                    return ResourceManager.GetGlobalResourceString("@OK");
            }
        }
        
        public static string OldName {
            get {
                    return ResourceManager.GetGlobalResourceString("@OldName");
            }
        }
        
        public static string OnePerLine {
            get {
                    return ResourceManager.GetGlobalResourceString("@OnePerLine");
            }
        }
        
        public static string OperatingSystems {
            get {
                    return ResourceManager.GetGlobalResourceString("@OperatingSystems");
            }
        }
        
        public static string OperatingSystemVersions {
            get {
                    return ResourceManager.GetGlobalResourceString("@OperatingSystemVersions");
            }
        }
        
        public static string Optional {
            get {
                    return ResourceManager.GetGlobalResourceString("@Optional");
            }
        }
        
        public static string OptionalInParentheses {
            get {
                    return ResourceManager.GetGlobalResourceString("@OptionalInParentheses");
            }
        }
        
        public static string Options {
            get {
                    return ResourceManager.GetGlobalResourceString("@Options");
            }
        }
        
        public static string Order {
            get {
                    return ResourceManager.GetGlobalResourceString("@Order");
            }
        }
        
        public static string OriginalLogs {
            get {
                    return ResourceManager.GetGlobalResourceString("@OriginalLogs");
            }
        }
        
        public static string Other {
            get {
                    return ResourceManager.GetGlobalResourceString("@Other");
            }
        }
        
        public static string OtherItems_Count {
            get {
                    return ResourceManager.GetGlobalResourceString("@OtherItems_Count");
            }
        }
        
        public static string OtherItems_NoCount {
            get {
                    return ResourceManager.GetGlobalResourceString("@OtherItems_NoCount");
            }
        }
        
        public static string OverrideSettings {
            get {
                    return ResourceManager.GetGlobalResourceString("@OverrideSettings");
            }
        }
        
        public static string Overview {
            get {
                    return ResourceManager.GetGlobalResourceString("@Overview");
            }
        }
        
        public static string OverviewReport_Demographics {
            get {
                    return ResourceManager.GetGlobalResourceString("@OverviewReport_Demographics");
            }
        }
        
        public static string OverviewReport_ServerHealth {
            get {
                    return ResourceManager.GetGlobalResourceString("@OverviewReport_ServerHealth");
            }
        }
        
        public static string OverviewReport_SiteActivity {
            get {
                    return ResourceManager.GetGlobalResourceString("@OverviewReport_SiteActivity");
            }
        }
        
        public static string OverviewReport_Spiders {
            get {
                    return ResourceManager.GetGlobalResourceString("@OverviewReport_Spiders");
            }
        }
        
        public static string OverviewReport_Workspace {
            get {
                    return ResourceManager.GetGlobalResourceString("@OverviewReport_Workspace");
            }
        }
        
        public static string Page {
            get {
                    return ResourceManager.GetGlobalResourceString("@Page");
            }
        }
        
        public static string PageActivity {
            get {
                    return ResourceManager.GetGlobalResourceString("@PageActivity");
            }
        }
        
        public static string PageAlias {
            get {
                    return ResourceManager.GetGlobalResourceString("@PageAlias");
            }
        }
        
        public static string PageAliases {
            get {
                    return ResourceManager.GetGlobalResourceString("@PageAliases");
            }
        }
        
        public static string PageAliasGridChange {
            get {
                    return ResourceManager.GetGlobalResourceString("@PageAliasGridChange");
            }
        }
        
        public static string PageDetails {
            get {
                    return ResourceManager.GetGlobalResourceString("@PageDetails");
            }
        }
        
        public static string PageError {
            get {
                    return ResourceManager.GetGlobalResourceString("@PageError");
            }
        }
        
        public static string PagePath {
            get {
                    return ResourceManager.GetGlobalResourceString("@PagePath");
            }
        }
        
        public static string Pages {
            get {
                    return ResourceManager.GetGlobalResourceString("@Pages");
            }
        }
        
        public static string PagesCrawled {
            get {
                    return ResourceManager.GetGlobalResourceString("@PagesCrawled");
            }
        }
        
        public static string PagesDiscovered {
            get {
                    return ResourceManager.GetGlobalResourceString("@PagesDiscovered");
            }
        }
        
        public static string PageSummary {
            get {
                    return ResourceManager.GetGlobalResourceString("@PageSummary");
            }
        }
        
        public static string PageUrl {
            get {
                    return ResourceManager.GetGlobalResourceString("@PageUrl");
            }
        }
        
        public static string PageUtilization {
            get {
                    return ResourceManager.GetGlobalResourceString("@PageUtilization");
            }
        }
        
        public static string Parent {
            get {
                    return ResourceManager.GetGlobalResourceString("@Parent");
            }
        }
        
        public static string ParentFolder {
            get {
                    return ResourceManager.GetGlobalResourceString("@ParentFolder");
            }
        }
        
        public static string Password {
            get {
                    return ResourceManager.GetGlobalResourceString("@Password");
            }
        }
        
        public static string PasswordNew {
            get {
                    return ResourceManager.GetGlobalResourceString("@PasswordNew");
            }
        }
        
        public static string PasswordOld {
            get {
                    return ResourceManager.GetGlobalResourceString("@PasswordOld");
            }
        }
        
        public static string Paths {
            get {
                    return ResourceManager.GetGlobalResourceString("@Paths");
            }
        }
        
        public static string Pause {
            get {
                    return ResourceManager.GetGlobalResourceString("@Pause");
            }
        }
        
        public static string Paused {
            get {
                    return ResourceManager.GetGlobalResourceString("@Paused");
            }
        }
        
        public static string PdfReportFooter {
            get {
                    return ResourceManager.GetGlobalResourceString("@PdfReportFooter");
            }
        }
        
        public static string Percentages {
            get {
                    return ResourceManager.GetGlobalResourceString("@Percentages");
            }
        }
        
        public static string PercentCompleted {
            get {
                    return ResourceManager.GetGlobalResourceString("@PercentCompleted");
            }
        }
        
        public static string Performance {
            get {
                    return ResourceManager.GetGlobalResourceString("@Performance");
            }
        }
        
        public static string Permanent {
            get {
                    return ResourceManager.GetGlobalResourceString("@Permanent");
            }
        }
        
        public static string Personalization {
            get {
                    return ResourceManager.GetGlobalResourceString("@Personalization");
            }
        }
        
        public static string PleaseWait {
            get {
                    return ResourceManager.GetGlobalResourceString("@PleaseWait");
            }
        }
        
        public static string PleaseWaitForData {
            get {
                    return ResourceManager.GetGlobalResourceString("@PleaseWaitForData");
            }
        }
        
        public static string Port {
            get {
                    return ResourceManager.GetGlobalResourceString("@Port");
            }
        }
        
        public static string Positions {
            get {
                    return ResourceManager.GetGlobalResourceString("@Positions");
            }
        }
        
        public static string PresetSettings_High {
            get {
                    return ResourceManager.GetGlobalResourceString("@PresetSettings_High");
            }
        }
        
        public static string PresetSettings_Low {
            get {
                    return ResourceManager.GetGlobalResourceString("@PresetSettings_Low");
            }
        }
        
        public static string PresetSettings_Medium {
            get {
                    return ResourceManager.GetGlobalResourceString("@PresetSettings_Medium");
            }
        }
        
        public static string Prev {
            get {
                    return ResourceManager.GetGlobalResourceString("@Prev");
            }
        }
        
        public static string Previous {
            get {
                    return ResourceManager.GetGlobalResourceString("@Previous");
            }
        }
        
        public static string PreviousRetrievalCompleted {
            get {
                    return ResourceManager.GetGlobalResourceString("@PreviousRetrievalCompleted");
            }
        }
        
        public static string PreviousRetrievalInProgress {
            get {
                    return ResourceManager.GetGlobalResourceString("@PreviousRetrievalInProgress");
            }
        }
        
        public static string PreviousRetrievalQueued {
            get {
                    return ResourceManager.GetGlobalResourceString("@PreviousRetrievalQueued");
            }
        }
        
        public static string PrimaryColor {
            get {
                    return ResourceManager.GetGlobalResourceString("@PrimaryColor");
            }
        }
        
        public static string Print {
            get {
                    return ResourceManager.GetGlobalResourceString("@Print");
            }
        }
        
        public static string PrintPreview {
            get {
                    return ResourceManager.GetGlobalResourceString("@PrintPreview");
            }
        }
        
        public static string Priority {
            get {
                    return ResourceManager.GetGlobalResourceString("@Priority");
            }
        }
        
        public static string Processing {
            get {
                    return ResourceManager.GetGlobalResourceString("@Processing");
            }
        }
        
        public static string ProductName_Enterprise {
            get {
                    return ResourceManager.GetGlobalResourceString("@ProductName_Enterprise");
            }
        }
        
        public static string ProductName_Free {
            get {
                    return ResourceManager.GetGlobalResourceString("@ProductName_Free");
            }
        }
        
        public static string ProductName_Professional {
            get {
                    return ResourceManager.GetGlobalResourceString("@ProductName_Professional");
            }
        }
        
        public static string ProductName_Short {
            get {
                    return ResourceManager.GetGlobalResourceString("@ProductName_Short");
            }
        }
        
        public static string Professional {
            get {
                    return ResourceManager.GetGlobalResourceString("@Professional");
            }
        }
        
        public static string PropagateNow {
            get {
                    return ResourceManager.GetGlobalResourceString("@PropagateNow");
            }
        }
        
        public static string PurgeConfirm {
            get {
                    return ResourceManager.GetGlobalResourceString("@PurgeConfirm");
            }
        }
        
        public static string Quarter {
            get {
                    return ResourceManager.GetGlobalResourceString("@Quarter");
            }
        }
        
        public static string Quarterly {
            get {
                    return ResourceManager.GetGlobalResourceString("@Quarterly");
            }
        }
        
        public static string Queries {
            get {
                    return ResourceManager.GetGlobalResourceString("@Queries");
            }
        }
        
        public static string Query {
            get {
                    return ResourceManager.GetGlobalResourceString("@Query");
            }
        }
        
        public static string Query_DailyActivity {
            get {
                    return ResourceManager.GetGlobalResourceString("@Query_DailyActivity");
            }
        }
        
        public static string Query_Geographics {
            get {
                    return ResourceManager.GetGlobalResourceString("@Query_Geographics");
            }
        }
        
        public static string Query_IPBandwidth {
            get {
                    return ResourceManager.GetGlobalResourceString("@Query_IPBandwidth");
            }
        }
        
        public static string Query_QueryItems {
            get {
                    return ResourceManager.GetGlobalResourceString("@Query_QueryItems");
            }
        }
        
        public static string Query_QueryStrings {
            get {
                    return ResourceManager.GetGlobalResourceString("@Query_QueryStrings");
            }
        }
        
        public static string Query_Referrers {
            get {
                    return ResourceManager.GetGlobalResourceString("@Query_Referrers");
            }
        }
        
        public static string Query_TopFiles {
            get {
                    return ResourceManager.GetGlobalResourceString("@Query_TopFiles");
            }
        }
        
        public static string Query_TopIPs {
            get {
                    return ResourceManager.GetGlobalResourceString("@Query_TopIPs");
            }
        }
        
        public static string Query_TopPaths {
            get {
                    return ResourceManager.GetGlobalResourceString("@Query_TopPaths");
            }
        }
        
        public static string Query_TopPathsByPage {
            get {
                    return ResourceManager.GetGlobalResourceString("@Query_TopPathsByPage");
            }
        }
        
        public static string Query_Usernames {
            get {
                    return ResourceManager.GetGlobalResourceString("@Query_Usernames");
            }
        }
        
        public static string Query_VisitsBeforeHit {
            get {
                    return ResourceManager.GetGlobalResourceString("@Query_VisitsBeforeHit");
            }
        }
        
        public static string QueryStringVariables {
            get {
                    return ResourceManager.GetGlobalResourceString("@QueryStringVariables");
            }
        }
        
        public static string QueryVariable {
            get {
                    return ResourceManager.GetGlobalResourceString("@QueryVariable");
            }
        }
        
        public static string QueryVariables {
            get {
                    return ResourceManager.GetGlobalResourceString("@QueryVariables");
            }
        }
        
        public static string QueryVariableWarning {
            get {
                    return ResourceManager.GetGlobalResourceString("@QueryVariableWarning");
            }
        }
        
        public static string Question {
            get {
                    return ResourceManager.GetGlobalResourceString("@Question");
            }
        }
        
        public static string Queued {
            get {
                    return ResourceManager.GetGlobalResourceString("@Queued");
            }
        }
        
        public static string RangeSeparator {
            get {
                    return ResourceManager.GetGlobalResourceString("@RangeSeparator");
            }
        }
        
        public static string RatioBars {
            get {
                    return ResourceManager.GetGlobalResourceString("@RatioBars");
            }
        }
        
        public static string RawLogAutoDelete {
            get {
                    return ResourceManager.GetGlobalResourceString("@RawLogAutoDelete");
            }
        }
        
        public static string RawLogCompress {
            get {
                    return ResourceManager.GetGlobalResourceString("@RawLogCompress");
            }
        }
        
        public static string ReaderThreads {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReaderThreads");
            }
        }
        
        public static string ReaderTimeSlice {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReaderTimeSlice");
            }
        }
        
        public static string ReferringSites {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReferringSites");
            }
        }
        
        public static string Refresh {
            get {
                    return ResourceManager.GetGlobalResourceString("@Refresh");
            }
        }
        
        public static string ReImporting {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReImporting");
            }
        }
        
        public static string ReimportingRange {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReimportingRange");
            }
        }
        
        public static string ReimportSpecificMonthNote {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReimportSpecificMonthNote");
            }
        }
        
        public static string Reminder {
            get {
                    return ResourceManager.GetGlobalResourceString("@Reminder");
            }
        }
        
        public static string Reminders {
            get {
                    return ResourceManager.GetGlobalResourceString("@Reminders");
            }
        }
        
        public static string RemindOther {
            get {
                    return ResourceManager.GetGlobalResourceString("@RemindOther");
            }
        }
        
        public static string Report {
            get {
                    return ResourceManager.GetGlobalResourceString("@Report");
            }
        }
        
        public static string ReportCanceled {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportCanceled");
            }
        }
        
        public static string ReportFooter_Average {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportFooter_Average");
            }
        }
        
        public static string ReportFooter_Maximum {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportFooter_Maximum");
            }
        }
        
        public static string ReportFooter_Minimum {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportFooter_Minimum");
            }
        }
        
        public static string ReportHeader_AvgBandwidthBytesPerPage {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_AvgBandwidthBytesPerPage");
            }
        }
        
        public static string ReportHeader_AvgBandwidthIn {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_AvgBandwidthIn");
            }
        }
        
        public static string ReportHeader_AvgBandwidthOut {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_AvgBandwidthOut");
            }
        }
        
        public static string ReportHeader_AvgTimeTaken {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_AvgTimeTaken");
            }
        }
        
        public static string ReportHeader_AvgTimeTakenMS {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_AvgTimeTakenMS");
            }
        }
        
        public static string ReportHeader_AvgTimeTakenMsPerPage {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_AvgTimeTakenMsPerPage");
            }
        }
        
        public static string ReportHeader_AvgVisitLengthSeconds {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_AvgVisitLengthSeconds");
            }
        }
        
        public static string ReportHeader_Bandwidth {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Bandwidth");
            }
        }
        
        public static string ReportHeader_BandwidthBytes {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_BandwidthBytes");
            }
        }
        
        public static string ReportHeader_BandwidthMB {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_BandwidthMB");
            }
        }
        
        public static string ReportHeader_BouncePercentage {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_BouncePercentage");
            }
        }
        
        public static string ReportHeader_Bounces {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Bounces");
            }
        }
        
        public static string ReportHeader_Browser {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Browser");
            }
        }
        
        public static string ReportHeader_City {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_City");
            }
        }
        
        public static string ReportHeader_CompetitorPageRank {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_CompetitorPageRank");
            }
        }
        
        public static string ReportHeader_CompetitorPopularityCount {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_CompetitorPopularityCount");
            }
        }
        
        public static string ReportHeader_CompetitorSaturationCount {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_CompetitorSaturationCount");
            }
        }
        
        public static string ReportHeader_CompetitorSearchRank {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_CompetitorSearchRank");
            }
        }
        
        public static string ReportHeader_Country {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Country");
            }
        }
        
        public static string ReportHeader_CountryCode {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_CountryCode");
            }
        }
        
        public static string ReportHeader_CurrentPage {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_CurrentPage");
            }
        }
        
        public static string ReportHeader_DateFirstHit {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_DateFirstHit");
            }
        }
        
        public static string ReportHeader_DateLastHit {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_DateLastHit");
            }
        }
        
        public static string ReportHeader_Day {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Day");
            }
        }
        
        public static string ReportHeader_Device {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Device");
            }
        }
        
        public static string ReportHeader_Directory {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Directory");
            }
        }
        
        public static string ReportHeader_Document {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Document");
            }
        }
        
        public static string ReportHeader_Download {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Download");
            }
        }
        
        public static string ReportHeader_Drilldown {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Drilldown");
            }
        }
        
        public static string ReportHeader_EntrancePercentage {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_EntrancePercentage");
            }
        }
        
        public static string ReportHeader_Entrances {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Entrances");
            }
        }
        
        public static string ReportHeader_EntryPoint {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_EntryPoint");
            }
        }
        
        public static string ReportHeader_Errors {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Errors");
            }
        }
        
        public static string ReportHeader_ErrorType {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_ErrorType");
            }
        }
        
        public static string ReportHeader_ExitPercentage {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_ExitPercentage");
            }
        }
        
        public static string ReportHeader_Exits {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Exits");
            }
        }
        
        public static string ReportHeader_Extension {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Extension");
            }
        }
        
        public static string ReportHeader_File {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_File");
            }
        }
        
        public static string ReportHeader_FileBandwidth {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_FileBandwidth");
            }
        }
        
        public static string ReportHeader_Hits {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Hits");
            }
        }
        
        public static string ReportHeader_HitsFromReferrer {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_HitsFromReferrer");
            }
        }
        
        public static string ReportHeader_HostName {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_HostName");
            }
        }
        
        public static string ReportHeader_Hour {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Hour");
            }
        }
        
        public static string ReportHeader_Image {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Image");
            }
        }
        
        public static string ReportHeader_InitialEntryPage {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_InitialEntryPage");
            }
        }
        
        public static string ReportHeader_IP {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_IP");
            }
        }
        
        public static string ReportHeader_ISP {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_ISP");
            }
        }
        
        public static string ReportHeader_Keyword {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Keyword");
            }
        }
        
        public static string ReportHeader_LinkUrl {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_LinkUrl");
            }
        }
        
        public static string ReportHeader_LongMonth {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_LongMonth");
            }
        }
        
        public static string ReportHeader_MobilePhone {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_MobilePhone");
            }
        }
        
        public static string ReportHeader_NewVisits {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_NewVisits");
            }
        }
        
        public static string ReportHeader_OperatingSystem {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_OperatingSystem");
            }
        }
        
        public static string ReportHeader_Organization {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Organization");
            }
        }
        
        public static string ReportHeader_Page {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Page");
            }
        }
        
        public static string ReportHeader_PageRank {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_PageRank");
            }
        }
        
        public static string ReportHeader_Path {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Path");
            }
        }
        
        public static string ReportHeader_Phrase {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Phrase");
            }
        }
        
        public static string ReportHeader_Platform {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Platform");
            }
        }
        
        public static string ReportHeader_PopularityCount {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_PopularityCount");
            }
        }
        
        public static string ReportHeader_Priority {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Priority");
            }
        }
        
        public static string ReportHeader_QueryItem {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_QueryItem");
            }
        }
        
        public static string ReportHeader_QueryString {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_QueryString");
            }
        }
        
        public static string ReportHeader_Rank {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Rank");
            }
        }
        
        public static string ReportHeader_RedirectCode {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_RedirectCode");
            }
        }
        
        public static string ReportHeader_Referrer {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Referrer");
            }
        }
        
        public static string ReportHeader_ReferrerHost {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_ReferrerHost");
            }
        }
        
        public static string ReportHeader_ReferrerUrl {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_ReferrerUrl");
            }
        }
        
        public static string ReportHeader_Region {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Region");
            }
        }
        
        public static string ReportHeader_RegionCode {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_RegionCode");
            }
        }
        
        public static string ReportHeader_ResultCode {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_ResultCode");
            }
        }
        
        public static string ReportHeader_ResultCount {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_ResultCount");
            }
        }
        
        public static string ReportHeader_ReturningVisits {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_ReturningVisits");
            }
        }
        
        public static string ReportHeader_ReturnVisits {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_ReturnVisits");
            }
        }
        
        public static string ReportHeader_SaturationCount {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_SaturationCount");
            }
        }
        
        public static string ReportHeader_SearchEngineName {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_SearchEngineName");
            }
        }
        
        public static string ReportHeader_SearchRank {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_SearchRank");
            }
        }
        
        public static string ReportHeader_ServerIP {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_ServerIP");
            }
        }
        
        public static string ReportHeader_ServerName {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_ServerName");
            }
        }
        
        public static string ReportHeader_Severity {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Severity");
            }
        }
        
        public static string ReportHeader_SiteName {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_SiteName");
            }
        }
        
        public static string ReportHeader_SiteUrl {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_SiteUrl");
            }
        }
        
        public static string ReportHeader_Spider {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Spider");
            }
        }
        
        public static string ReportHeader_TimePeriod {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_TimePeriod");
            }
        }
        
        public static string ReportHeader_TimeTaken {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_TimeTaken");
            }
        }
        
        public static string ReportHeader_TotalBandwidth {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_TotalBandwidth");
            }
        }
        
        public static string ReportHeader_TotalBandwidthMB {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_TotalBandwidthMB");
            }
        }
        
        public static string ReportHeader_UniqueVisits {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_UniqueVisits");
            }
        }
        
        public static string ReportHeader_UserAgent {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_UserAgent");
            }
        }
        
        public static string ReportHeader_UserName {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_UserName");
            }
        }
        
        public static string ReportHeader_Version {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Version");
            }
        }
        
        public static string ReportHeader_Views {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Views");
            }
        }
        
        public static string ReportHeader_Visitors {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Visitors");
            }
        }
        
        public static string ReportHeader_Visits {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Visits");
            }
        }
        
        public static string ReportHeader_VisitsFromReferrer {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_VisitsFromReferrer");
            }
        }
        
        public static string ReportHeader_Volume {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Volume");
            }
        }
        
        public static string ReportHeader_WeekDay {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_WeekDay");
            }
        }
        
        public static string ReportHeader_WeekStarting {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_WeekStarting");
            }
        }
        
        public static string ReportHeader_Year {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportHeader_Year");
            }
        }
        
        public static string ReportItem {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem");
            }
        }
        
        public static string ReportItem_ACT_Daily_Totals {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ACT_Daily_Totals");
            }
        }
        
        public static string ReportItem_ACT_Hourly_Averages {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ACT_Hourly_Averages");
            }
        }
        
        public static string ReportItem_ACT_Hourly_Totals {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ACT_Hourly_Totals");
            }
        }
        
        public static string ReportItem_ACT_Monthly_NewVisitors {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ACT_Monthly_NewVisitors");
            }
        }
        
        public static string ReportItem_ACT_Monthly_Totals {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ACT_Monthly_Totals");
            }
        }
        
        public static string ReportItem_ADMIN_Site_Traffic_Summary {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ADMIN_Site_Traffic_Summary");
            }
        }
        
        public static string ReportItem_ADMIN_Sites_Visitor {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ADMIN_Sites_Visitor");
            }
        }
        
        public static string ReportItem_ADMIN_Traffic_Summary {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ADMIN_Traffic_Summary");
            }
        }
        
        public static string ReportItem_ADMIN_Traffic_Trend {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ADMIN_Traffic_Trend");
            }
        }
        
        public static string ReportItem_ADMIN_Visitor_Summary {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ADMIN_Visitor_Summary");
            }
        }
        
        public static string ReportItem_ADMIN_Visitor_Trend {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ADMIN_Visitor_Trend");
            }
        }
        
        public static string ReportItem_AuthenticatedVisitors {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_AuthenticatedVisitors");
            }
        }
        
        public static string ReportItem_BandwidthSummary {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_BandwidthSummary");
            }
        }
        
        public static string ReportItem_BandwidthTrend {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_BandwidthTrend");
            }
        }
        
        public static string ReportItem_Browsers {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Browsers");
            }
        }
        
        public static string ReportItem_BrowserVersions {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_BrowserVersions");
            }
        }
        
        public static string ReportItem_CEO {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_CEO");
            }
        }
        
        public static string ReportItem_DailyBandwidth {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_DailyBandwidth");
            }
        }
        
        public static string ReportItem_DocumentOptimization_BandwidthOut {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_DocumentOptimization_BandwidthOut");
            }
        }
        
        public static string ReportItem_DownloadOptimization_BandwidthOut {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_DownloadOptimization_BandwidthOut");
            }
        }
        
        public static string ReportItem_GEO_Africa {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_Africa");
            }
        }
        
        public static string ReportItem_GEO_AfricanCities {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_AfricanCities");
            }
        }
        
        public static string ReportItem_GEO_Asia {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_Asia");
            }
        }
        
        public static string ReportItem_GEO_AsianCities {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_AsianCities");
            }
        }
        
        public static string ReportItem_GEO_Europe {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_Europe");
            }
        }
        
        public static string ReportItem_GEO_EuropeanCities {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_EuropeanCities");
            }
        }
        
        public static string ReportItem_GEO_NorthAmerica {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_NorthAmerica");
            }
        }
        
        public static string ReportItem_GEO_NorthAmericanCities {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_NorthAmericanCities");
            }
        }
        
        public static string ReportItem_GEO_Oceania {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_Oceania");
            }
        }
        
        public static string ReportItem_GEO_OceanicCities {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_OceanicCities");
            }
        }
        
        public static string ReportItem_GEO_RegionCA {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_RegionCA");
            }
        }
        
        public static string ReportItem_GEO_RegionCACities {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_RegionCACities");
            }
        }
        
        public static string ReportItem_GEO_RegionUS {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_RegionUS");
            }
        }
        
        public static string ReportItem_GEO_RegionUSCities {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_RegionUSCities");
            }
        }
        
        public static string ReportItem_GEO_RegionWorld {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_RegionWorld");
            }
        }
        
        public static string ReportItem_GEO_SouthAmerica {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_SouthAmerica");
            }
        }
        
        public static string ReportItem_GEO_SouthAmericanCities {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_SouthAmericanCities");
            }
        }
        
        public static string ReportItem_GEO_World {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_World");
            }
        }
        
        public static string ReportItem_GEO_WorldCities {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_GEO_WorldCities");
            }
        }
        
        public static string ReportItem_ImageOptimization_BandwidthOut {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ImageOptimization_BandwidthOut");
            }
        }
        
        public static string ReportItem_INT_404Referrers {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_INT_404Referrers");
            }
        }
        
        public static string ReportItem_INT_DailyActivity {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_INT_DailyActivity");
            }
        }
        
        public static string ReportItem_INT_DirectReferrers {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_INT_DirectReferrers");
            }
        }
        
        public static string ReportItem_INT_IPBandwidth {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_INT_IPBandwidth");
            }
        }
        
        public static string ReportItem_INT_PathsNotHitBySpiders {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_INT_PathsNotHitBySpiders");
            }
        }
        
        public static string ReportItem_INT_QueryItems {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_INT_QueryItems");
            }
        }
        
        public static string ReportItem_INT_QueryStrings {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_INT_QueryStrings");
            }
        }
        
        public static string ReportItem_INT_TopFilesByIP {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_INT_TopFilesByIP");
            }
        }
        
        public static string ReportItem_INT_TopIPsByFile {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_INT_TopIPsByFile");
            }
        }
        
        public static string ReportItem_INT_TopPathsByIP {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_INT_TopPathsByIP");
            }
        }
        
        public static string ReportItem_INT_TopPathsByVisitorsToPage {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_INT_TopPathsByVisitorsToPage");
            }
        }
        
        public static string ReportItem_INT_TopWorldCitiesByFile {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_INT_TopWorldCitiesByFile");
            }
        }
        
        public static string ReportItem_INT_Users {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_INT_Users");
            }
        }
        
        public static string ReportItem_INT_VisitsBeforeHit {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_INT_VisitsBeforeHit");
            }
        }
        
        public static string ReportItem_ISPs {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ISPs");
            }
        }
        
        public static string ReportItem_Marketing {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Marketing");
            }
        }
        
        public static string ReportItem_NoData {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_NoData");
            }
        }
        
        public static string ReportItem_OperatingSystems {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_OperatingSystems");
            }
        }
        
        public static string ReportItem_Organizations {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Organizations");
            }
        }
        
        public static string ReportItem_PageBounces {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_PageBounces");
            }
        }
        
        public static string ReportItem_PageEntrances {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_PageEntrances");
            }
        }
        
        public static string ReportItem_PageExits {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_PageExits");
            }
        }
        
        public static string ReportItem_PageOptimization_BandwidthIn {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_PageOptimization_BandwidthIn");
            }
        }
        
        public static string ReportItem_PageOptimization_BandwidthIn_Spider {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_PageOptimization_BandwidthIn_Spider");
            }
        }
        
        public static string ReportItem_PageOptimization_BandwidthOut {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_PageOptimization_BandwidthOut");
            }
        }
        
        public static string ReportItem_PageOptimization_BandwidthOut_Spider {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_PageOptimization_BandwidthOut_Spider");
            }
        }
        
        public static string ReportItem_PageOptimization_TimeTaken {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_PageOptimization_TimeTaken");
            }
        }
        
        public static string ReportItem_PageOptimization_TimeTaken_Spider {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_PageOptimization_TimeTaken_Spider");
            }
        }
        
        public static string ReportItem_Pages_Indexed_NotHitByPeople {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Pages_Indexed_NotHitByPeople");
            }
        }
        
        public static string ReportItem_Pages_NotIndexed {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Pages_NotIndexed");
            }
        }
        
        public static string ReportItem_Path_EntryFiles {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Path_EntryFiles");
            }
        }
        
        public static string ReportItem_Path_Paths {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Path_Paths");
            }
        }
        
        public static string ReportItem_RecentSpiderActivity {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_RecentSpiderActivity");
            }
        }
        
        public static string ReportItem_RecentSpiderDetails {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_RecentSpiderDetails");
            }
        }
        
        public static string ReportItem_RecentVisitorActivity {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_RecentVisitorActivity");
            }
        }
        
        public static string ReportItem_RecentVisitorDetails {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_RecentVisitorDetails");
            }
        }
        
        public static string ReportItem_ReferringInSiteLinks {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ReferringInSiteLinks");
            }
        }
        
        public static string ReportItem_ReferringURLs {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ReferringURLs");
            }
        }
        
        public static string ReportItem_ReferringURLsWithQueries {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ReferringURLsWithQueries");
            }
        }
        
        public static string ReportItem_ResultCodes {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ResultCodes");
            }
        }
        
        public static string ReportItem_ResultCodes_404 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ResultCodes_404");
            }
        }
        
        public static string ReportItem_ResultCodes_404_Spider {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ResultCodes_404_Spider");
            }
        }
        
        public static string ReportItem_ResultCodes_5xx {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ResultCodes_5xx");
            }
        }
        
        public static string ReportItem_ResultCodes_5xx_Spider {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ResultCodes_5xx_Spider");
            }
        }
        
        public static string ReportItem_ReturnVisits {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ReturnVisits");
            }
        }
        
        public static string ReportItem_SearchPhrases {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SearchPhrases");
            }
        }
        
        public static string ReportItem_SEO {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SEO");
            }
        }
        
        public static string ReportItem_SEO_Engines {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SEO_Engines");
            }
        }
        
        public static string ReportItem_SEO_Keywords {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SEO_Keywords");
            }
        }
        
        public static string ReportItem_SEO_KeywordSources {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SEO_KeywordSources");
            }
        }
        
        public static string ReportItem_SEO_Phrases {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SEO_Phrases");
            }
        }
        
        public static string ReportItem_SEO_PhraseSources {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SEO_PhraseSources");
            }
        }
        
        public static string ReportItem_SeoCompetitivePageRank {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoCompetitivePageRank");
            }
        }
        
        public static string ReportItem_SeoCompetitiveRankings {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoCompetitiveRankings");
            }
        }
        
        public static string ReportItem_SeoCompetitiveRankingsDynamic {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoCompetitiveRankingsDynamic");
            }
        }
        
        public static string ReportItem_SeoCompetitiveVisibility {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoCompetitiveVisibility");
            }
        }
        
        public static string ReportItem_SeoCompetitiveVisibilityDynamic {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoCompetitiveVisibilityDynamic");
            }
        }
        
        public static string ReportItem_SeoKeywordRankings {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoKeywordRankings");
            }
        }
        
        public static string ReportItem_SeoKeywordRankingsDynamic {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoKeywordRankingsDynamic");
            }
        }
        
        public static string ReportItem_SeoKeywordRankingsTrendDynamic {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoKeywordRankingsTrendDynamic");
            }
        }
        
        public static string ReportItem_SeoKeywordRankingTrends {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoKeywordRankingTrends");
            }
        }
        
        public static string ReportItem_SeoPageRankTrends {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoPageRankTrends");
            }
        }
        
        public static string ReportItem_SeoSearchEngineRankings {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoSearchEngineRankings");
            }
        }
        
        public static string ReportItem_SeoSearchEngineRankingsDynamic {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoSearchEngineRankingsDynamic");
            }
        }
        
        public static string ReportItem_SeoSuggestedCompetitors {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoSuggestedCompetitors");
            }
        }
        
        public static string ReportItem_SeoSuggestedKeywords {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoSuggestedKeywords");
            }
        }
        
        public static string ReportItem_SeoVisibility {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoVisibility");
            }
        }
        
        public static string ReportItem_SeoVisibilityDynamic {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoVisibilityDynamic");
            }
        }
        
        public static string ReportItem_SeoVisibilityTrends {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SeoVisibilityTrends");
            }
        }
        
        public static string ReportItem_ServerHostNameActivity {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ServerHostNameActivity");
            }
        }
        
        public static string ReportItem_ServerHostNameTimeTaken {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ServerHostNameTimeTaken");
            }
        }
        
        public static string ReportItem_ServerIPActivity {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ServerIPActivity");
            }
        }
        
        public static string ReportItem_ServerIPTimeTaken {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ServerIPTimeTaken");
            }
        }
        
        public static string ReportItem_ServerNameActivity {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ServerNameActivity");
            }
        }
        
        public static string ReportItem_ServerNameTimeTaken {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ServerNameTimeTaken");
            }
        }
        
        public static string ReportItem_Site_Traffic_Summary {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Site_Traffic_Summary");
            }
        }
        
        public static string ReportItem_Site_Visitor_Summary {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Site_Visitor_Summary");
            }
        }
        
        public static string ReportItem_SiteActivity {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SiteActivity");
            }
        }
        
        public static string ReportItem_SiteTuningErrorsByType {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SiteTuningErrorsByType");
            }
        }
        
        public static string ReportItem_SiteUsage {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SiteUsage");
            }
        }
        
        public static string ReportItem_SiteUser {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_SiteUser");
            }
        }
        
        public static string ReportItem_Spiders {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Spiders");
            }
        }
        
        public static string ReportItem_Top_Directories {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Top_Directories");
            }
        }
        
        public static string ReportItem_Top_Directories_Spider {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Top_Directories_Spider");
            }
        }
        
        public static string ReportItem_Top_Documents {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Top_Documents");
            }
        }
        
        public static string ReportItem_Top_Downloads {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Top_Downloads");
            }
        }
        
        public static string ReportItem_Top_DynamicPages {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Top_DynamicPages");
            }
        }
        
        public static string ReportItem_Top_Files {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Top_Files");
            }
        }
        
        public static string ReportItem_Top_Files_Spider {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Top_Files_Spider");
            }
        }
        
        public static string ReportItem_Top_FileTypes {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Top_FileTypes");
            }
        }
        
        public static string ReportItem_Top_Images {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Top_Images");
            }
        }
        
        public static string ReportItem_Top_Pages {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Top_Pages");
            }
        }
        
        public static string ReportItem_Top_Pages_Spider {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Top_Pages_Spider");
            }
        }
        
        public static string ReportItem_Traffic_Trend {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Traffic_Trend");
            }
        }
        
        public static string ReportItem_Traffic_Trend_Spider {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Traffic_Trend_Spider");
            }
        }
        
        public static string ReportItem_TuningErrorsBySeverity {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_TuningErrorsBySeverity");
            }
        }
        
        public static string ReportItem_TuningErrorsByType {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_TuningErrorsByType");
            }
        }
        
        public static string ReportItem_ViewsPerVisit {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_ViewsPerVisit");
            }
        }
        
        public static string ReportItem_VisitLength_Trend {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_VisitLength_Trend");
            }
        }
        
        public static string ReportItem_Visitors_Trend {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Visitors_Trend");
            }
        }
        
        public static string ReportItem_Webmaster {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItem_Webmaster");
            }
        }
        
        public static string ReportItems {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportItems");
            }
        }
        
        public static string ReportLoaderText {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportLoaderText");
            }
        }
        
        public static string ReportMenu_GeographicInformation {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportMenu_GeographicInformation");
            }
        }
        
        public static string ReportMenu_GeographicInformation_Cities {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportMenu_GeographicInformation_Cities");
            }
        }
        
        public static string ReportMenu_GeographicInformation_Countries {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportMenu_GeographicInformation_Countries");
            }
        }
        
        public static string ReportMenu_GeographicInformation_Regions {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportMenu_GeographicInformation_Regions");
            }
        }
        
        public static string ReportMenu_ReferralInformation {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportMenu_ReferralInformation");
            }
        }
        
        public static string ReportMenu_SeoReports {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportMenu_SeoReports");
            }
        }
        
        public static string ReportMenu_ServerResponses {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportMenu_ServerResponses");
            }
        }
        
        public static string ReportMenu_ServerSummaryReports {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportMenu_ServerSummaryReports");
            }
        }
        
        public static string ReportMenu_ServerTrendReports {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportMenu_ServerTrendReports");
            }
        }
        
        public static string ReportMenu_ServerUtilization {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportMenu_ServerUtilization");
            }
        }
        
        public static string ReportMenu_SiteSummaryReports {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportMenu_SiteSummaryReports");
            }
        }
        
        public static string ReportMenu_StandardReports {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportMenu_StandardReports");
            }
        }
        
        public static string ReportMenu_TrendReports {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportMenu_TrendReports");
            }
        }
        
        public static string ReportOptions {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportOptions");
            }
        }
        
        public static string Reports {
            get {
                    return ResourceManager.GetGlobalResourceString("@Reports");
            }
        }
        
        public static string ReportSettings {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportSettings");
            }
        }
        
        public static string ReportTitleGroupingSuffix {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportTitleGroupingSuffix");
            }
        }
        
        public static string ReportUrl_DataMining {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportUrl_DataMining");
            }
        }
        
        public static string ReportUrl_Details {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportUrl_Details");
            }
        }
        
        public static string ReportUrl_View {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReportUrl_View");
            }
        }
        
        public static string Reprocess {
            get {
                    return ResourceManager.GetGlobalResourceString("@Reprocess");
            }
        }
        
        public static string Re_process {
            get {
                    return ResourceManager.GetGlobalResourceString("@Re-process");
            }
        }
        
        public static string ReprocessingRange {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReprocessingRange");
            }
        }
        
        public static string ReProcessingStats {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReProcessingStats");
            }
        }
        
        public static string ReprocessLogs {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReprocessLogs");
            }
        }
        
        public static string ReprocessSpecificMonthNote {
            get {
                    return ResourceManager.GetGlobalResourceString("@ReprocessSpecificMonthNote");
            }
        }
        
        public static string Required {
            get {
                    return ResourceManager.GetGlobalResourceString("@Required");
            }
        }
        
        public static string Research {
            get {
                    return ResourceManager.GetGlobalResourceString("@Research");
            }
        }
        
        public static string Reset {
            get {
                    return ResourceManager.GetGlobalResourceString("@Reset");
            }
        }
        
        public static string ResetPassword {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResetPassword");
            }
        }
        
        public static string ResetPasswordEmailMessage {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResetPasswordEmailMessage");
            }
        }
        
        public static string ResetPasswordSubject {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResetPasswordSubject");
            }
        }
        
        public static string ResolvedAddress {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResolvedAddress");
            }
        }
        
        public static string ResourceURL {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResourceURL");
            }
        }
        
        public static string ResultCode_100 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_100");
            }
        }
        
        public static string ResultCode_101 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_101");
            }
        }
        
        public static string ResultCode_200 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_200");
            }
        }
        
        public static string ResultCode_201 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_201");
            }
        }
        
        public static string ResultCode_202 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_202");
            }
        }
        
        public static string ResultCode_203 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_203");
            }
        }
        
        public static string ResultCode_204 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_204");
            }
        }
        
        public static string ResultCode_205 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_205");
            }
        }
        
        public static string ResultCode_206 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_206");
            }
        }
        
        public static string ResultCode_300 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_300");
            }
        }
        
        public static string ResultCode_301 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_301");
            }
        }
        
        public static string ResultCode_302 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_302");
            }
        }
        
        public static string ResultCode_303 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_303");
            }
        }
        
        public static string ResultCode_304 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_304");
            }
        }
        
        public static string ResultCode_305 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_305");
            }
        }
        
        public static string ResultCode_306 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_306");
            }
        }
        
        public static string ResultCode_307 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_307");
            }
        }
        
        public static string ResultCode_400 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_400");
            }
        }
        
        public static string ResultCode_401 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_401");
            }
        }
        
        public static string ResultCode_402 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_402");
            }
        }
        
        public static string ResultCode_403 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_403");
            }
        }
        
        public static string ResultCode_404 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_404");
            }
        }
        
        public static string ResultCode_405 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_405");
            }
        }
        
        public static string ResultCode_406 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_406");
            }
        }
        
        public static string ResultCode_407 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_407");
            }
        }
        
        public static string ResultCode_408 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_408");
            }
        }
        
        public static string ResultCode_409 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_409");
            }
        }
        
        public static string ResultCode_410 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_410");
            }
        }
        
        public static string ResultCode_411 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_411");
            }
        }
        
        public static string ResultCode_412 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_412");
            }
        }
        
        public static string ResultCode_413 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_413");
            }
        }
        
        public static string ResultCode_414 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_414");
            }
        }
        
        public static string ResultCode_415 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_415");
            }
        }
        
        public static string ResultCode_416 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_416");
            }
        }
        
        public static string ResultCode_417 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_417");
            }
        }
        
        public static string ResultCode_500 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_500");
            }
        }
        
        public static string ResultCode_501 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_501");
            }
        }
        
        public static string ResultCode_502 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_502");
            }
        }
        
        public static string ResultCode_503 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_503");
            }
        }
        
        public static string ResultCode_504 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_504");
            }
        }
        
        public static string ResultCode_505 {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultCode_505");
            }
        }
        
        public static string ResultFailure_CannotBeEmpty {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultFailure_CannotBeEmpty");
            }
        }
        
        public static string ResultFailure_ImportTimesMustBeDifferent {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultFailure_ImportTimesMustBeDifferent");
            }
        }
        
        public static string ResultFailure_InvalidCharacters {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultFailure_InvalidCharacters");
            }
        }
        
        public static string ResultFailure_NumberMustBeGreaterOrEqualToZero {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultFailure_NumberMustBeGreaterOrEqualToZero");
            }
        }
        
        public static string ResultFailure_RequiresUrl {
            get {
                    return ResourceManager.GetGlobalResourceString("@ResultFailure_RequiresUrl");
            }
        }
        
        public static string Results {
            get {
                    return ResourceManager.GetGlobalResourceString("@Results");
            }
        }
        
        public static string Resume {
            get {
                    return ResourceManager.GetGlobalResourceString("@Resume");
            }
        }
        
        public static string RetrieveSeo {
            get {
                    return ResourceManager.GetGlobalResourceString("@RetrieveSeo");
            }
        }
        
        public static string RetrieveSeoMessage {
            get {
                    return ResourceManager.GetGlobalResourceString("@RetrieveSeoMessage");
            }
        }
        
        public static string RowCounter {
            get {
                    return ResourceManager.GetGlobalResourceString("@RowCounter");
            }
        }
        
        public static string Rows {
            get {
                    return ResourceManager.GetGlobalResourceString("@Rows");
            }
        }
        
        public static string RowsBeforeSleep {
            get {
                    return ResourceManager.GetGlobalResourceString("@RowsBeforeSleep");
            }
        }
        
        public static string RowSleepTime {
            get {
                    return ResourceManager.GetGlobalResourceString("@RowSleepTime");
            }
        }
        
        public static string RowsProcessed {
            get {
                    return ResourceManager.GetGlobalResourceString("@RowsProcessed");
            }
        }
        
        public static string RowsSkipped {
            get {
                    return ResourceManager.GetGlobalResourceString("@RowsSkipped");
            }
        }
        
        public static string Running {
            get {
                    return ResourceManager.GetGlobalResourceString("@Running");
            }
        }
        
        public static string Saturday {
            get {
                    return ResourceManager.GetGlobalResourceString("@Saturday");
            }
        }
        
        public static string Save {
            get {
                    return ResourceManager.GetGlobalResourceString("@Save");
            }
        }
        
        public static string SaveFolder_ErrorInvalidCharacters {
            get {
                    return ResourceManager.GetGlobalResourceString("@SaveFolder_ErrorInvalidCharacters");
            }
        }
        
        public static string ScanFrequency {
            get {
                    return ResourceManager.GetGlobalResourceString("@ScanFrequency");
            }
        }
        
        public static string Scanning {
            get {
                    return ResourceManager.GetGlobalResourceString("@Scanning");
            }
        }
        
        public static string ScanningPercent {
            get {
                    return ResourceManager.GetGlobalResourceString("@ScanningPercent");
            }
        }
        
        public static string ScanNow {
            get {
                    return ResourceManager.GetGlobalResourceString("@ScanNow");
            }
        }
        
        public static string ScanSite {
            get {
                    return ResourceManager.GetGlobalResourceString("@ScanSite");
            }
        }
        
        public static string ScheduledEmailReport {
            get {
                    return ResourceManager.GetGlobalResourceString("@ScheduledEmailReport");
            }
        }
        
        public static string ScheduledEmailReports {
            get {
                    return ResourceManager.GetGlobalResourceString("@ScheduledEmailReports");
            }
        }
        
        public static string Score {
            get {
                    return ResourceManager.GetGlobalResourceString("@Score");
            }
        }
        
        public static string Search {
            get {
                    return ResourceManager.GetGlobalResourceString("@Search");
            }
        }
        
        public static string SearchCount {
            get {
                    return ResourceManager.GetGlobalResourceString("@SearchCount");
            }
        }
        
        public static string SearchEngine {
            get {
                    return ResourceManager.GetGlobalResourceString("@SearchEngine");
            }
        }
        
        public static string SearchEngines {
            get {
                    return ResourceManager.GetGlobalResourceString("@SearchEngines");
            }
        }
        
        public static string SearchString {
            get {
                    return ResourceManager.GetGlobalResourceString("@SearchString");
            }
        }
        
        public static string SearchTerm {
            get {
                    return ResourceManager.GetGlobalResourceString("@SearchTerm");
            }
        }
        
        public static string SearchTerms {
            get {
                    return ResourceManager.GetGlobalResourceString("@SearchTerms");
            }
        }
        
        public static string SecondaryColor {
            get {
                    return ResourceManager.GetGlobalResourceString("@SecondaryColor");
            }
        }
        
        public static string seconds {
            get {
                    return ResourceManager.GetGlobalResourceString("@seconds");
            }
        }
        
        public static string SectionIsLoading {
            get {
                    return ResourceManager.GetGlobalResourceString("@SectionIsLoading");
            }
        }
        
        public static string SelectAll {
            get {
                    return ResourceManager.GetGlobalResourceString("@SelectAll");
            }
        }
        
        public static string SelectIISSiteToImport {
            get {
                    return ResourceManager.GetGlobalResourceString("@SelectIISSiteToImport");
            }
        }
        
        public static string SendNow {
            get {
                    return ResourceManager.GetGlobalResourceString("@SendNow");
            }
        }
        
        public static string SendReportsAfter {
            get {
                    return ResourceManager.GetGlobalResourceString("@SendReportsAfter");
            }
        }
        
        public static string SendToEmail {
            get {
                    return ResourceManager.GetGlobalResourceString("@SendToEmail");
            }
        }
        
        public static string SEO {
            get {
                    return ResourceManager.GetGlobalResourceString("@SEO");
            }
        }
        
        public static string SeoCampaign {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoCampaign");
            }
        }
        
        public static string SeoCampaignLimitReached {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoCampaignLimitReached");
            }
        }
        
        public static string SeoCampaigns {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoCampaigns");
            }
        }
        
        public static string SeoCompetitorLimitExceeded {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoCompetitorLimitExceeded");
            }
        }
        
        public static string SeoCompetitorLimitReached {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoCompetitorLimitReached");
            }
        }
        
        public static string SeoInterval {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoInterval");
            }
        }
        
        public static string SeoKeywordLimitExceeded {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoKeywordLimitExceeded");
            }
        }
        
        public static string SeoKeywordLimitReached {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoKeywordLimitReached");
            }
        }
        
        public static string SeoNotEnabled {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoNotEnabled");
            }
        }
        
        public static string SeoOptions {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoOptions");
            }
        }
        
        public static string SeoProcessingLog_Main {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoProcessingLog_Main");
            }
        }
        
        public static string SeoProcessingLog_SearchEngine {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoProcessingLog_SearchEngine");
            }
        }
        
        public static string SeoProcessingType_GooglePageRankRetrieval {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoProcessingType_GooglePageRankRetrieval");
            }
        }
        
        public static string SeoProcessingType_RankRetrieval {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoProcessingType_RankRetrieval");
            }
        }
        
        public static string SeoProcessingType_VisibilityRetrieval {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoProcessingType_VisibilityRetrieval");
            }
        }
        
        public static string SeoReports {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoReports");
            }
        }
        
        public static string SeoStatus {
            get {
                    return ResourceManager.GetGlobalResourceString("@SeoStatus");
            }
        }
        
        public static string SEOStatusTitle {
            get {
                    return ResourceManager.GetGlobalResourceString("@SEOStatusTitle");
            }
        }
        
        public static string Server {
            get {
                    return ResourceManager.GetGlobalResourceString("@Server");
            }
        }
        
        public static string ServerHealth {
            get {
                    return ResourceManager.GetGlobalResourceString("@ServerHealth");
            }
        }
        
        public static string ServerID {
            get {
                    return ResourceManager.GetGlobalResourceString("@ServerID");
            }
        }
        
        public static string ServerIP {
            get {
                    return ResourceManager.GetGlobalResourceString("@ServerIP");
            }
        }
        
        public static string ServerName {
            get {
                    return ResourceManager.GetGlobalResourceString("@ServerName");
            }
        }
        
        public static string ServerNotOnline {
            get {
                    return ResourceManager.GetGlobalResourceString("@ServerNotOnline");
            }
        }
        
        public static string ServerProfile {
            get {
                    return ResourceManager.GetGlobalResourceString("@ServerProfile");
            }
        }
        
        public static string Servers {
            get {
                    return ResourceManager.GetGlobalResourceString("@Servers");
            }
        }
        
        public static string ServerSupportsResuming {
            get {
                    return ResourceManager.GetGlobalResourceString("@ServerSupportsResuming");
            }
        }
        
        public static string ServerUtilization {
            get {
                    return ResourceManager.GetGlobalResourceString("@ServerUtilization");
            }
        }
        
        public static string ServiceCommunication {
            get {
                    return ResourceManager.GetGlobalResourceString("@ServiceCommunication");
            }
        }
        
        public static string SessionTimeout {
            get {
                    return ResourceManager.GetGlobalResourceString("@SessionTimeout");
            }
        }
        
        public static string SetPageAlias {
            get {
                    return ResourceManager.GetGlobalResourceString("@SetPageAlias");
            }
        }
        
        public static string Settings {
            get {
                    return ResourceManager.GetGlobalResourceString("@Settings");
            }
        }
        
        public static string SettingsSaved {
            get {
                    return ResourceManager.GetGlobalResourceString("@SettingsSaved");
            }
        }
        
        public static string SevenDayOverview {
            get {
                    return ResourceManager.GetGlobalResourceString("@SevenDayOverview");
            }
        }
        
        public static string Severity {
            get {
                    return ResourceManager.GetGlobalResourceString("@Severity");
            }
        }
        
        public static string Sftp {
            get {
                    return ResourceManager.GetGlobalResourceString("@Sftp");
            }
        }
        
        public static string SftpCertificateNote {
            get {
                    return ResourceManager.GetGlobalResourceString("@SftpCertificateNote");
            }
        }
        
        public static string SftpFileError {
            get {
                    return ResourceManager.GetGlobalResourceString("@SftpFileError");
            }
        }
        
        public static string ShortProductName_Enterprise {
            get {
                    return ResourceManager.GetGlobalResourceString("@ShortProductName_Enterprise");
            }
        }
        
        public static string ShortProductName_Free {
            get {
                    return ResourceManager.GetGlobalResourceString("@ShortProductName_Free");
            }
        }
        
        public static string ShortProductName_Professional {
            get {
                    return ResourceManager.GetGlobalResourceString("@ShortProductName_Professional");
            }
        }
        
        public static string ShowServerList {
            get {
                    return ResourceManager.GetGlobalResourceString("@ShowServerList");
            }
        }
        
        public static string ShowSnoozed {
            get {
                    return ResourceManager.GetGlobalResourceString("@ShowSnoozed");
            }
        }
        
        public static string Site {
            get {
                    return ResourceManager.GetGlobalResourceString("@Site");
            }
        }
        
        public static string SiteActivity {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteActivity");
            }
        }
        
        public static string SiteAdmin {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteAdmin");
            }
        }
        
        public static string SiteDefaults {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteDefaults");
            }
        }
        
        public static string SiteDiagnostics {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteDiagnostics");
            }
        }
        
        public static string SiteId {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteId");
            }
        }
        
        public static string SiteIdOrName {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteIdOrName");
            }
        }
        
        public static string SiteInfo {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteInfo");
            }
        }
        
        public static string SiteLimitReached {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteLimitReached");
            }
        }
        
        public static string SiteName {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteName");
            }
        }
        
        public static string SitePropagation {
            get {
                    return ResourceManager.GetGlobalResourceString("@SitePropagation");
            }
        }
        
        public static string Sites {
            get {
                    return ResourceManager.GetGlobalResourceString("@Sites");
            }
        }
        
        public static string SiteSeoSettings_MaxCampaigns {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteSeoSettings_MaxCampaigns");
            }
        }
        
        public static string SiteSeoSettings_MaxCompetitors {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteSeoSettings_MaxCompetitors");
            }
        }
        
        public static string SiteSeoSettings_MaxKeywords {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteSeoSettings_MaxKeywords");
            }
        }
        
        public static string SiteSeoSettings_MaxRanking {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteSeoSettings_MaxRanking");
            }
        }
        
        public static string SiteStatus_FTP_CLOSE {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_FTP_CLOSE");
            }
        }
        
        public static string SiteStatus_FTP_CONNECT {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_FTP_CONNECT");
            }
        }
        
        public static string SiteStatus_FTP_DOWNLOAD {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_FTP_DOWNLOAD");
            }
        }
        
        public static string SiteStatus_FTP_FILELIST {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_FTP_FILELIST");
            }
        }
        
        public static string SiteStatus_FTP_LOGIN {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_FTP_LOGIN");
            }
        }
        
        public static string SiteStatus_GATHER_CLOSING {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_GATHER_CLOSING");
            }
        }
        
        public static string SiteStatus_GATHER_PROCESSINGFILE {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_GATHER_PROCESSINGFILE");
            }
        }
        
        public static string SiteStatus_GATHER_START {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_GATHER_START");
            }
        }
        
        public static string SiteStatus_GATHER_SYNC {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_GATHER_SYNC");
            }
        }
        
        public static string SiteStatus_MOVE_MOVINGFILE {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_MOVE_MOVINGFILE");
            }
        }
        
        public static string SiteStatus_MOVE_STARTING {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_MOVE_STARTING");
            }
        }
        
        public static string SiteStatus_REIMPORT_CLEANING {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_REIMPORT_CLEANING");
            }
        }
        
        public static string SiteStatus_REPROCESS1_CLEAN {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_REPROCESS1_CLEAN");
            }
        }
        
        public static string SiteStatus_REPROCESS1_CLEANDIR {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_REPROCESS1_CLEANDIR");
            }
        }
        
        public static string SiteStatus_REPROCESS2_CLOSING {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_REPROCESS2_CLOSING");
            }
        }
        
        public static string SiteStatus_REPROCESS2_INIT {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_REPROCESS2_INIT");
            }
        }
        
        public static string SiteStatus_REPROCESS2_PROCESSING {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_REPROCESS2_PROCESSING");
            }
        }
        
        public static string SiteStatus_REPROCESS2_PROCESSINGDATE {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_REPROCESS2_PROCESSINGDATE");
            }
        }
        
        public static string SiteStatus_REPROCESS2_WAITING {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteStatus_REPROCESS2_WAITING");
            }
        }
        
        public static string SiteTuning {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteTuning");
            }
        }
        
        public static string SiteTuningHelpMessage {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteTuningHelpMessage");
            }
        }
        
        public static string SiteTuningIssues {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteTuningIssues");
            }
        }
        
        public static string SiteTuningNoIssues {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteTuningNoIssues");
            }
        }
        
        public static string SiteTuningNoResults {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteTuningNoResults");
            }
        }
        
        public static string SiteTuningNotStarted {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteTuningNotStarted");
            }
        }
        
        public static string SiteTuningOptions {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteTuningOptions");
            }
        }
        
        public static string SiteTuningOverview {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteTuningOverview");
            }
        }
        
        public static string SiteTuningScanning {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteTuningScanning");
            }
        }
        
        public static string SiteTuningSeverityFormatter {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteTuningSeverityFormatter");
            }
        }
        
        public static string SiteTuningStatusTitle {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteTuningStatusTitle");
            }
        }
        
        public static string SiteTuningThreads {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteTuningThreads");
            }
        }
        
        public static string SiteUrlUndefined {
            get {
                    return ResourceManager.GetGlobalResourceString("@SiteUrlUndefined");
            }
        }
        
        public static string Skin {
            get {
                    return ResourceManager.GetGlobalResourceString("@Skin");
            }
        }
        
        public static string Skins {
            get {
                    return ResourceManager.GetGlobalResourceString("@Skins");
            }
        }
        
        public static string SmarterLogAutoDelete {
            get {
                    return ResourceManager.GetGlobalResourceString("@SmarterLogAutoDelete");
            }
        }
        
        public static string SmarterLogPath {
            get {
                    return ResourceManager.GetGlobalResourceString("@SmarterLogPath");
            }
        }
        
        public static string SmarterLogs {
            get {
                    return ResourceManager.GetGlobalResourceString("@SmarterLogs");
            }
        }
        
        public static string SMS {
            get {
                    return ResourceManager.GetGlobalResourceString("@SMS");
            }
        }
        
        public static string SMSEmail {
            get {
                    return ResourceManager.GetGlobalResourceString("@SMSEmail");
            }
        }
        
        public static string SMTP {
            get {
                    return ResourceManager.GetGlobalResourceString("@SMTP");
            }
        }
        
        public static string SMTPFailure {
            get {
                    return ResourceManager.GetGlobalResourceString("@SMTPFailure");
            }
        }
        
        public static string SMTPSecurity {
            get {
                    return ResourceManager.GetGlobalResourceString("@SMTPSecurity");
            }
        }
        
        public static string SmtpServer {
            get {
                    return ResourceManager.GetGlobalResourceString("@SmtpServer");
            }
        }
        
        public static string SMTPServerPort {
            get {
                    return ResourceManager.GetGlobalResourceString("@SMTPServerPort");
            }
        }
        
        public static string SMTPSettings {
            get {
                    return ResourceManager.GetGlobalResourceString("@SMTPSettings");
            }
        }
        
        public static string SMTPSuccess {
            get {
                    return ResourceManager.GetGlobalResourceString("@SMTPSuccess");
            }
        }
        
        public static string SMTPUsername {
            get {
                    return ResourceManager.GetGlobalResourceString("@SMTPUsername");
            }
        }
        
        public static string Snooze {
            get {
                    return ResourceManager.GetGlobalResourceString("@Snooze");
            }
        }
        
        public static string Snoozed {
            get {
                    return ResourceManager.GetGlobalResourceString("@Snoozed");
            }
        }
        
        public static string SnoozedUntil {
            get {
                    return ResourceManager.GetGlobalResourceString("@SnoozedUntil");
            }
        }
        
        public static string Sort {
            get {
                    return ResourceManager.GetGlobalResourceString("@Sort");
            }
        }
        
        public static string SortBy {
            get {
                    return ResourceManager.GetGlobalResourceString("@SortBy");
            }
        }
        
        public static string Spider {
            get {
                    return ResourceManager.GetGlobalResourceString("@Spider");
            }
        }
        
        public static string SpiderError {
            get {
                    return ResourceManager.GetGlobalResourceString("@SpiderError");
            }
        }
        
        public static string SpiderFilter {
            get {
                    return ResourceManager.GetGlobalResourceString("@SpiderFilter");
            }
        }
        
        public static string SpiderGridTooManyRows {
            get {
                    return ResourceManager.GetGlobalResourceString("@SpiderGridTooManyRows");
            }
        }
        
        public static string Spiders {
            get {
                    return ResourceManager.GetGlobalResourceString("@Spiders");
            }
        }
        
        public static string SpidersAndBots {
            get {
                    return ResourceManager.GetGlobalResourceString("@SpidersAndBots");
            }
        }
        
        public static string SSSvc {
            get {
                    return ResourceManager.GetGlobalResourceString("@SSSvc");
            }
        }
        
        public static string StandardFtp {
            get {
                    return ResourceManager.GetGlobalResourceString("@StandardFtp");
            }
        }
        
        public static string StandardReport {
            get {
                    return ResourceManager.GetGlobalResourceString("@StandardReport");
            }
        }
        
        public static string StandardReport_Marketing {
            get {
                    return ResourceManager.GetGlobalResourceString("@StandardReport_Marketing");
            }
        }
        
        public static string StandardReport_SiteActivity {
            get {
                    return ResourceManager.GetGlobalResourceString("@StandardReport_SiteActivity");
            }
        }
        
        public static string StandardReport_SiteUsage {
            get {
                    return ResourceManager.GetGlobalResourceString("@StandardReport_SiteUsage");
            }
        }
        
        public static string StandardReport_SiteUser {
            get {
                    return ResourceManager.GetGlobalResourceString("@StandardReport_SiteUser");
            }
        }
        
        public static string StandardReport_WebMaster {
            get {
                    return ResourceManager.GetGlobalResourceString("@StandardReport_WebMaster");
            }
        }
        
        public static string Start {
            get {
                    return ResourceManager.GetGlobalResourceString("@Start");
            }
        }
        
        public static string StartCheck {
            get {
                    return ResourceManager.GetGlobalResourceString("@StartCheck");
            }
        }
        
        public static string StartDate {
            get {
                    return ResourceManager.GetGlobalResourceString("@StartDate");
            }
        }
        
        public static string Started {
            get {
                    return ResourceManager.GetGlobalResourceString("@Started");
            }
        }
        
        public static string StartUrl {
            get {
                    return ResourceManager.GetGlobalResourceString("@StartUrl");
            }
        }
        
        public static string Status {
            get {
                    return ResourceManager.GetGlobalResourceString("@Status");
            }
        }
        
        public static string Stop {
            get {
                    return ResourceManager.GetGlobalResourceString("@Stop");
            }
        }
        
        public static string StopExport {
            get {
                    return ResourceManager.GetGlobalResourceString("@StopExport");
            }
        }
        
        public static string StopScan {
            get {
                    return ResourceManager.GetGlobalResourceString("@StopScan");
            }
        }
        
        public static string StringMatch_Contains {
            get {
                    return ResourceManager.GetGlobalResourceString("@StringMatch_Contains");
            }
        }
        
        public static string StringMatch_EndsWith {
            get {
                    return ResourceManager.GetGlobalResourceString("@StringMatch_EndsWith");
            }
        }
        
        public static string StringMatch_Exact {
            get {
                    return ResourceManager.GetGlobalResourceString("@StringMatch_Exact");
            }
        }
        
        public static string StringMatch_StartsWith {
            get {
                    return ResourceManager.GetGlobalResourceString("@StringMatch_StartsWith");
            }
        }
        
        public static string StripUrl {
            get {
                    return ResourceManager.GetGlobalResourceString("@StripUrl");
            }
        }
        
        public static string Subject {
            get {
                    return ResourceManager.GetGlobalResourceString("@Subject");
            }
        }
        
        public static string SubReportSuffix {
            get {
                    return ResourceManager.GetGlobalResourceString("@SubReportSuffix");
            }
        }
        
        public static string SuggestedCompetitor {
            get {
                    return ResourceManager.GetGlobalResourceString("@SuggestedCompetitor");
            }
        }
        
        public static string SuggestedKeyword {
            get {
                    return ResourceManager.GetGlobalResourceString("@SuggestedKeyword");
            }
        }
        
        public static string SuggestionMethod {
            get {
                    return ResourceManager.GetGlobalResourceString("@SuggestionMethod");
            }
        }
        
        public static string Sunday {
            get {
                    return ResourceManager.GetGlobalResourceString("@Sunday");
            }
        }
        
        public static string System {
            get {
                    return ResourceManager.GetGlobalResourceString("@System");
            }
        }
        
        public static string SystemAdministrator {
            get {
                    return ResourceManager.GetGlobalResourceString("@SystemAdministrator");
            }
        }
        
        public static string SystemEventAttachments {
            get {
                    return ResourceManager.GetGlobalResourceString("@SystemEventAttachments");
            }
        }
        
        public static string Table {
            get {
                    return ResourceManager.GetGlobalResourceString("@Table");
            }
        }
        
        public static string TestConnection {
            get {
                    return ResourceManager.GetGlobalResourceString("@TestConnection");
            }
        }
        
        public static string Thursday {
            get {
                    return ResourceManager.GetGlobalResourceString("@Thursday");
            }
        }
        
        public static string TimedOut {
            get {
                    return ResourceManager.GetGlobalResourceString("@TimedOut");
            }
        }
        
        public static string TimeZone {
            get {
                    return ResourceManager.GetGlobalResourceString("@TimeZone");
            }
        }
        
        public static string Title_FilterSets {
            get {
                    return ResourceManager.GetGlobalResourceString("@Title_FilterSets");
            }
        }
        
        public static string To {
            get {
                    return ResourceManager.GetGlobalResourceString("@To");
            }
        }
        
        public static string ToAddresses {
            get {
                    return ResourceManager.GetGlobalResourceString("@ToAddresses");
            }
        }
        
        public static string TopKeywords {
            get {
                    return ResourceManager.GetGlobalResourceString("@TopKeywords");
            }
        }
        
        public static string Total {
            get {
                    return ResourceManager.GetGlobalResourceString("@Total");
            }
        }
        
        public static string Traffic {
            get {
                    return ResourceManager.GetGlobalResourceString("@Traffic");
            }
        }
        
        public static string TrialAvailable {
            get {
                    return ResourceManager.GetGlobalResourceString("@TrialAvailable");
            }
        }
        
        public static string Tuesday {
            get {
                    return ResourceManager.GetGlobalResourceString("@Tuesday");
            }
        }
        
        public static string TuningQueued {
            get {
                    return ResourceManager.GetGlobalResourceString("@TuningQueued");
            }
        }
        
        public static string Type {
            get {
                    return ResourceManager.GetGlobalResourceString("@Type");
            }
        }
        
        public static string Unc {
            get {
                    return ResourceManager.GetGlobalResourceString("@Unc");
            }
        }
        
        public static string UncDomain {
            get {
                    return ResourceManager.GetGlobalResourceString("@UncDomain");
            }
        }
        
        public static string UncPassword {
            get {
                    return ResourceManager.GetGlobalResourceString("@UncPassword");
            }
        }
        
        public static string UNCPath {
            get {
                    return ResourceManager.GetGlobalResourceString("@UNCPath");
            }
        }
        
        public static string UncUseDefaultSettings {
            get {
                    return ResourceManager.GetGlobalResourceString("@UncUseDefaultSettings");
            }
        }
        
        public static string UncUsername {
            get {
                    return ResourceManager.GetGlobalResourceString("@UncUsername");
            }
        }
        
        public static string UncUseSystemLevelCredentials {
            get {
                    return ResourceManager.GetGlobalResourceString("@UncUseSystemLevelCredentials");
            }
        }
        
        public static string Unknown {
            get {
                    return ResourceManager.GetGlobalResourceString("@Unknown");
            }
        }
        
        public static string UnknownBrowserPlatform {
            get {
                    return ResourceManager.GetGlobalResourceString("@UnknownBrowserPlatform");
            }
        }
        
        public static string UnknownMasked {
            get {
                    return ResourceManager.GetGlobalResourceString("@UnknownMasked");
            }
        }
        
        public static string Unlimited {
            get {
                    return ResourceManager.GetGlobalResourceString("@Unlimited");
            }
        }
        
        public static string UpdateAvailableReminder_Body {
            get {
                    return ResourceManager.GetGlobalResourceString("@UpdateAvailableReminder_Body");
            }
        }
        
        public static string UpdateAvailableReminder_Subject {
            get {
                    return ResourceManager.GetGlobalResourceString("@UpdateAvailableReminder_Subject");
            }
        }
        
        public static string UpgradeNow {
            get {
                    return ResourceManager.GetGlobalResourceString("@UpgradeNow");
            }
        }
        
        public static string URL {
            get {
                    return ResourceManager.GetGlobalResourceString("@URL");
            }
        }
        
        public static string UseDefault {
            get {
                    return ResourceManager.GetGlobalResourceString("@UseDefault");
            }
        }
        
        public static string User {
            get {
                    return ResourceManager.GetGlobalResourceString("@User");
            }
        }
        
        public static string UserAgents {
            get {
                    return ResourceManager.GetGlobalResourceString("@UserAgents");
            }
        }
        
        public static string UserName {
            get {
                    return ResourceManager.GetGlobalResourceString("@UserName");
            }
        }
        
        public static string Users {
            get {
                    return ResourceManager.GetGlobalResourceString("@Users");
            }
        }
        
        public static string UseSiteDefault {
            get {
                    return ResourceManager.GetGlobalResourceString("@UseSiteDefault");
            }
        }
        
        public static string UseSSL {
            get {
                    return ResourceManager.GetGlobalResourceString("@UseSSL");
            }
        }
        
        public static string UseSystemDefault {
            get {
                    return ResourceManager.GetGlobalResourceString("@UseSystemDefault");
            }
        }
        
        public static string UseTLS {
            get {
                    return ResourceManager.GetGlobalResourceString("@UseTLS");
            }
        }
        
        public static string UsingLowercase {
            get {
                    return ResourceManager.GetGlobalResourceString("@UsingLowercase");
            }
        }
        
        public static string ValidationError {
            get {
                    return ResourceManager.GetGlobalResourceString("@ValidationError");
            }
        }
        
        public static string Value {
            get {
                    return ResourceManager.GetGlobalResourceString("@Value");
            }
        }
        
        public static string Value1 {
            get {
                    return ResourceManager.GetGlobalResourceString("@Value1");
            }
        }
        
        public static string Value2 {
            get {
                    return ResourceManager.GetGlobalResourceString("@Value2");
            }
        }
        
        public static string Version {
            get {
                    return ResourceManager.GetGlobalResourceString("@Version");
            }
        }
        
        public static string VersionInfo {
            get {
                    return ResourceManager.GetGlobalResourceString("@VersionInfo");
            }
        }
        
        public static string View {
            get {
                    return ResourceManager.GetGlobalResourceString("@View");
            }
        }
        
        public static string ViewLogs {
            get {
                    return ResourceManager.GetGlobalResourceString("@ViewLogs");
            }
        }
        
        public static string ViewReport {
            get {
                    return ResourceManager.GetGlobalResourceString("@ViewReport");
            }
        }
        
        public static string ViewStats {
            get {
                    return ResourceManager.GetGlobalResourceString("@ViewStats");
            }
        }
        
        public static string Visibility {
            get {
                    return ResourceManager.GetGlobalResourceString("@Visibility");
            }
        }
        
        public static string VisibleFields {
            get {
                    return ResourceManager.GetGlobalResourceString("@VisibleFields");
            }
        }
        
        public static string Visitors {
            get {
                    return ResourceManager.GetGlobalResourceString("@Visitors");
            }
        }
        
        public static string Visits {
            get {
                    return ResourceManager.GetGlobalResourceString("@Visits");
            }
        }
        
        public static string Visualizations {
            get {
                    return ResourceManager.GetGlobalResourceString("@Visualizations");
            }
        }
        
        public static string WaitingForData {
            get {
                    return ResourceManager.GetGlobalResourceString("@WaitingForData");
            }
        }
        
        public static string Warning {
            get {
                    return ResourceManager.GetGlobalResourceString("@Warning");
            }
        }
        
        public static string WarningCustomCss {
            get {
                    return ResourceManager.GetGlobalResourceString("@WarningCustomCss");
            }
        }
        
        public static string WatchNow {
            get {
                    return ResourceManager.GetGlobalResourceString("@WatchNow");
            }
        }
        
        public static string WebInterface {
            get {
                    return ResourceManager.GetGlobalResourceString("@WebInterface");
            }
        }
        
        public static string WebInterfaceLogs {
            get {
                    return ResourceManager.GetGlobalResourceString("@WebInterfaceLogs");
            }
        }
        
        public static string WebServiceDocumentation {
            get {
                    return ResourceManager.GetGlobalResourceString("@WebServiceDocumentation");
            }
        }
        
        public static string WebSettings {
            get {
                    return ResourceManager.GetGlobalResourceString("@WebSettings");
            }
        }
        
        public static string Wednesday {
            get {
                    return ResourceManager.GetGlobalResourceString("@Wednesday");
            }
        }
        
        public static string Week {
            get {
                    return ResourceManager.GetGlobalResourceString("@Week");
            }
        }
        
        public static string Weekly {
            get {
                    return ResourceManager.GetGlobalResourceString("@Weekly");
            }
        }
        
        public static string WelcomeToRalveLia {
            get {
                    return ResourceManager.GetGlobalResourceString("@WelcomeToRalveLia");
            }
        }
        
        public static string Workspace {
            get {
                    return ResourceManager.GetGlobalResourceString("@Workspace");
            }
        }
        
        public static string XSites {
            get {
                    return ResourceManager.GetGlobalResourceString("@XSites");
            }
        }
        
        public static string Yes {
            get {
                    return ResourceManager.GetGlobalResourceString("@Yes");
            }
        }
    }
}
