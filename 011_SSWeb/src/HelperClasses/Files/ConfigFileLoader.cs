/*
 * Holds process-wide settings as static state. The report configuration is loaded on first use and
 * reloaded after its XML file changes. ContentLoad reads a set of content strings and version
 * numbers from ContentSettings.xml, and ContentSave writes them back. HandleVersionUpgrades moves
 * an old Config folder into App_Data, copying without overwriting, and deletes the old folder and
 * resets the skin only after every copy succeeded. ReportConfig and the content methods each hold
 * their own lock object while working.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.V3;
using EvbeDex.Common.ExtensionMethods;
using EvbeDex.Web;

namespace SSWeb.HelperClasses.Files {
    public static class ConfigFileLoader {
        /// <summary>
        /// Separate lock objects, so report config loading and content file reads or writes do not
        /// wait on each other.
        /// </summary>
        static readonly object ReportConfigLocker = new object();
        static readonly object FileSettingsLocker = new object();

        /// <summary>
        /// Defaults used until ContentLoad finds a value; an element missing from the file leaves
        /// its field unchanged.
        /// </summary>
        public static string ContentKeywordText = "Web Analytics Software";
        public static string ContentKeywordUrl = "http://www.vendor.example/ralvelia/web-analytics-seo-software.aspx";
        public static string ContentCompanyText = "Example Software Inc";
        public static string ContentCompanyUrl = "http://www.vendor.example/";
        public static string ContentProductUrl = "http://www.vendor.example/ralvelia/web-analytics-seo-software.aspx";
        public static string ContentBaseHelpUrl = "http://help.vendor.example/RalveLia/v11/";
        /// <summary>
        /// MinValue also results when the stored date cannot be parsed, since TryParse sets its out
        /// value to the default on failure.
        /// </summary>
        public static DateTime ContentLastUpdate = DateTime.MinValue;

        /// <summary>
        /// Follows the current ContentProductUrl, including after ContentLoad changes it.
        /// </summary>
        public static string ContentBuyNowUrl { get { return ContentProductUrl; } }
        /// <summary>
        /// new Version() is 0.0. A stored value that Version cannot parse keeps the previous value.
        /// </summary>
        public static Version MostRecentBuildAvailable = new Version();
        public static Version MostRecentMajorBuildAvailable = new Version();

        static ReportConfigFile _reportConfig;
        private static FileSystemWatcher _fswReportConfig;

        /// <summary>
        /// A cached value returns without locking. Otherwise the load runs under the lock and is
        /// re-checked, so callers that arrive together on first use load the file only once.
        /// </summary>
        public static ReportConfigFile ReportConfig {
            get {
                if (_reportConfig != null)
                    return _reportConfig;

                using (RWLSExtension.FullLock(ReportConfigLocker)) {
                    if (_reportConfig == null) {
                        _reportConfig = new ReportConfigFile();
                        _reportConfig.Load(Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Reports", "ReportConfig.xml"));
                    }

                    // The watcher is created once; later reloads only rebuild the config.
                    if (_fswReportConfig != null)
                        return _reportConfig;

                    try {
                        _fswReportConfig = new FileSystemWatcher(Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Reports"), "ReportConfig.xml");
                        // Only write-time changes to ReportConfig.xml in that folder fire the
                        // handler.
                        _fswReportConfig.NotifyFilter = NotifyFilters.LastWrite;
                        _fswReportConfig.Changed += _fswReportConfig_Changed;
                        _fswReportConfig.IncludeSubdirectories = false;
                        _fswReportConfig.EnableRaisingEvents = true;
                    } catch {
                        // A failed watcher is disposed and set back to null, so this code tries to
                        // create it again the next time it runs. The config already loaded is
                        // still returned.
                        _fswReportConfig?.Dispose();
                        _fswReportConfig = null;
                    }
                }

                return _reportConfig;
            }
        }

        /// <summary>
        /// Only clears the cache; the reload happens on the next ReportConfig read.
        /// </summary>
        static void _fswReportConfig_Changed(object sender, FileSystemEventArgs e) {
            _reportConfig = null;
        }

        /// <summary>
        /// Reads the file as a flat stream of nodes. Each non-empty start tag sets the current name
        /// in lower case, and the following text node goes to the matching field; e.g.
        /// Content_KeywordUrl8 written by ContentSave is matched as content_keywordurl8. Unknown
        /// elements are ignored, and a missing or malformed file is swallowed, leaving values read
        /// so far plus defaults.
        /// </summary>
        public static void ContentLoad() {
            using (RWLSExtension.FullLock(FileSettingsLocker)) {
                try {
                    using (var reader = XmlReader.Create(Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Config", "ContentSettings.xml"))) {
                        //just for local use
                        var currElement = "";

                        while (reader.Read()) {
                            // Empty elements such as <x/> hold no text, so they never become the
                            // current element.
                            if (reader.NodeType == XmlNodeType.Element && !reader.IsEmptyElement) {
                                //store node name
                                currElement = reader.Name.ToLowerInvariant();
                            } else if (reader.NodeType == XmlNodeType.Text && currElement != "") {
                                switch (currElement) {
                                    case "content_lastupdatedutc8":
                                        DateTime.TryParse(reader.Value, out ContentLastUpdate);
                                        break;
                                    case "content_keywordurl8":
                                        ContentKeywordUrl = reader.Value;
                                        break;
                                    case "content_keywordtext8":
                                        ContentKeywordText = reader.Value;
                                        break;
                                    case "content_producturl8":
                                        ContentProductUrl = reader.Value;
                                        break;
                                    case "content_companyurl8":
                                        ContentCompanyUrl = reader.Value;
                                        break;
                                    case "content_companytext8":
                                        ContentCompanyText = reader.Value;
                                        break;
                                    case "content_basehelpurl8":
                                        ContentBaseHelpUrl = reader.Value;
                                        break;
                                    case "mostrecentbuildavailable":
                                        try {
                                            MostRecentBuildAvailable = new Version(reader.Value);
                                        } catch (Exception) {
                                        }
                                        break;
                                    case "mostrecentmajorbuildavailable":
                                        try {
                                            MostRecentMajorBuildAvailable = new Version(reader.Value);
                                        } catch (Exception) {
                                        }
                                        break;
                                }
                            }
                        }

                        reader.Close();
                    }
                } catch {
                    // do nothing
                }
            }
        }

        /// <summary>
        /// Overwrites ContentSettings.xml with every content field under
        /// SystemSettings/GeneralSettings. A write failure is swallowed, so callers get no sign
        /// that nothing was saved.
        /// </summary>
        public static void ContentSave() {
            using (RWLSExtension.FullLock(FileSettingsLocker)) {
                try {
                    string filename = Path.Combine(WebPath.PhysicalAppPath, "App_Data", "Config", "ContentSettings.xml");
                    var settings = new XmlWriterSettings { Indent = true, Encoding = Encoding.UTF8 };
                    using (var writer = XmlWriter.Create(filename, settings)) {
                        writer.WriteStartDocument();
                        writer.WriteStartElement("SystemSettings");
                        writer.WriteStartElement("GeneralSettings");
                        // Format "u" writes yyyy-MM-dd HH:mm:ss followed by Z, which ContentLoad's
                        // TryParse reads back.
                        writer.WriteElementString("Content_LastUpdatedUTC8", ContentLastUpdate.ToString("u"));
                        writer.WriteElementString("Content_KeywordUrl8", ContentKeywordUrl);
                        writer.WriteElementString("Content_KeywordText8", ContentKeywordText);
                        writer.WriteElementString("Content_ProductUrl8", ContentProductUrl);
                        writer.WriteElementString("Content_CompanyUrl8", ContentCompanyUrl);
                        writer.WriteElementString("Content_CompanyText8", ContentCompanyText);
                        writer.WriteElementString("Content_BaseHelpUrl8", ContentBaseHelpUrl);
                        writer.WriteElementString("MostRecentBuildAvailable", MostRecentBuildAvailable.ToString());
                        writer.WriteElementString("MostRecentMajorBuildAvailable", MostRecentMajorBuildAvailable.ToString());
                        writer.WriteEndElement();
                        writer.WriteEndElement();
                        writer.WriteEndDocument();
                        writer.Flush();
                        writer.Close();
                    }
                } catch {
                    // do nothing
                }
            }
        }

        public static void HandleVersionUpgrades() {
            HandleVersion4ConfigPathChange();
        }

        /// <summary>
        /// Copies &lt;app&gt;/Config top-level files to App_Data/Config, its Sites folder to
        /// App_Data/Config/Sites and its Logs folder to App_Data/Logs. Any exception while copying
        /// leaves success false. Nothing is then deleted, and the next run repeats the copy,
        /// skipping files already present.
        /// </summary>
        static void HandleVersion4ConfigPathChange() {
            bool success = false;
            var appPath = WebPath.PhysicalAppPath;
            try {
                var oldPath = Path.Combine(appPath, "Config");
                if (Directory.Exists(oldPath) == false)
                    return; //// No need to do anything, there is no old config folder

                var newPath = Path.Combine(appPath, "App_Data", "Config");
                // App_Data/Config is not created here; if it does not exist the copy throws and
                // the old folder is kept.
                CopyFiles(oldPath, newPath);
                var oldSitesPath = Path.Combine(oldPath, "Sites");
                if (Directory.Exists(oldSitesPath)) {
                    var newSitesPath = Path.Combine(newPath, "Sites");
                    if (Directory.Exists(newSitesPath) == false) {
                        Directory.CreateDirectory(newSitesPath);
                    }
                    CopyFiles(oldSitesPath, newSitesPath);
                }
                var oldLogPath = Path.Combine(oldPath, "Logs");
                if (Directory.Exists(oldLogPath)) {
                    var newLogPath = Path.Combine(appPath, "App_Data", "Logs");
                    if (Directory.Exists(newLogPath) == false) {
                        Directory.CreateDirectory(newLogPath);
                    }
                    CopyFiles(oldLogPath, newLogPath);
                }
                success = true;
            } catch {
            }

            if (success) {
                var oldPath = Path.Combine(appPath, "Config");
                //// Remove old folder
                try {
                    // A non-recursive delete succeeds only when no subfolders remain, and every
                    // error here is ignored.
                    Directory.Delete(oldPath, true);
                } catch {
                    try {
                        ClearFiles(oldPath);
                        ClearFiles(Path.Combine(appPath, "Config", "Sites"));
                        ClearFiles(Path.Combine(appPath, "Config", "Logs"));
                        // This folder lies under <app>/Reports, not under the old Config folder.
                        ClearFiles(Path.Combine(appPath, "Reports", "Maps"));
                        Directory.Delete(oldPath);
                    } catch {
                    }
                }

                try {
                    // Settings are read, the skin is set to Default and the object is assigned
                    // back to AppConfigFile.Settings; a failure leaves the skin as it was.
                    var newSettings = AppConfigFile.Settings;
                    newSettings.Skin = "Default";
                    AppConfigFile.Settings = newSettings;
                } catch {
                }
            }
        }

        /// <summary>
        /// Top-level files only; each subfolder needs its own call, as
        /// HandleVersion4ConfigPathChange does for Sites and Logs.
        /// </summary>
        static void CopyFiles(string srcFolderPath, string destFolderPath) {
            var srcFiles = Directory.GetFiles(srcFolderPath);
            foreach (var srcFilePath in srcFiles) {
                var fileName = Path.GetFileName(srcFilePath);
                var destFilePath = Path.Combine(destFolderPath, fileName);
                //// Only copy if there is not already a file with the same name
                if (!File.Exists(destFilePath)) {
                    File.Copy(srcFilePath, destFilePath);
                }
            }
        }

        /// <summary>
        /// A missing folder is a no-op. A file that cannot be deleted is skipped so the rest are
        /// still tried, and subfolders are left alone.
        /// </summary>
        static void ClearFiles(string folderPath) {
            if (Directory.Exists(folderPath) == false) {
                return;
            }

            var files = Directory.GetFiles(folderPath);
            foreach (var filePath in files) {
                try {
                    File.Delete(filePath);
                } catch {
                }
            }
        }
    }
}
