/*
 * Sets up the web application at start: Web API routes, event handling, CSS skinning callbacks and
 * navigation, then the skin and content settings, then the logging, service, image and background
 * threads and the partial thread and page hooks. Shared state is exposed as static properties,
 * several of which read their XML file from App_Data on first access and keep it for the life of
 * the application. Errors are stored in application state for the 500 page and logged, and on end
 * ShutdownRoutine stops the threads and flushes the log.
 */
using System;
using System.IO;
using System.Web;
using System.Web.Hosting;
using System.Web.Http;
using EvbeDex.Web;
using EvbeDex.Web.HttpHandlers;
using RalveLia.Config.Utility.Logging;
using RalveLia.Config.V3;
using RalveLia.Config.V3.OverviewReportConfigFile;
using RalveLia.Data.Events;
using SSWeb.Controllers.Startup;
using SSWeb.HelperClasses;
using SSWeb.HelperClasses.BackgroundTasks;
using SSWeb.HelperClasses.Files;
using SSWeb.HelperClasses.Utility;
using Log = RalveLia.Config.Utility.Logging.Log;

namespace SSWeb
{
    /// <summary>
    /// The web application: starts the Web API, events, skinning hooks and background threads, and
    /// holds the application-wide files and skin.
    /// </summary>
    public partial class Global : HttpApplication
    {
        /// <summary>
        /// Hold the lazily loaded files; each stays null until the first read of its property.
        /// </summary>
        private static ReportMenuFile _reportMenuFile;
        private static OverviewReportConfig _overviewReportConfig;
        private static BubbleHelpFile _bubbleHelpFile;

        public static string SelectedSkin { get; set; } = "Default";

        public static string SelectedSkinVPath => WebPath.VirtualSkinPath + SelectedSkin + "/";

        public static ConfigUser CurrentUser => Authentication.CurrentUser;

        public static ReportConfigFile ReportConfig => ConfigFileLoader.ReportConfig;

        /// <summary>
        /// The ?? assignment loads the file on first read and then returns the kept instance;
        /// nothing in this class resets the field, so later edits to the file are not seen here.
        /// </summary>
        public static ReportMenuFile ReportMenuFile =>
            _reportMenuFile ?? (_reportMenuFile = ReportMenuFile.Load(Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Reports", "ReportMenu.xml")));

        public static OverviewReportConfig OverviewReportConfig =>
            _overviewReportConfig ?? (_overviewReportConfig = OverviewReportConfig.Load(Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Reports", "OverviewReportConfig.xml")));

        public static BubbleHelpFile BubbleHelpFile
        {
            get
            {
                if (_bubbleHelpFile == null)
                {
                    // The file is built and loaded before it is stored, so the field is only set
                    // once Load returns without throwing.
                    BubbleHelpFile file = new BubbleHelpFile(Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Config", "BubbleHelp.xml"), EvbeDex.Common.ResourceManager.GetGlobalResourceString);
                    file.Load();
                    _bubbleHelpFile = file;
                }
                return _bubbleHelpFile;
            }
        }

        public static DnsCache dnsCacher => DnsCache.Instance;

        public static string Content_BaseHelpUrl => ConfigFileLoader.ContentBaseHelpUrl;

        /// <summary>
        /// Takes the system skin from the settings.
        /// </summary>
        public static void LoadSkin()
        {
            string skin = (AppConfigFile.Settings.Skin ?? "").Trim();
            // An empty or whitespace-only setting falls back to "Default"; " Blue " becomes
            // "Blue".
            SelectedSkin = skin.Length == 0 ? "Default" : skin;
        }

        protected void Application_Start(object sender, EventArgs e)
        {
            GlobalConfiguration.Configure(WebApiConfig.Register);
            EventRoot.Setup(Path.Combine(AppConfigFile.ConfigPath, "Events"), Log.SSWeb.Add);
            CommonCssHandler.OnGetSkinGuid += WebsiteSkinning.CommonCssHandler_OnGetSkinGuid;
            CssHandler.OnGetCustomCss += WebsiteSkinning.CssHandler_OnGetCustomCss;
            CssHandler.OnGetLessVariables += WebsiteSkinning.CssHandler_OnGetLessVariables;
            NavigationSection.GetUserType = RootNavigation.GetUserTypeFunc;
            RootNavigation.LoadNavigation();
            LoadSkin();
            ConfigFileLoader.ContentLoad();
            // Registering with the hosting environment lets ASP.NET call the handler's Stop when
            // the application domain shuts down.
            HostingEnvironment.RegisterObject(new ShutdownHandler());
            LoggingThread.Start();
            ServiceCommunication.StartThread();
            ServiceCheck.StartThread();
            CleanImagesThread.Start();
            // If no part of Global gives a partial method a body, its call here does nothing.
            StartThreads();
            StartPages();
        }

        /// <summary>
        /// Keeps the error for the 500 page, which shows it to local visitors.
        /// </summary>
        protected void Application_Error(object sender, EventArgs e)
        {
            Exception error = Server.GetLastError();
            // The key joins "LastError" with the upper-cased absolute path of the error page so
            // that page can look the exception up under its own path; GetBaseException stores the
            // innermost exception.
            Application["LastError" + VirtualPathUtility.ToAbsolute("~/Errors/500-error.aspx").ToUpper()] = error?.GetBaseException();
            Log.SSWeb.AddException(error);
        }

        /// <summary>
        /// Under Mono the registered ShutdownHandler is never stopped, so the shutdown runs here.
        /// </summary>
        protected void Application_End(object sender, EventArgs e)
        {
            // Set before the shutdown runs so code checking the flag can tell the application is
            // ending.
            ShutdownHandler.IsApplicationEnding = true;
            ShutdownRoutine();
        }

        /// <summary>
        /// Stops the background threads and writes the logs out.
        /// </summary>
        public static void ShutdownRoutine()
        {
            // The logging thread is only signalled after the other threads are stopped, and Flush
            // then writes out what is left in the log.
            StopThreads();
            ServiceCommunication.StopThread();
            ServiceCheck.StopThread();
            CleanImagesThread.Stop();
            LoggingThread.SignalStop();
            Log.SSWeb.Flush();
        }

        static partial void StartPages();

        static partial void StartThreads();

        static partial void StopThreads();
    }
}
