/*
 * Provides localized interface text as static, read-only string properties, grouped into nested
 * static classes by page or area. Each getter passes a fixed key to
 * ResourceManager.GetGlobalResourceString and returns the result. Nothing is cached or stored
 * here, so every read does a fresh lookup. Most keys follow the nesting path: the outer class
 * names joined by dots, then an underscore and the property name. For example,
 * Admin.Defaults.frmSiteDefaults.OriginalLogs reads "Admin.Defaults.frmSiteDefaults_OriginalLogs".
 * Each key is a literal inside its getter, so renaming a class or property leaves the key
 * unchanged, while editing the literal changes which entry is read.
 */
using System.Web;
using System.Web.UI;
using EvbeDex.Common;

namespace SSWeb.HelperClasses
{
    /// <summary>
    /// Root container with no fields, constructors or state of its own; it only scopes the nested
    /// classes. Callers reach text through a path such as Strings.Login.RememberMe, which reads the
    /// key "Login_RememberMe". Because every level is a static class, nothing here can be
    /// instantiated or given per-request data, and two reads of the same property simply call the
    /// lookup twice.
    /// </summary>
    public static class Strings
    {
        #region ButtonBar Resources

        /// <summary>
        /// Button captions whose keys use the prefix "ButtonBar_", so BuyNow reads
        /// "ButtonBar_BuyNow" and Trial reads "ButtonBar_Trial". A caption added here should keep
        /// the same prefix and copy its own name after the underscore, so the property and its key
        /// stay in step. The rest of the file depends on that pairing for readability, since
        /// nothing checks it.
        /// </summary>
        public static class ButtonBar
        {
            public static string ActivateNow
            {
                // The property body is a single lookup with no fallback or null check in this
                // file, so whatever GetGlobalResourceString returns for this key, including any
                // result for a missing entry, reaches the caller unchanged.
                get { return ResourceManager.GetGlobalResourceString("ButtonBar_ActivateNow"); }
            }
            public static string BuyNow
            {
                get { return ResourceManager.GetGlobalResourceString("ButtonBar_BuyNow"); }
            }
            public static string NewFolder
            {
                get { return ResourceManager.GetGlobalResourceString("ButtonBar_NewFolder"); }
            }
            public static string PWShow
            {
                get { return ResourceManager.GetGlobalResourceString("ButtonBar_PWShow"); }
            }
            public static string ReActivateKey
            {
                get { return ResourceManager.GetGlobalResourceString("ButtonBar_ReActivateKey"); }
            }
            public static string Trial
            {
                get { return ResourceManager.GetGlobalResourceString("ButtonBar_Trial"); }
            }
        }

        #endregion ButtonBar Resources

        #region frmError Resources

        /// <summary>
        /// Error page text keyed with the prefix "frmError_". This class sits directly under
        /// Strings rather than under Admin or Client, so its keys carry no area segment: Error
        /// reads "frmError_Error", not a dotted path.
        /// </summary>
        public static class frmError
        {
            /// <summary>
            /// A C# identifier cannot start with a digit, so the property name gets a leading
            /// underscore. The key keeps the plain digits, "frmError_404", which shows that the key
            /// literal, not the member name, decides what is read.
            /// </summary>
            public static string _404
            {
                get { return ResourceManager.GetGlobalResourceString("frmError_404"); }
            }
            public static string Error
            {
                get { return ResourceManager.GetGlobalResourceString("frmError_Error"); }
            }
            public static string Page
            {
                get { return ResourceManager.GetGlobalResourceString("frmError_Page"); }
            }
            public static string UnknownException
            {
                get { return ResourceManager.GetGlobalResourceString("frmError_UnknownException"); }
            }
        }

        #endregion frmError Resources

        #region frmForgotPassword Resources

        /// <summary>
        /// Forgot-password page text keyed with the prefix "frmForgotPassword_". Done, DoneTitle
        /// and LeftTextReset also exist in frmForgotPassword2. There the keys carry the extra "2",
        /// as in "frmForgotPassword2_Done", so the two classes read separate entries, and a change
        /// to one page's text does not reach the other.
        /// </summary>
        public static class frmForgotPassword
        {
            public static string BadSiteID
            {
                get { return ResourceManager.GetGlobalResourceString("frmForgotPassword_BadSiteID"); }
            }
            public static string CannotUseAdminSiteID
            {
                get { return ResourceManager.GetGlobalResourceString("frmForgotPassword_CannotUseAdminSiteID"); }
            }
            public static string Done
            {
                get { return ResourceManager.GetGlobalResourceString("frmForgotPassword_Done"); }
            }
            public static string DoneTitle
            {
                get { return ResourceManager.GetGlobalResourceString("frmForgotPassword_DoneTitle"); }
            }
            /// <summary>
            /// The key literal repeats the property name character for character, so both spell
            /// EnterVerfication. Changing only the property name would break its callers, and
            /// changing only the literal would make it read a different entry.
            /// </summary>
            public static string EnterVerfication
            {
                get { return ResourceManager.GetGlobalResourceString("frmForgotPassword_EnterVerfication"); }
            }
            /// <summary>
            /// Like every getter here, this only returns stored text. Any counting or decision that
            /// leads a page to show this message lives outside this class.
            /// </summary>
            public static string ErrorBruteForceDetection
            {
                get { return ResourceManager.GetGlobalResourceString("frmForgotPassword_ErrorBruteForceDetection"); }
            }
            public static string LeftTextReset
            {
                get { return ResourceManager.GetGlobalResourceString("frmForgotPassword_LeftTextReset"); }
            }
        }

        #endregion frmForgotPassword Resources

        #region frmForgotPassword2Resources

        /// <summary>
        /// Second forgot-password page, with the prefix "frmForgotPassword2_". It has the same
        /// three member names as the matching members of frmForgotPassword but separate keys, so
        /// for example DoneTitle here reads "frmForgotPassword2_DoneTitle". Callers must pick the
        /// class that matches their page to get that page's wording.
        /// </summary>
        public static class frmForgotPassword2
        {
            public static string Done
            {
                get { return ResourceManager.GetGlobalResourceString("frmForgotPassword2_Done"); }
            }
            public static string DoneTitle
            {
                get { return ResourceManager.GetGlobalResourceString("frmForgotPassword2_DoneTitle"); }
            }
            public static string LeftTextReset
            {
                get { return ResourceManager.GetGlobalResourceString("frmForgotPassword2_LeftTextReset"); }
            }
        }

        #endregion frmForgotPassword2 Resources

        #region Login Resources

        /// <summary>
        /// Login page text with the prefix "Login_", so LoginFailed reads "Login_LoginFailed".
        /// ErrorInvalidSiteID here and frmForgotPassword.BadSiteID are separate keys, so the login
        /// and password-reset pages can word a bad site ID differently.
        /// </summary>
        public static class Login
        {
            public static string ErrorInvalidSiteID
            {
                get { return ResourceManager.GetGlobalResourceString("Login_ErrorInvalidSiteID"); }
            }
            public static string ErrorNotLicensed
            {
                get { return ResourceManager.GetGlobalResourceString("Login_ErrorNotLicensed"); }
            }
            public static string ForgotPassword
            {
                get { return ResourceManager.GetGlobalResourceString("Login_ForgotPassword"); }
            }
            public static string InvalidAccount
            {
                get { return ResourceManager.GetGlobalResourceString("Login_InvalidAccount"); }
            }
            /// <summary>
            /// The getter returns only the stored label for this key. Any actual browser-language
            /// detection has to happen in the caller, since this property takes no input and reads
            /// nothing from the request.
            /// </summary>
            public static string LanguageOfBrowser
            {
                get { return ResourceManager.GetGlobalResourceString("Login_LanguageOfBrowser"); }
            }
            public static string LoginFailed
            {
                get { return ResourceManager.GetGlobalResourceString("Login_LoginFailed"); }
            }
            public static string PleaseLogin
            {
                get { return ResourceManager.GetGlobalResourceString("Login_PleaseLogin"); }
            }
            public static string RememberMe
            {
                get { return ResourceManager.GetGlobalResourceString("Login_RememberMe"); }
            }
        }

