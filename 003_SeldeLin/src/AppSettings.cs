namespace SeldeLin
{
    using System;
    using System.IO;

    using Newtonsoft.Json;
    using System.Net;

    /// <summary>
    /// POCO class for the webserver configuration
    /// </summary>
    public class AppSettingsData
    {
        private string _applicationPath = "..\\MRS";
        private string _boundIpAddress = "";
        private string _virtualPath = "/";

        /// <summary>
        /// These values stay in place for any field the JSON omits, because Json.NET builds the
        /// object with this constructor and then sets only the properties present.
        /// </summary>
        public AppSettingsData()
        {
            this.ServiceName = "EvbeDexWebServer";
            this.ServiceDescription = "EvbeDex Web Server";
            this.ApplicationPath = "..\\MRS";
            this.VirtualPath = "/";

            this.BoundIpAddress = "";
            this.BoundPort = 9999;
            this.Enabled = true;
            this.StartMode = "Automatic";
        }
        public string StartMode { get; set; }
        public bool Enabled { get; set; }
        public string ServiceName { get; set; }
        public string ServiceDescription { get; set; }
        public string ApplicationPath {
            get 
            {
                if (Path.IsPathRooted(_applicationPath))
                {
                    return _applicationPath;
                }
                else
                {
                    // A relative path resolves against the assembly's folder, not the working
                    // folder. With the assembly in C:\App\bin, "..\\MRS" becomes C:\App\MRS.
                    return(Path.GetFullPath(Path.Combine(Path.GetDirectoryName(typeof(AppSettings).Assembly.Location), _applicationPath.Replace('\\', Path.DirectorySeparatorChar))));
                }
            }
            set { _applicationPath = value; }
        }
        public string VirtualPath {
            get 
            { 
                // Always returns a value with a leading and trailing slash: "app" gives "/app/",
                // "" and "/" give "/".
                string vPath = _virtualPath; 
                if (!vPath.StartsWith("/"))
                {
                    vPath = "/" + vPath;
                }
                if (!vPath.EndsWith("/"))
                {
                    vPath += "/";
                }

                return vPath;
            }
            set { _virtualPath = value; }
        }
        public string BoundIpAddress {
            get 
            { 
                return _boundIpAddress;
            }

            set 
            {
                if (value == "")
                {
                    _boundIpAddress = "";
                    return;
                }

                IPAddress ip;
                // A value that doesn't parse as an IP address is stored as empty, so the getter
                // returns only empty or a parseable address.
                _boundIpAddress = IPAddress.TryParse(value ?? "", out ip) ? value : "";
            }
        }
        public int BoundPort { get; set; }
    }

    /// <summary>
    /// Class for interacting with application settings.
    /// </summary>
    public class AppSettings
    {
        public static object Locker = new object();
        public AppSettingsData Data = new AppSettingsData();

        /// <summary>
        /// Maps a path to the current folder, used for the settings files, since the working folder of the service/class varies.
        /// </summary>
        /// <param name="filename">Filename to map</param>
        /// <returns>Full path for the filename</returns>
        public static string MapPath(string filename)
        {
            return (Path.Combine(Path.GetDirectoryName(typeof(AppSettings).Assembly.Location), filename));
        }

        /// <summary>
        /// Loads the settings from the json serialized Settings.json file.  If this file does not exist, it copies the Settings_Default.json file.
        /// </summary>
        public void Load()
        {
            // The lock object is static, so Load and Save on every instance share one lock.
            lock (Locker)
            {
                try
                {
                    // Defaults are copied only when Settings.json is missing, and an existing file
                    // is never overwritten here.
                    if (!System.IO.File.Exists(MapPath("Settings.json")) && System.IO.File.Exists(MapPath("Settings_Default.json")))
                    {
                        System.IO.File.Copy(MapPath("Settings_Default.json"), MapPath("Settings.json"));
                    }

                    Data = JsonConvert.DeserializeObject<AppSettingsData>(System.IO.File.ReadAllText(MapPath("Settings.json")));
                }
                catch (Exception)
                {
                    try
                    {
                        if (System.IO.File.Exists(MapPath("Settings_Default.json")))
                        {
                            // On any read or parse failure, the defaults are read into memory and
                            // Settings.json is left as it is. Without a defaults file, Settings.json
                            // is read once more and, failing that, the built-in defaults are used.
                            Data = JsonConvert.DeserializeObject<AppSettingsData>(System.IO.File.ReadAllText(MapPath("Settings_Default.json")));
                        }
                        else
                        {
                            Data = JsonConvert.DeserializeObject<AppSettingsData>(System.IO.File.ReadAllText(MapPath("Settings.json")));
                        }
                    }
                    catch (Exception)
                    {
                        Data = new AppSettingsData();
                    }
                }
            }
        }

        /// <summary>
        /// Serializes and saves the current data to the Settings.json file.  This is done on a thread lock.
        /// </summary>
        public void Save()
        {
            lock (Locker)
            {
                File.WriteAllText(MapPath("Settings.json"), JsonConvert.SerializeObject(Data, Formatting.Indented));
            }
        }
    }
}