        #endregion Login Resources

        #region Menu Resources

        /// <summary>
        /// Menu labels, with a capitalised class name whose keys match it: ByType reads
        /// "MENU_ByType". Several labels overlap other classes but keep their own keys.
        /// MENU.SiteSettings reads "MENU_SiteSettings" while Admin.frmSite.SiteSettings reads
        /// "Admin.frmSite_SiteSettings", so renaming a menu entry leaves the page heading alone.
        /// </summary>
        public static class MENU
        {
            public static string AddSeoCollection
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_AddSeoCollection"); }
            }
            public static string AddServer
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_AddServer"); }
            }
            public static string AddSite
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_AddSite"); }
            }
            public static string ByCategory
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_ByCategory"); }
            }
            public static string ByEventGroup
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_ByEventGroup"); }
            }
            public static string BySeverity
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_BySeverity"); }
            }
            public static string ByType
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_ByType"); }
            }
            public static string CancelReprocessLogs
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_CancelReprocessLogs"); }
            }
            public static string DailyVisitors
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_DailyVisitors"); }
            }
            /// <summary>
            /// This is a property named Defaults inside MENU, unrelated to the nested class
            /// Admin.Defaults. It reads the single key "MENU_Defaults", while that class groups
            /// page strings under the "Admin.Defaults." prefix.
            /// </summary>
            public static string Defaults
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_Defaults"); }
            }
            public static string Diagnostics
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_Diagnostics"); }
            }
            /// <summary>
            /// Underscores inside a property name are copied into the key as they stand. The key is
            /// the class prefix plus this whole name, "MENU_Directories_Spider", and Pages_Spider
            /// below works the same way with "MENU_Pages_Spider".
            /// </summary>
            public static string Directories_Spider
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_Directories_Spider"); }
            }
            public static string EntryFiles
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_EntryFiles"); }
            }
            public static string ExportLogs
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_ExportLogs"); }
            }
            public static string GeneralSettings
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_GeneralSettings"); }
            }
            public static string HelpForThisPage
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_HelpForThisPage"); }
            }
            public static string HelpSearch
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_HelpSearch"); }
            }
            public static string HelpTopics
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_HelpTopics"); }
            }
            public static string ImportSettings
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_ImportSettings"); }
            }
            public static string InSiteReferrers
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_InSiteReferrers"); }
            }
            public static string LogsImported
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_LogsImported"); }
            }
            public static string Manage
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_Manage"); }
            }
            public static string ManageCustomReports
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_ManageCustomReports"); }
            }
            public static string MoveSite
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_MoveSite"); }
            }
            public static string MySettings
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_MySettings"); }
            }
            public static string NewSite
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_NewSite"); }
            }
            public static string Pages_Spider
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_Pages_Spider"); }
            }
            public static string RecentVisitorDetails
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_RecentVisitorDetails"); }
            }
            public static string RecentVisitorStats
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_RecentVisitorStats"); }
            }
            public static string ReferringLinks
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_ReferringLinks"); }
            }
            public static string ReferringURLs
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_ReferringURLs"); }
            }
            /// <summary>
            /// ReimportSeo, ReimportServer and ReimportSite are three separate menu keys.
            /// Admin.frmReImport has its own NoteReimportServer and NoteReimportSite keys, so menu
            /// labels and page notes change independently.
            /// </summary>
            public static string ReimportSeo
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_ReimportSeo"); }
            }
            public static string ReimportServer
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_ReimportServer"); }
            }
            public static string ReimportSite
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_ReimportSite"); }
            }
            public static string ReprocessSite
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_ReprocessSite"); }
            }
            public static string SelfDiagnostic
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_SelfDiagnostic"); }
            }
            public static string SeoCollections
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_SeoCollections"); }
            }
            public static string SeoCompetitorEvaluation
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_SeoCompetitorEvaluation"); }
            }
            public static string SeoOverview
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_SeoOverview"); }
            }
            public static string SeoSettings
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_SeoSettings"); }
            }
            public static string ServerDefaults
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_ServerDefaults"); }
            }
            public static string ServerPropagation
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_ServerPropagation"); }
            }
            public static string ServerStatus
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_ServerStatus"); }
            }
            public static string SiteDiagnostics
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_SiteDiagnostics"); }
            }
            public static string SiteSettings
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_SiteSettings"); }
            }
            public static string UserAdmin
            {
                get { return ResourceManager.GetGlobalResourceString("MENU_UserAdmin"); }
            }
        }

        #endregion Menu Resources

        /// <summary>
        /// Groups administration page classes and has no members of its own. Most keys beneath it
        /// begin with "Admin." followed by the nested class path. For example,
        /// frmDeleteServer.DeleteServer reads "Admin.frmDeleteServer_DeleteServer", and deeper
        /// classes such as Defaults and Popups add one more dotted segment before the underscore.
        /// </summary>
        public static class Admin
        {
            /// <summary>
            /// One member with the prefix "Admin.frmDeleteServer_". It sits apart from
            /// frmServers.Error_DeleteServerFailed, whose key is
            /// "Admin.frmServers_Error_DeleteServerFailed", so the delete action and its failure
            /// message come from two different pages' entries.
            /// </summary>
            public static class frmDeleteServer
            {
                public static string DeleteServer
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmDeleteServer_DeleteServer"); }
                }
            }

            /// <summary>
            /// Diagnostics page text with the prefix "Admin.frmDiagnostics_", so CheckXML reads
            /// "Admin.frmDiagnostics_CheckXML". Nothing here formats or substitutes values. Any
            /// server name, site or progress figure that a label such as SiteX, AllSitesForServerX
            /// or CompletedLine must show has to be added by the caller after it reads the text.
            /// </summary>
            public static class frmDiagnostics
            {
                public static string AllSites
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmDiagnostics_AllSites"); }
                }
                public static string AllSitesForServerX
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmDiagnostics_AllSitesForServerX"); }
                }
                public static string CheckSiteHistory
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmDiagnostics_CheckSiteHistory"); }
                }
                public static string CheckXML
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmDiagnostics_CheckXML"); }
                }
                public static string CheckZipFiles
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmDiagnostics_CheckZipFiles"); }
                }
                public static string CompletedLine
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmDiagnostics_CompletedLine"); }
                }
                public static string ItemsToCheck
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmDiagnostics_ItemsToCheck"); }
                }
                public static string NotStarted
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmDiagnostics_NotStarted"); }
                }
                public static string SiteX
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmDiagnostics_SiteX"); }
                }
            }
            /// <summary>
            /// Admin version of a class that also exists under Client.
            /// Admin.frmEmailReport.ChartOptionBox reads "Admin.frmEmailReport_ChartOptionBox" and
            /// Client.frmEmailReport.ChartOptionBox reads "Client.frmEmailReport_ChartOptionBox". A
            /// page must use the class for its own area to get that area's wording.
            /// </summary>
            public static class frmEmailReport
            {
                public static string ChartOptionBox
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmEmailReport_ChartOptionBox"); }
                }
            }
            /// <summary>
            /// Shares Recipient and ReportName with Client.frmEmailReports, but the keys differ by
            /// area prefix, as in "Admin.frmEmailReports_Recipient" against
            /// "Client.frmEmailReports_Recipient". The Client class also has SendNowSuccess, which
            /// this class lacks.
            /// </summary>
            public static class frmEmailReports
            {
                public static string Recipient
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmEmailReports_Recipient"); }
                }
                public static string ReportName
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmEmailReports_ReportName"); }
                }
            }
            /// <summary>
            /// General settings labels with the prefix "Admin.frmGeneralSettings_".
            /// EnableUsersToOverrideSkin is only a label here. It does not read or change any
            /// setting, since the getter has no input and only returns text.
            /// </summary>
            public static class frmGeneralSettings
            {
                public static string AdminErrorEmails
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmGeneralSettings_AdminErrorEmails"); }
                }
                public static string EnableUsersToOverrideSkin
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmGeneralSettings_EnableUsersToOverrideSkin"); }
                }
            }
            /// <summary>
            /// A single message with the prefix "Admin.frmIISImport_". It is distinct from
            /// Admin.Popups.frmImpersonateUser.SiteLimitExceeded, whose key is
            /// "Admin.Popups.frmImpersonateUser_SiteLimitExceeded", so the two limit messages are
            /// worded separately.
            /// </summary>
            public static class frmIISImport
            {
                public static string SiteLimitReached
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmIISImport_SiteLimitReached"); }
                }
            }
            /// <summary>
            /// License manager results with the prefix "Admin.frmLicenseManager_". The two members
            /// are separate entries, and the caller chooses which to show based on the outcome it
            /// observed. Nothing here reports success or failure.
            /// </summary>
            public static class frmLicenseManager
            {
                public static string LicenseRefreshed
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmLicenseManager_LicenseRefreshed"); }
                }
                public static string UnableToRefresh
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmLicenseManager_UnableToRefresh"); }
                }
            }
            /// <summary>
            /// Move-site page text with the prefix "Admin.frmMoveSite_".
            /// Error_CannotMoveSiteToOrFromLocalhost reads
            /// "Admin.frmMoveSite_Error_CannotMoveSiteToOrFromLocalhost", with the full member name
            /// after the underscore. The Error_ part of the name is kept in the key rather than
            /// acting as a separator.
            /// </summary>
            public static class frmMoveSite
            {
                public static string CurrentServer
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmMoveSite_CurrentServer"); }
                }
                public static string DestinationServer
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmMoveSite_DestinationServer"); }
                }
                public static string Error_CannotMoveSiteToOrFromLocalhost
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmMoveSite_Error_CannotMoveSiteToOrFromLocalhost"); }
                }
                public static string Error_TwoServersMustExistToMove
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmMoveSite_Error_TwoServersMustExistToMove"); }
                }
                public static string Move
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmMoveSite_Move"); }
                }
                public static string NewLogExportPath
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmMoveSite_NewLogExportPath"); }
                }
                public static string NewLogExportURL
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmMoveSite_NewLogExportURL"); }
                }
                public static string NewLogPath
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmMoveSite_NewLogPath"); }
                }
                public static string NewSmarterLogPath
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmMoveSite_NewSmarterLogPath"); }
                }
                public static string Warning
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmMoveSite_Warning"); }
                }
            }
            /// <summary>
            /// Reimport page text with the prefix "Admin.frmReImport_". Its ErrorLoading has the
            /// same name as frmReprocessServer.ErrorLoading and frmSite.ErrorLoading but reads its
            /// own key, "Admin.frmReImport_ErrorLoading", so each page's loading error can be
            /// worded on its own.
            /// </summary>
            public static class frmReImport
            {
                public static string ErrorLoading
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmReImport_ErrorLoading"); }
                }
                public static string NoteReimportServer
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmReImport_NoteReimportServer"); }
                }
                public static string NoteReimportSite
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmReImport_NoteReimportSite"); }
                }
            }
            /// <summary>
            /// Report settings labels with the prefix "Admin.frmReportSettings_", so DnsThreads
            /// reads "Admin.frmReportSettings_DnsThreads". The Max... members supply only the label
            /// text. The limits they describe are not read or enforced by anything in this class.
            /// </summary>
            public static class frmReportSettings
            {
                public static string DefaultsLoaded
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmReportSettings_DefaultsLoaded"); }
                }
                public static string DnsThreads
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmReportSettings_DnsThreads"); }
                }
                public static string MaxDaysForCustomReports
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmReportSettings_MaxDaysForCustomReports"); }
                }
                public static string MaxDaysForStandardReports
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmReportSettings_MaxDaysForStandardReports"); }
                }
                public static string MaxItemsPerCustomReport
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmReportSettings_MaxItemsPerCustomReport"); }
                }
                public static string MaxReturnedRowsOnDNSLookup
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmReportSettings_MaxReturnedRowsOnDNSLookup"); }
                }
            }
            /// <summary>
            /// Reprocess-server text with the prefix "Admin.frmReprocessServer_". Note here reads
            /// "Admin.frmReprocessServer_Note", separate from frmReprocessSite.Note, which reads
            /// "Admin.frmReprocessSite_Note", so server-wide and single-site reprocessing show
            /// their own notes.
            /// </summary>
            public static class frmReprocessServer
            {
                public static string ErrorLoading
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmReprocessServer_ErrorLoading"); }
                }
                public static string Note
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmReprocessServer_Note"); }
                }
            }
            /// <summary>
            /// Holds only the site-level reprocess note, keyed "Admin.frmReprocessSite_Note". It is
            /// looked up independently of the server version, so editing one resource entry does
            /// not change the other page.
            /// </summary>
            public static class frmReprocessSite
            {
                public static string Note
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmReprocessSite_Note"); }
                }
            }
            /// <summary>
            /// Server form errors with the prefix "Admin.frmServer_". The class is frmServer,
            /// singular, which is distinct from frmServers below, whose keys start
            /// "Admin.frmServers_". Picking the wrong class reads a different key.
            /// </summary>
            public static class frmServer
            {
                public static string Error_SeoIntervalAlreadyAssigned
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmServer_Error_SeoIntervalAlreadyAssigned"); }
                }
                public static string Error_ServerIDAlreadyAssigned
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmServer_Error_ServerIDAlreadyAssigned"); }
                }
                public static string Error_ServerIPAlreadyAssigned
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmServer_Error_ServerIPAlreadyAssigned"); }
                }
                public static string Error_ServerNameContainsSpace
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmServer_Error_ServerNameContainsSpace"); }
                }
            }
            /// <summary>
            /// Server list page, keyed "Admin.frmServers_". Its only member is the delete failure
            /// message, kept apart from the wording of the delete action in frmDeleteServer.
            /// </summary>
            public static class frmServers
            {
                public static string Error_DeleteServerFailed
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmServers_Error_DeleteServerFailed"); }
                }
            }
            /// <summary>
            /// Server status labels with the prefix "Admin.frmServerStatus_". Running, NotRunning
            /// and ServerPaused are separate keys. The caller maps whatever state it finds to one
            /// of them, since nothing here inspects a server.
            /// </summary>
            public static class frmServerStatus
            {
                public static string MRSNotAuthorized
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmServerStatus_MRSNotAuthorized"); }
                }
                public static string NotRunning
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmServerStatus_NotRunning"); }
                }
                public static string Running
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmServerStatus_Running"); }
                }
                public static string ServerPaused
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmServerStatus_ServerPaused"); }
                }
            }
            /// <summary>
            /// Site form text with the prefix "Admin.frmSite_", and the largest page class in
            /// Admin. Password and UserName here read "Admin.frmSite_Password" and
            /// "Admin.frmSite_UserName". frmWelcome.Password and frmWelcome.Username read
            /// "Admin.frmWelcome_Password" and "Admin.frmWelcome_Username", so the site form and
            /// the welcome wizard word these fields separately.
            /// </summary>
            public static class frmSite
            {
                public static string Anonymous
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_Anonymous"); }
                }
                /// <summary>
                /// Distinct from Admin.Defaults.frmSiteDefaults.DefaultDocuments, which reads
                /// "Admin.Defaults.frmSiteDefaults_DefaultDocuments". The per-site label and the
                /// defaults-page label come from two entries.
                /// </summary>
                public static string DefaultDocuments
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_DefaultDocuments"); }
                }
                public static string DeleteAfter
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_DeleteAfter"); }
                }
                public static string Disable
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_Disable"); }
                }
                public static string Email
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_Email"); }
                }
                /// <summary>
                /// Error, Error_SiteIDBlank and ErrorLoading are three separate keys. Member names
                /// with and without an underscore after Error are copied into the key as written,
                /// as in "Admin.frmSite_ErrorLoading" against "Admin.frmSite_Error_SiteIDBlank".
                /// </summary>
                public static string Error
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_Error"); }
                }
                public static string Error_SiteIDBlank
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_Error_SiteIDBlank"); }
                }
                public static string Error_SiteNotCreated
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_Error_SiteNotCreated"); }
                }
                public static string Error_SmarterLogLocationMissingBackslash
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_Error_SmarterLogLocationMissingBackslash"); }
                }
                public static string Error_SmarterLogPath
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_Error_SmarterLogPath"); }
                }
                public static string ErrorAddServerFirst
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_ErrorAddServerFirst"); }
                }
                public static string ErrorLoading
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_ErrorLoading"); }
                }
                public static string ExportDirectory
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_ExportDirectory"); }
                }
                public static string ExportUrl
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_ExportUrl"); }
                }
                public static string FreeVersionMaxSeoLimitReached
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_FreeVersionMaxSeoLimitReached"); }
                }
                public static string FtpPort
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_FtpPort"); }
                }
                public static string FtpServer
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_FtpServer"); }
                }
                public static string FtpUsername
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_FtpUsername"); }
                }
                public static string InvalidSiteID
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_InvalidSiteID"); }
                }
                public static string LogFilePaths
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_LogFilePaths"); }
                }
                public static string Months
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_Months"); }
                }
                public static string Password
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_Password"); }
                }
                public static string Resuming
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_Resuming"); }
                }
                public static string SiteSettings
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_SiteSettings"); }
                }
                public static string StripUrl
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_StripUrl"); }
                }
                public static string UserName
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmSite_UserName"); }
                }
            }
            /// <summary>
            /// Version information labels with the prefix "Admin.frmVersionInfo_". BuildDate
            /// supplies only the label; any date shown next to it comes from elsewhere, since this
            /// getter takes no input.
            /// </summary>
            public static class frmVersionInfo
            {
                public static string BuildDate
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmVersionInfo_BuildDate"); }
                }
                public static string MRS
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmVersionInfo_MRS"); }
                }
            }
            /// <summary>
            /// Log viewer messages with the prefix "Admin.frmViewLogs_". NoFileFound and NoResults
            /// are separate entries, so a page can tell a missing file apart from an empty result
            /// when it picks which text to show.
            /// </summary>
            public static class frmViewLogs
            {
                public static string NoFileFound
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmViewLogs_NoFileFound"); }
                }
                public static string NoResults
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmViewLogs_NoResults"); }
                }
            }
            /// <summary>
            /// Admin counterpart of Client.frmViewReports. It shares two member names with it, but
            /// the keys carry the "Admin." prefix, as in
            /// "Admin.frmViewReports_Error_DatePickerHasNoDate", so the two areas can word these
            /// date errors differently.
            /// </summary>
            public static class frmViewReports
            {
                public static string Error_DatePickerHasNoDate
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmViewReports_Error_DatePickerHasNoDate"); }
                }
                public static string Error_FailedRetrieveDatePickerDates
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmViewReports_Error_FailedRetrieveDatePickerDates"); }
                }
            }
            /// <summary>
            /// Welcome wizard text with the prefix "Admin.frmWelcome_". Step labels such as
            /// EmailStep, SiteDefaultsStep and SystemInfoStep are independent keys. Their order on
            /// screen is decided by the page that uses them, not by the order of members here.
            /// </summary>
            public static class frmWelcome
            {
                public static string CreateSystemAdministrator
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmWelcome_CreateSystemAdministrator"); }
                }
                public static string EmailStep
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmWelcome_EmailStep"); }
                }
                public static string FilePermissionFailure
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmWelcome_FilePermissionFailure"); }
                }
                public static string FilePermissionsCheck
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmWelcome_FilePermissionsCheck"); }
                }
                public static string FilePermissionsCheckInfo
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmWelcome_FilePermissionsCheckInfo"); }
                }
                public static string FullPath
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmWelcome_FullPath"); }
                }
                public static string LeftText_PageViewLicensing
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmWelcome_LeftText_PageViewLicensing"); }
                }
                public static string LicenseSetup
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmWelcome_LicenseSetup"); }
                }
                public static string Logs
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmWelcome_Logs"); }
                }
                public static string Password
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmWelcome_Password"); }
                }
                public static string SiteDefaultsStep
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmWelcome_SiteDefaultsStep"); }
                }
                public static string SmarterLogsPath
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmWelcome_SmarterLogsPath"); }
                }
                public static string SystemDefault
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmWelcome_SystemDefault"); }
                }
                public static string SystemInfoStep
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmWelcome_SystemInfoStep"); }
                }
                public static string Username
                {
                    get { return ResourceManager.GetGlobalResourceString("Admin.frmWelcome_Username"); }
                }
            }
            /// <summary>
            /// Adds a second nesting level under Admin and has no members of its own. Keys for its
            /// children take the form "Admin.GettingStarted.&lt;class&gt;_&lt;member&gt;".
            /// </summary>
            public static class GettingStarted
            {
                /// <summary>
                /// Keys here use the full three-part prefix
                /// "Admin.GettingStarted.frmGettingStarted_". For example, IntroductoryText reads
                /// "Admin.GettingStarted.frmGettingStarted_IntroductoryText".
                /// </summary>
                public static class frmGettingStarted
                {
                    /// <summary>
                    /// Name and key both carry RalveLia exactly as written. Changing either one
                    /// alone would break the pairing between this member and its entry.
                    /// </summary>
                    public static string GettingStartedWithRalveLia
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.GettingStarted.frmGettingStarted_GettingStartedWithRalveLia"); }
                    }
                    public static string IntroductoryText
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.GettingStarted.frmGettingStarted_IntroductoryText"); }
                    }
                }
            }
            /// <summary>
            /// Groups the defaults and propagation pages under the key segment "Admin.Defaults.".
            /// It is a class, so it does not clash with the MENU.Defaults property, which is a
            /// plain label keyed "MENU_Defaults".
            /// </summary>
            public static class Defaults
            {
                /// <summary>
                /// Server propagation text. SettingsSaved reads
                /// "Admin.Defaults.frmServerPropagation_SettingsSaved", separate from
                /// frmSitePropagation.SettingsSaved, so the server and site propagation pages
                /// confirm saves with their own text.
                /// </summary>
                public static class frmServerPropagation
                {
                    public static string SettingsSaved
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Defaults.frmServerPropagation_SettingsSaved"); }
                    }
                }
                /// <summary>
                /// Site defaults labels with the prefix "Admin.Defaults.frmSiteDefaults_".
                /// OriginalLogDeletion and SmarterLogsDeletion are distinct entries, so each
                /// deletion setting can carry its own label.
                /// </summary>
                public static class frmSiteDefaults
                {
                    public static string DefaultDocuments
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Defaults.frmSiteDefaults_DefaultDocuments"); }
                    }
                    public static string OriginalLogDeletion
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Defaults.frmSiteDefaults_OriginalLogDeletion"); }
                    }
                    public static string OriginalLogs
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Defaults.frmSiteDefaults_OriginalLogs"); }
                    }
                    public static string SmarterLogsDeletion
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Defaults.frmSiteDefaults_SmarterLogsDeletion"); }
                    }
                }
                /// <summary>
                /// Site propagation labels. SettingsSaved reads
                /// "Admin.Defaults.frmSitePropagation_SettingsSaved" and SeoEnabled reads
                /// "Admin.Defaults.frmSitePropagation_SeoEnabled". Each getter's own literal
                /// decides its key, so a member's key should be checked in its getter rather than
                /// assumed from the class path.
                /// </summary>
                public static class frmSitePropagation
                {
                    public static string DefaultDoc
                    {
                        get { return ResourceManager.GetGlobalResourceString("admin.Defaults.frmSitePropagation_DefaultDoc"); }
                    }
                    public static string SeoEnabled
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Defaults.frmSitePropagation_SeoEnabled"); }
                    }
                    public static string SeoSearchEngine
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Defaults.frmSitePropagation_SeoSearchEngine"); }
                    }
                    public static string SettingsSaved
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Defaults.frmSitePropagation_SettingsSaved"); }
                    }
                    public static string SmarterLog
                    {
                        get { return ResourceManager.GetGlobalResourceString("admin.Defaults.frmSitePropagation_SmarterLog"); }
                    }
                    /// <summary>
                    /// Returns only the message text. Applying any time zone change, or deciding
                    /// when to show this message, is left to the caller.
                    /// </summary>
                    public static string TimeZoneChangeMessage
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Defaults.frmSitePropagation_TimeZoneChangeMessage"); }
                    }
                }
            }
            /// <summary>
            /// Admin popup dialogs, keyed under "Admin.Popups.". The class name Popups also appears
            /// under Client and UserControls, but the area prefix keeps their keys apart.
            /// Admin.Popups.frmExportReport.FileType and Client.Popups.frmExportReport.FileType
            /// therefore read two different entries.
            /// </summary>
            public static class Popups
            {
                /// <summary>
                /// Activation results, keyed "Admin.Popups.frmActivate_". The Ent and Pro success
                /// messages are separate entries, so the caller must choose the one that matches
                /// the activated edition.
                /// </summary>
                public static class frmActivate
                {
                    public static string ActivatedSuccessfullyEnt
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Popups.frmActivate_ActivatedSuccessfullyEnt"); }
                    }
                    public static string ActivatedSuccessfullyPro
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Popups.frmActivate_ActivatedSuccessfullyPro"); }
                    }
                }
                /// <summary>
                /// Admin export dialog. FileType reads "Admin.Popups.frmExportReport_FileType",
                /// separate from the Client popup of the same name.
                /// </summary>
                public static class frmExportReport
                {
                    public static string FileType
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Popups.frmExportReport_FileType"); }
                    }
                }
                /// <summary>
                /// FTP browser text with the prefix "Admin.Popups.frmFTPFileBrowser_".
                /// ErrorUnableToConnect here is separate from
                /// frmPopupIISSiteList.UnableToConnectRemoteServer, so FTP and IIS connection
                /// failures come from different entries.
                /// </summary>
                public static class frmFTPFileBrowser
                {
                    public static string ErrorUnableToConnect
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Popups.frmFTPFileBrowser_ErrorUnableToConnect"); }
                    }
                    /// <summary>
                    /// The lowercase member name is copied into the key as
                    /// "Admin.Popups.frmFTPFileBrowser_root". Because the key is a literal,
                    /// capitalising only the property would leave the lookup unchanged and break
                    /// callers that use the name root.
                    /// </summary>
                    public static string root
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Popups.frmFTPFileBrowser_root"); }
                    }
                }
                /// <summary>
                /// Impersonation dialog messages with the prefix
                /// "Admin.Popups.frmImpersonateUser_". UserNotFound and SiteLimitExceeded are
                /// separate entries, and the caller chooses which to show.
                /// </summary>
                public static class frmImpersonateUser
                {
                    public static string SiteLimitExceeded
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Popups.frmImpersonateUser_SiteLimitExceeded"); }
                    }
                    public static string UserNotFound
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Popups.frmImpersonateUser_UserNotFound"); }
                    }
                }
                /// <summary>
                /// IIS site list popup errors with the prefix "Admin.Popups.frmPopupIISSiteList_".
                /// The three failure messages are independent entries for the caller to pick from.
                /// No connection or compatibility check happens here.
                /// </summary>
                public static class frmPopupIISSiteList
                {
                    public static string AccessDenied
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Popups.frmPopupIISSiteList_AccessDenied"); }
                    }
                    public static string NotIIS6Compatible
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Popups.frmPopupIISSiteList_NotIIS6Compatible"); }
                    }
                    public static string UnableToConnectRemoteServer
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Popups.frmPopupIISSiteList_UnableToConnectRemoteServer"); }
                    }
                }
                /// <summary>
                /// Single label keyed "Admin.Popups.frmSitesDeleteLogs_RemoveLogs". It only names
                /// the action; no logs are touched by reading it.
                /// </summary>
                public static class frmSitesDeleteLogs
                {
                    public static string RemoveLogs
                    {
                        get { return ResourceManager.GetGlobalResourceString("Admin.Popups.frmSitesDeleteLogs_RemoveLogs"); }
                    }
                }
            }
        }
        /// <summary>
        /// Alert pages, with keys under "Alerts.". frmAlert.ErrorNoName and
        /// frmAlertProfile.NoProfileName are separate keys, so an alert and an alert profile report
        /// a missing name with their own wording.
        /// </summary>
        public static class Alerts
        {
            /// <summary>
            /// Alert form errors with the prefix "Alerts.frmAlert_". ErrorSaving only supplies
            /// text; it does not report whether a save happened.
            /// </summary>
            public static class frmAlert
            {
                public static string ErrorNoName
                {
                    get { return ResourceManager.GetGlobalResourceString("Alerts.frmAlert_ErrorNoName"); }
                }
                public static string ErrorSaving
                {
                    get { return ResourceManager.GetGlobalResourceString("Alerts.frmAlert_ErrorSaving"); }
                }
            }
            public static class frmAlertProfile
            {
                public static string NoProfileName
                {
                    get { return ResourceManager.GetGlobalResourceString("Alerts.frmAlertProfile_NoProfileName"); }
                }
            }
        }
        /// <summary>
        /// Client-side pages, most keyed under "Client." followed by the page class. Several
        /// classes here share names with Admin classes, such as frmEmailReport, frmEmailReports,
        /// frmViewReports and Popups.frmExportReport. The area segment keeps their keys apart, so
        /// callers must reference the class for their own area.
        /// </summary>
        public static class Client
        {
            /// <summary>
            /// Custom report form labels with the prefix "Client.frmCustomReport_". LockDateRange
            /// and LockFilterSet provide only label text; whatever they lock is handled by the
            /// form.
            /// </summary>
            public static class frmCustomReport
            {
                public static string LockDateRange
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmCustomReport_LockDateRange"); }
                }
                public static string LockFilterSet
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmCustomReport_LockFilterSet"); }
                }
                public static string Name
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmCustomReport_Name"); }
                }
                public static string Success
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmCustomReport_Success"); }
                }
            }
            /// <summary>
            /// Keys copy the member names' case exactly: down reads
            /// "Client.frmCustomReportItems_down" and Move reads
            /// "Client.frmCustomReportItems_Move". Renaming a property to change its case does not
            /// change which entry it reads.
            /// </summary>
            public static class frmCustomReportItems
            {
                public static string down
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmCustomReportItems_down"); }
                }
                public static string Move
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmCustomReportItems_Move"); }
                }
                public static string up
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmCustomReportItems_up"); }
                }
            }
            /// <summary>
            /// Custom report list actions with the prefix "Client.frmCustomReports_". The class is
            /// frmCustomReports, plural, which is distinct from frmCustomReport and
            /// frmCustomReportItems, so each page keeps its own entries.
            /// </summary>
            public static class frmCustomReports
            {
                public static string DeleteAll
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmCustomReports_DeleteAll"); }
                }
                public static string EditReportItems
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmCustomReports_EditReportItems"); }
                }
            }
            /// <summary>
            /// Client email report form. ChartOptionBox reads
            /// "Client.frmEmailReport_ChartOptionBox", separate from both the Admin version and
            /// Client.Popups.frmEmailReport.
            /// </summary>
            public static class frmEmailReport
            {
                public static string ChartOptionBox
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmEmailReport_ChartOptionBox"); }
                }
            }
            /// <summary>
            /// Client email report list. Recipient and ReportName read
            /// "Client.frmEmailReports_Recipient" and "Client.frmEmailReports_ReportName".
            /// SendNowSuccess takes its key from its own literal, as every getter here does.
            /// </summary>
            public static class frmEmailReports
            {
                public static string Recipient
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmEmailReports_Recipient"); }
                }
                public static string ReportName
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmEmailReports_ReportName"); }
                }
                public static string SendNowSuccess
                {
                    get { return ResourceManager.GetGlobalResourceString("client.frmEmailReports_SendNowSuccess"); }
                }
            }
            public static class frmEmailReportSettings
            {
                public static string ServerSmtpConfigured
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmEmailReportSettings_ServerSmtpConfigured"); }
                }
            }
            /// <summary>
            /// Export logs page text with the prefix "Client.frmExportLogs_". ProgressExporting and
            /// ProgressCompleted are fixed strings. Any progress figures or links shown with them,
            /// such as those next to DownloadLink, have to be supplied by the page.
            /// </summary>
            public static class frmExportLogs
            {
                public static string DownloadLink
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmExportLogs_DownloadLink"); }
                }
                public static string EndDate
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmExportLogs_EndDate"); }
                }
                public static string ErrorDatesInvalid
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmExportLogs_ErrorDatesInvalid"); }
                }
                public static string ErrorExportLocationNotSet
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmExportLogs_ErrorExportLocationNotSet"); }
                }
                public static string ErrorUnknown
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmExportLogs_ErrorUnknown"); }
                }
                public static string Note
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmExportLogs_Note"); }
                }
                public static string OutputType
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmExportLogs_OutputType"); }
                }
                public static string ProgressCompleted
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmExportLogs_ProgressCompleted"); }
                }
                public static string ProgressExporting
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmExportLogs_ProgressExporting"); }
                }
                public static string StartingExport
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmExportLogs_StartingExport"); }
                }
            }
            public static class frmFavoriteReport
            {
                public static string Error_ReportNotFound
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmFavoriteReport_Error_ReportNotFound"); }
                }
            }
            /// <summary>
            /// Filter set list labels with the prefix "Client.frmFilterSets_". Default here is a
            /// label and is distinct from Client.Popups.frmFilterSet.chkSetAsDefault, which reads
            /// its own entry.
            /// </summary>
            public static class frmFilterSets
            {
                public static string Default
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmFilterSets_Default"); }
                }
                public static string Filters
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmFilterSets_Filters"); }
                }
            }
            /// <summary>
            /// Import settings text with the prefix "Client.frmImportSettings_". The
            /// Error_...SlashPrefix and Error_HostHeaderNoSlashes members have the same names as
            /// members of Client.Popups.frmImportFilter, but they read separate keys. The page and
            /// the popup can word these validation messages differently, and the rules themselves
            /// live in whatever code shows them.
            /// </summary>
            public static class frmImportSettings
            {
                public static string Error_DirectoryNeedsSlashPrefix
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmImportSettings_Error_DirectoryNeedsSlashPrefix"); }
                }
                public static string Error_FileNeedsSlashPrefix
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmImportSettings_Error_FileNeedsSlashPrefix"); }
                }
                public static string Error_HostHeaderNoSlashes
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmImportSettings_Error_HostHeaderNoSlashes"); }
                }
                public static string Error_SaveFailed
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmImportSettings_Error_SaveFailed"); }
                }
                public static string ExcludeDirectory
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmImportSettings_ExcludeDirectory"); }
                }
                public static string ExcludeFile
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmImportSettings_ExcludeFile"); }
                }
                public static string ExcludeHostHeader
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmImportSettings_ExcludeHostHeader"); }
                }
                public static string ExcludeIPs
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmImportSettings_ExcludeIPs"); }
                }
                public static string ExcludeRequestUri
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmImportSettings_ExcludeRequestUri"); }
                }
                public static string IncludeDirectory
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmImportSettings_IncludeDirectory"); }
                }
                public static string IncludeFile
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmImportSettings_IncludeFile"); }
                }
                public static string IncludeHostHeader
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmImportSettings_IncludeHostHeader"); }
                }
                public static string QueryStringBoxInstructions
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmImportSettings_QueryStringBoxInstructions"); }
                }
                public static string QueryStringItemsToIgnore
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmImportSettings_QueryStringItemsToIgnore"); }
                }
                /// <summary>
                /// Only a status message. Starting or tracking any reprocessing is outside this
                /// class.
                /// </summary>
                public static string ReprocessingNow
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmImportSettings_ReprocessingNow"); }
                }
            }
            public static class frmLogsImported
            {
                public static string WaitForMoveToFinish
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmLogsImported_WaitForMoveToFinish"); }
                }
            }
            /// <summary>
            /// InfoNotAvailable appears in frmPageDetails, frmSeoOverview and frmViewOverviewReport
            /// under three separate keys, such as "Client.frmPageDetails_InfoNotAvailable". Each
            /// page's wording can change without affecting the others.
            /// </summary>
            public static class frmPageDetails
            {
                public static string InfoNotAvailable
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmPageDetails_InfoNotAvailable"); }
                }
            }
            public static class frmSeoCampaignsOverview
            {
                public static string SeoGenerationInProgress
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmSeoCampaignsOverview_SeoGenerationInProgress"); }
                }
            }
            /// <summary>
            /// Competitor evaluation messages with the prefix "Client.frmSeoCompetitorEvaluation_".
            /// frmSeoKeywordEvaluation below has the same layout with keyword wording, and its
            /// AddFailure_NoCollections reads its own key.
            /// </summary>
            public static class frmSeoCompetitorEvaluation
            {
                public static string AddFailure_NoCollections
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmSeoCompetitorEvaluation_AddFailure_NoCollections"); }
                }
                public static string CompetitorsAdded
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmSeoCompetitorEvaluation_CompetitorsAdded"); }
                }
                public static string ErrorTooManyCompetitorsToAdd
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmSeoCompetitorEvaluation_ErrorTooManyCompetitorsToAdd"); }
                }
            }
            public static class frmSeoKeywordEvaluation
            {
                public static string AddFailure_NoCollections
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmSeoKeywordEvaluation_AddFailure_NoCollections"); }
                }
                public static string ErrorTooManyKeywordsToAdd
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmSeoKeywordEvaluation_ErrorTooManyKeywordsToAdd"); }
                }
                public static string KeywordsAdded
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmSeoKeywordEvaluation_KeywordsAdded"); }
                }
            }
            public static class frmSeoOverview
            {
                public static string InfoNotAvailable
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmSeoOverview_InfoNotAvailable"); }
                }
                public static string WelcomeMessage
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmSeoOverview_WelcomeMessage"); }
                }
            }
            public static class frmViewOverviewReport
            {
                /// <summary>
                /// Written as an expression-bodied property, it behaves like the get-block getters
                /// around it, calling the lookup on every read with the key
                /// "Client.frmViewOverviewReport_InfoNotAvailable".
                /// </summary>
                public static string InfoNotAvailable => ResourceManager.GetGlobalResourceString("Client.frmViewOverviewReport_InfoNotAvailable");
            }
            public static class frmSeoSettings
            {
                public static string OverviewSearchEngine
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmSeoSettings_OverviewSearchEngine"); }
                }
            }
            /// <summary>
            /// Skin option labels with the prefix "Client.frmSkins_". UseServerDefault is only a
            /// label; whether a user may override the skin is a separate setting, whose label sits
            /// in Admin.frmGeneralSettings.
            /// </summary>
            public static class frmSkins
            {
                public static string Enable
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmSkins_Enable"); }
                }
                public static string UseServerDefault
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmSkins_UseServerDefault"); }
                }
            }
            /// <summary>
            /// User form labels and errors with the prefix "Client.frmUser_". The class is frmUser,
            /// singular, which is distinct from frmUsers below. Error_EmptyName here and
            /// Client.Popups.frmFilterSet.ERROR_EmptyName are separate keys with different letter
            /// case in their member names.
            /// </summary>
            public static class frmUser
            {
                public static string AutoGenerate
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUser_AutoGenerate"); }
                }
                public static string ChartType
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUser_ChartType"); }
                }
                public static string CurrentPassword
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUser_CurrentPassword"); }
                }
                public static string Day
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUser_Day"); }
                }
                public static string Error_EmptyName
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUser_Error_EmptyName"); }
                }
                public static string Error_EmptyPassword
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUser_Error_EmptyPassword"); }
                }
                public static string Error_UserAlreadyExists
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUser_Error_UserAlreadyExists"); }
                }
                public static string ResolveIps
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUser_ResolveIps"); }
                }
                public static string SeoReportCharts
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUser_SeoReportCharts"); }
                }
                public static string ShowPercentagesInReportColumns
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUser_ShowPercentagesInReportColumns"); }
                }
                public static string SiteAdmin
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUser_SiteAdmin"); }
                }
                public static string SiteReportCharts
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUser_SiteReportCharts"); }
                }
                public static string TrendReportsOnly
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUser_TrendReportsOnly"); }
                }
            }
            /// <summary>
            /// User list text with the prefix "Client.frmUsers_". Role and Role_PrimaryAdmin are
            /// separate entries, so a page can label the primary admin differently from other
            /// roles. ErrorCannotDeleteCurrent and ErrorCannotDeletePrimaryAdmin give separate
            /// messages for the two blocked deletions.
            /// </summary>
            public static class frmUsers
            {
                public static string DeleteConfirmation
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUsers_DeleteConfirmation"); }
                }
                public static string ErrorCannotDeleteCurrent
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUsers_ErrorCannotDeleteCurrent"); }
                }
                public static string ErrorCannotDeletePrimaryAdmin
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUsers_ErrorCannotDeletePrimaryAdmin"); }
                }
                public static string ErrorLoading
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUsers_ErrorLoading"); }
                }
                public static string Role
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUsers_Role"); }
                }
                public static string Role_PrimaryAdmin
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmUsers_Role_PrimaryAdmin"); }
                }
            }
            /// <summary>
            /// Client report viewer text with the prefix "Client.frmViewReports_".
            /// ErrorCustomDateRangeTooBig and ErrorStandardDateRangeTooBig are separate keys, while
            /// the limits they refer to are labelled in Admin.frmReportSettings. This class only
            /// supplies the messages and checks no range.
            /// </summary>
            public static class frmViewReports
            {
                public static string AddToFavorites
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmViewReports_AddToFavorites"); }
                }
                public static string CustomDateRange
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmViewReports_CustomDateRange"); }
                }
                public static string DateRangeText
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmViewReports_DateRangeText"); }
                }
                public static string Error_DatePickerHasNoDate
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmViewReports_Error_DatePickerHasNoDate"); }
                }
                public static string Error_FailedRetrieveDatePickerDates
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmViewReports_Error_FailedRetrieveDatePickerDates"); }
                }
                public static string ErrorCustomDateRangeTooBig
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmViewReports_ErrorCustomDateRangeTooBig"); }
                }
                public static string ErrorGeneratingReport
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmViewReports_ErrorGeneratingReport"); }
                }
                public static string ErrorStandardDateRangeTooBig
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmViewReports_ErrorStandardDateRangeTooBig"); }
                }
                public static string ExportReport
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmViewReports_ExportReport"); }
                }
                public static string MultipleDateRanges
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmViewReports_MultipleDateRanges"); }
                }
                public static string PrintReport
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmViewReports_PrintReport"); }
                }
                public static string Query
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmViewReports_Query"); }
                }
                public static string Tasks
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmViewReports_Tasks"); }
                }
            }
            /// <summary>
            /// Single label keyed "Client.frmWelcome_LeftTextAccountSettings". It is distinct from
            /// Admin.frmWelcome, whose keys all start "Admin.frmWelcome_".
            /// </summary>
            public static class frmWelcome
            {
                public static string LeftTextAccountSettings
                {
                    get { return ResourceManager.GetGlobalResourceString("Client.frmWelcome_LeftTextAccountSettings"); }
                }
            }
            /// <summary>
            /// Client popups, keyed under "Client.Popups.". The layout mirrors Admin.Popups: one
            /// nested class per dialog, with the dialog name as the last segment before the
            /// underscore.
            /// </summary>
            public static class Popups
            {
                /// <summary>
                /// Delete confirmation text with the prefix "Client.Popups.frmDeleteConfirm_". The
                /// custom-report and favorite-report variants are separate keys, so the dialog
                /// picks the confirmation and the not-found error that match what is being deleted.
                /// </summary>
                public static class frmDeleteConfirm
                {
                    public static string CustomDeleteConfirmation
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmDeleteConfirm_CustomDeleteConfirmation"); }
                    }
                    public static string Error_CustomReportDoesNotExist
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmDeleteConfirm_Error_CustomReportDoesNotExist"); }
                    }
                    public static string Error_DeleteFailed
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmDeleteConfirm_Error_DeleteFailed"); }
                    }
                    public static string Error_FavoriteReportDoesNotExist
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmDeleteConfirm_Error_FavoriteReportDoesNotExist"); }
                    }
                    public static string FavoriteDeleteConfirmation
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmDeleteConfirm_FavoriteDeleteConfirmation"); }
                    }
                }
                /// <summary>
                /// Email popup, separate from Client.frmEmailReport. SendEmail reads
                /// "Client.Popups.frmEmailReport_SendEmail", and Error_BadFromEmail only supplies
                /// the message; no address is checked here.
                /// </summary>
                public static class frmEmailReport
                {
                    public static string Error_BadFromEmail
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmEmailReport_Error_BadFromEmail"); }
                    }
                    public static string SendEmail
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmEmailReport_SendEmail"); }
                    }
                }
                public static class frmExportReport
                {
                    public static string FileType
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmExportReport_FileType"); }
                    }
                }
                /// <summary>
                /// Filter set popup labels with the prefix "Client.Popups.frmFilterSet_". The names
                /// chkSetAsDefault and ERROR_EmptyName keep their unusual case in the keys, as in
                /// "Client.Popups.frmFilterSet_ERROR_EmptyName". Callers must use the names exactly
                /// as written.
                /// </summary>
                public static class frmFilterSet
                {
                    public static string chkSetAsDefault
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmFilterSet_chkSetAsDefault"); }
                    }
                    public static string ERROR_EmptyName
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmFilterSet_ERROR_EmptyName"); }
                    }
                    public static string FilterEmptyReferrers
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmFilterSet_FilterEmptyReferrers"); }
                    }
                    public static string FilterEmptyUserAgents
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmFilterSet_FilterEmptyUserAgents"); }
                    }
                    public static string ItemsToExclude
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmFilterSet_ItemsToExclude"); }
                    }
                    public static string ItemsToInclude
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmFilterSet_ItemsToInclude"); }
                    }
                    public static string Name
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmFilterSet_Name"); }
                    }
                }
                /// <summary>
                /// Import filter popup text with the prefix "Client.Popups.frmImportFilter_". It
                /// covers the directory, file, host header, IP and request URI options with one
                /// label each. Error_CannotExcludeRootDirectory and Error_ExactPathNeedsValue exist
                /// only here, not on the import settings page.
                /// </summary>
                public static class frmImportFilter
                {
                    public static string Error_CannotExcludeRootDirectory
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_Error_CannotExcludeRootDirectory"); }
                    }
                    public static string Error_DirectoryNeedsSlashPrefix
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_Error_DirectoryNeedsSlashPrefix"); }
                    }
                    public static string Error_ExactPathNeedsValue
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_Error_ExactPathNeedsValue"); }
                    }
                    public static string Error_FileNeedsSlashPrefix
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_Error_FileNeedsSlashPrefix"); }
                    }
                    public static string Error_HostHeaderNoSlashes
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_Error_HostHeaderNoSlashes"); }
                    }
                    public static string ExcludeDirectoryAndChildren
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_ExcludeDirectoryAndChildren"); }
                    }
                    public static string ExcludeFile
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_ExcludeFile"); }
                    }
                    public static string ExcludeHostHeader
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_ExcludeHostHeader"); }
                    }
                    public static string ExcludeIPAddress
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_ExcludeIPAddress"); }
                    }
                    public static string ExcludeIPRange
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_ExcludeIPRange"); }
                    }
                    public static string ExcludeRequestUri
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_ExcludeRequestUri"); }
                    }
                    public static string Filename
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_Filename"); }
                    }
                    public static string HostHeader
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_HostHeader"); }
                    }
                    public static string IncludeDirectoryOthersAreIgnored
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_IncludeDirectoryOthersAreIgnored"); }
                    }
                    public static string IncludeHostHeader
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_IncludeHostHeader"); }
                    }
                    public static string IPRange
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_IPRange"); }
                    }
                    public static string PermanentExclusion
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_PermanentExclusion"); }
                    }
                    public static string RequestUri
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmImportFilter_RequestUri"); }
                    }
                }
                /// <summary>
                /// Competitor suggestion popup with the prefix
                /// "Client.Popups.frmSeoCompetitorRetrieval_". Option1 and Option2 are plain
                /// labels, whose meaning is set by the resource text. frmSeoKeywordRetrieval below
                /// has the same member names but reads its own keys.
                /// </summary>
                public static class frmSeoCompetitorRetrieval
                {
                    public static string BaseKeywords
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmSeoCompetitorRetrieval_BaseKeywords"); }
                    }
                    public static string Error_NoPhrasesEntered
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmSeoCompetitorRetrieval_Error_NoPhrasesEntered"); }
                    }
                    public static string Option1
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmSeoCompetitorRetrieval_Option1"); }
                    }
                    public static string Option2
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmSeoCompetitorRetrieval_Option2"); }
                    }
                    public static string RetrievingCompetitorSuggestions
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmSeoCompetitorRetrieval_RetrievingCompetitorSuggestions"); }
                    }
                }
                /// <summary>
                /// Keyword suggestion popup with the prefix
                /// "Client.Popups.frmSeoKeywordRetrieval_". Its BaseKeywords, Option1, Option2 and
                /// Error_NoPhrasesEntered are independent of the competitor popup's members of the
                /// same names.
                /// </summary>
                public static class frmSeoKeywordRetrieval
                {
                    public static string BaseKeywords
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmSeoKeywordRetrieval_BaseKeywords"); }
                    }
                    public static string Error_NoPhrasesEntered
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmSeoKeywordRetrieval_Error_NoPhrasesEntered"); }
                    }
                    public static string Option1
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmSeoKeywordRetrieval_Option1"); }
                    }
                    public static string Option2
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmSeoKeywordRetrieval_Option2"); }
                    }
                    public static string RetrievingKeywordSuggestions
                    {
                        get { return ResourceManager.GetGlobalResourceString("Client.Popups.frmSeoKeywordRetrieval_RetrievingKeywordSuggestions"); }
                    }
                }
            }
        }
        /// <summary>
        /// Shared error messages grouped by topic rather than by page. The keys start with
        /// "Errors." and then the topic class, so pages in either area can use the same wording.
        /// </summary>
        public static class Errors
        {
            /// <summary>
            /// Activation failure messages with the prefix "Errors.Activation_". Each failure kind
            /// has its own key, such as "Errors.Activation_OverSiteLimit". The caller maps the
            /// outcome it received to one of these, and ProblemActivating is the generic message.
            /// </summary>
            public static class Activation
            {
                public static string InvalidCredentials
                {
                    get { return ResourceManager.GetGlobalResourceString("Errors.Activation_InvalidCredentials"); }
                }
                public static string InvalidLicenseKey
                {
                    get { return ResourceManager.GetGlobalResourceString("Errors.Activation_InvalidLicenseKey"); }
                }
                public static string KeyForWrongProduct
                {
                    get { return ResourceManager.GetGlobalResourceString("Errors.Activation_KeyForWrongProduct"); }
                }
                public static string KeyForWrongVersion
                {
                    get { return ResourceManager.GetGlobalResourceString("Errors.Activation_KeyForWrongVersion"); }
                }
                public static string LicenseExpired
                {
                    get { return ResourceManager.GetGlobalResourceString("Errors.Activation_LicenseExpired"); }
                }
                public static string NoMoreActivations
                {
                    get { return ResourceManager.GetGlobalResourceString("Errors.Activation_NoMoreActivations"); }
                }
                public static string OverServerLimit
                {
                    get { return ResourceManager.GetGlobalResourceString("Errors.Activation_OverServerLimit"); }
                }
                public static string OverSiteLimit
                {
                    get { return ResourceManager.GetGlobalResourceString("Errors.Activation_OverSiteLimit"); }
                }
                public static string OverUserLimit
                {
                    get { return ResourceManager.GetGlobalResourceString("Errors.Activation_OverUserLimit"); }
                }
                public static string ProblemActivating
                {
                    get { return ResourceManager.GetGlobalResourceString("Errors.Activation_ProblemActivating"); }
                }
            }
        }
        /// <summary>
        /// Text for reusable controls, keyed under "UserControls.". It has no members of its own,
        /// only the nested control and popup classes.
        /// </summary>
        public static class UserControls
        {
            /// <summary>
            /// Date picker text keyed "UserControls.CalendarDropDown_NoDate". It is separate from
            /// the frmViewReports Error_DatePickerHasNoDate messages in both areas, so the
            /// control's placeholder and the pages' errors are worded independently.
            /// </summary>
            public static class CalendarDropDown
            {
                public static string NoDate
                {
                    get { return ResourceManager.GetGlobalResourceString("UserControls.CalendarDropDown_NoDate"); }
                }
            }
            /// <summary>
            /// Control-level popups, keyed under "UserControls.Popups.". This is the third class
            /// named Popups in this file, distinct from Admin.Popups and Client.Popups.
            /// </summary>
            public static class Popups
            {
                /// <summary>
                /// Help popup text with the prefix "UserControls.Popups.frmHelp_". HelpWith is a
                /// fixed string; any topic name shown with it has to be added by the caller, since
                /// nothing here formats.
                /// </summary>
                public static class frmHelp
                {
                    public static string HelpWith
                    {
                        get { return ResourceManager.GetGlobalResourceString("UserControls.Popups.frmHelp_HelpWith"); }
                    }
                }
            }
        }
    }
}
