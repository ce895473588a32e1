/*
 * Runs a configuration diagnostic on a background thread and gathers its findings as readable text
 * that a page can poll while the run goes on. EnsureStarted resets the shared progress fields and
 * starts Go. Go loads the servers and sites to check, calls CheckDataFilesForServer for each
 * server, and, when DoXml is set, calls CheckSiteSettingFiles for each site. Every check appends
 * its messages to one shared StringBuilder, and Go copies that into Results after each item so
 * partial findings can be read early. PercentComplete and CurrentSite report progress: the server
 * phase covers 0 to 50 and the site phase 50 to 100.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.Interfaces;
using RalveLia.Config.Remoting.POCO;
using EvbeDex.Common.IO.Logging;
using SSWeb.HelperClasses;

namespace SSWeb.Admin
{
    public class DiagnosticThread
    {
        /// <summary>
        /// The single worker thread; EnsureStarted looks at it so a second run is not started while
        /// one is alive.
        /// </summary>
        private Thread _thd;
        /// <summary>
        /// Shared buffer that every check appends to; it is replaced with an empty one at the start
        /// of each run.
        /// </summary>
        private StringBuilder _sb = new StringBuilder();
        private string _results = "";
        /// <summary>
        /// Filled by LoadSiteList; if loading fails, both arrays keep what they held before, which
        /// is empty on the first run.
        /// </summary>
        private ConfigServer[] _servers = new ConfigServer[] { };
        private ConfigSite[] _sites = new ConfigSite[] { };
        public string CurrentSite = "";
        /// <summary>
        /// Starts at 100 so an instance that has never run reads as finished; EnsureStarted sets it
        /// to 0.
        /// </summary>
        public int PercentComplete = 100;
        /// <summary>
        /// Go reads the Do flags and Limit fields on the worker thread, so set them before calling
        /// EnsureStarted.
        /// </summary>
        public bool DoXml = false;
        public bool DoHistory = false;
        public bool DoZip = false;
        /// <summary>
        /// Zero means no limit. A nonzero LimitToServer takes precedence over LimitToSite when the
        /// lists are loaded, but LimitToSite still narrows the remote checks for each server.
        /// </summary>
        public int LimitToServer = 0;
        public int LimitToSite = 0;

        /// <summary>
        /// Gets the results of the diagnostic test
        /// </summary>
        public string Results
        {
            get { return _results; }
        }
        public void EnsureStarted()
        {
            // The lock keeps two callers from both finding no live thread and starting two runs.
            lock (this)
            {
            // A run in progress is left alone; a finished or never-started thread falls through,
            // and a fresh run begins with cleared results.
            if (_thd != null && _thd.IsAlive)
            {
                return;
            }

            CurrentSite = "";
            PercentComplete = 0;
            _sb = new StringBuilder();
            _results = "";

            // As a background thread it does not keep the process alive when the application
            // exits.
            _thd = new Thread(new ThreadStart(Go))
            {
                IsBackground = true,
                Priority = ThreadPriority.BelowNormal,
                Name = "ConfigFilesDiagnostic",
            };
            _thd.Start();
            }
        }
        private void Go()
        {
            int siteCount = 0;

            _sb = new StringBuilder();

            LoadSiteList();

            foreach (var server in _servers)
            {
                // A true return means the application is ending; that ends the server loop, and
                // the site loop below stops the same way.
                if (CheckDataFilesForServer(server, ref siteCount))
                {
                    break;
                }
                _results = _sb.ToString();
            }

            // The counter restarts so that site-phase progress is measured from 50.
            siteCount = 0;
            if (DoXml)
            {
                foreach (var site in _sites)
                {

                    if (CheckSiteSettingFiles(_sites.Length, site, ref siteCount))
                    {
                        break;
                    }
                    _results = _sb.ToString();
                }
            }

            // The buffer is empty only when no check appended anything, including the load failure
            // message.
            if (_sb.ToString() == "")
            {
                _sb.Append("No errors found.\r\n\r\n");
            }
            _results = _sb.ToString();
            // Also reached after a shutdown break, so progress always ends at 100 and CurrentSite
            // ends empty.
            PercentComplete = 100;
            CurrentSite = "";
        }

        private int LoadSiteList()
        {
            try
            {
                // Load the site list
                if (LimitToServer != 0)
                {
                    _servers = new ConfigServer[] { ConfigServer.GetOne(LimitToServer) };
                    _sites = _servers[0].GetSites();
                    return _sites.Length;
                }

                if (LimitToSite != 0)
                {
                    _sites = new ConfigSite[] { ConfigSite.GetOne(LimitToSite) };
                    _servers = new ConfigServer[] { _sites[0].GetServer() };
                    return _sites.Length;
                }

                _sites = ConfigSite.GetAll();
                _servers = ConfigServer.GetAll();
                return _sites.Length;
            }
            catch
            {
                // Any failure while loading is reported as a corrupt settings file, and the count
                // returned is 0.
                _sb.Append("The file Config\\AppSettings.xml is corrupted or contains invalid data.\r\n\r\n");
            }

            return 0;
        }

        private bool CheckDataFilesForServer(ConfigServer server, ref int siteCount)
        {
            siteCount++;
            // The server phase fills the first half of the bar; with 4 servers, the second one
            // gives round(2 * 50.0 / 4) = 25.
            PercentComplete = (int)Math.Round(siteCount * 50.0 / _servers.Length);
            CurrentSite = "Server: " + server.Name;

            if (ShutdownHandler.IsApplicationEnding)
            {
                return true;
            }
            // Sleep(1) gives up the rest of the time slice between items.
            Thread.Sleep(1);

            // One service object is created up front and shared by the history and zip sections.
            IServiceOperations service = QueryHelperFunctions.GetServerOperationsObject(server.IP, -1);

            if (DoHistory)
            {
                if (ServiceCheck.IsServerActive(server.IP))
                {
                    try
                    {
                        List<SiteCheckInfo> info;
                        // With a site limit, only that site's history file is checked, and the
                        // single result is wrapped in a list so both paths share the loop below.
                        if (LimitToSite != 0)
                        {
                            // Each remote call sits in a RemotingTracker using block, which is
                            // disposed whether the call returns or throws.
                            using (RemotingTracker tracker = new RemotingTracker("CheckDataFilesForServer", "C:\\Build\\Code\\RalveLia11\\src\\SSWeb\\Admin\\DiagnosticThread.aspx.cs", 119))
                            {
                                info = new List<SiteCheckInfo>() { service.CheckSiteHistoryFileForSite(LimitToSite) };
                            }
                        }
                        else
                        {
                            using (RemotingTracker tracker = new RemotingTracker("CheckDataFilesForServer", "C:\\Build\\Code\\RalveLia11\\src\\SSWeb\\Admin\\DiagnosticThread.aspx.cs", 124))
                            {
                                info = service.CheckSiteHistoryFile();
                            }
                        }

                        foreach (var row in info.Where(row => !row.IsOk))
                        {
                            _sb.Append($"The siteconfig file is missing or corrupted for site {row.SiteID} on server {server.Name} ({server.ID}).\r\n\r\n");
                        }
                    }
                    catch (Exception ex)
                    {
                        // This catch includes the exception text in the message; the zip section's
                        // catch does not.
                        _sb.Append($"Could not perform remote diagnostics on server {server.Name} ({server.ID}). {ex}\r\n\r\n");
                    }
                }
                else
                {
                    _sb.AppendFormat("Could not perform remote diagnostics on server {0} ({1}). {2}\r\n\r\n", server.Name, server.ID, GlobalStrings.ServerNotOnline);
                }
            }
            if (DoZip)
            {
                if (ServiceCheck.IsServerActive(server.IP))
                {
                    try
                    {
                        List<FileCheckInfo> info;

                        if (LimitToSite != 0)
                        {
                            using (RemotingTracker tracker = new RemotingTracker("CheckDataFilesForServer", "C:\\Build\\Code\\RalveLia11\\src\\SSWeb\\Admin\\DiagnosticThread.aspx.cs", 155))
                            {
                                info = service.CheckSiteZipFilesForSite(LimitToSite);
                            }
                        }
                        else
                        {
                            using (RemotingTracker tracker = new RemotingTracker("CheckDataFilesForServer", "C:\\Build\\Code\\RalveLia11\\src\\SSWeb\\Admin\\DiagnosticThread.aspx.cs", 160))
                            {
                                info = service.CheckSiteZipFiles();
                            }
                        }

                        // A row is reported only when its message is exactly ZIPError or starts
                        // with Exception; any other message counts as no problem.
                        foreach (var row in info)
                        {
                            if (row.Message == "ZIPError")
                            {
                                _sb.Append($"The file {row.Filename} is corrupted on server {server.Name} ({server.ID}).\r\n\r\n");
                            }
                            else if (row.Message.StartsWithInvariant("Exception"))
                            {
                                _sb.Append($"There was an exception accessing file {row.Filename} on server {server.Name} ({server.ID}): {row.Message}\r\n\r\n");
                            }
                        }
                    }
                    catch
                    {
                        _sb.Append($"Could not perform remote zip file check on server {server.Name} ({server.ID}).\r\n\r\n");
                    }
                }
                else
                {
                    _sb.Append($"Could not perform remote zip file check on server {server.Name} ({server.ID}). {GlobalStrings.ServerNotOnline}\r\n\r\n");
                }
            }
            // Returns false to continue; the shutdown check is the only path that returns true.
            return false;
        }

        private bool CheckSiteSettingFiles(int numSites, ConfigSite site, ref int siteCount)
        {
            siteCount++;
            // The site phase fills the second half; with 10 sites, the third gives round(50.0 + 3
            // * 50.0 / 10) = 65.
            PercentComplete = (int)Math.Round((50.0 + siteCount * 50.0 / numSites));
            CurrentSite = site.Name;

            if (ShutdownHandler.IsApplicationEnding)
            {
                return true;
            }
            Thread.Sleep(1);

            // Check to see if the file exists
            try
            {
                // If this throws, the ID and name checks are skipped and the file is reported as
                // corrupt, but the user checks below still run in their own try.
                var settings = site.GetSiteSettings();
                // The site's server must be among the loaded servers; under LimitToServer or
                // LimitToSite that array holds a single server.
                if (!_servers.Any(server => site.ServerID == server.ID))
                {
                    _sb.Append($"The serverID setting for site ID: {site.ID} does not exist in Config\\AppConfig.xml.\r\n\r\n");
                }

                if (settings.ServerID != site.ServerID)
                {
                    _sb.Append($"The serverID setting for Config\\Sites\\Site{site.ID}.xml does not match that in Config\\AppConfig.xml.\r\n\r\n");
                }

                if (settings.DomainName != site.Name)
                {
                    _sb.Append($"The DomainName setting for Config\\Sites\\Site{site.ID}.xml does not match that in Config\\AppConfig.xml.\r\n\r\n");
                }
            }
            catch
            {
                _sb.Append($"The file Config\\Sites\\Site{site.ID}.xml is corrupted or contains invalid data.\r\n\r\n");
            }

            try
            {
                // Check if there are users or not
                ConfigUser[] users = site.GetUsers();

                if (users.Length == 0)
                {
                    _sb.Append($"The file Config\\Sites\\Site{site.ID}.xml contains no users.  At least one user is required.\r\n\r\n");
                }
                else
                {
                    var siteOwnersCount = 0;
                    var usernames = new List<string>();
                    var siteOwners = false;

                    foreach (var user in users)
                    {
                        // Names are compared lowercased, so Admin followed by admin reports a
                        // duplicate for the second one.
                        if (usernames.Contains(user.UserName.ToLower()))
                        {
                            _sb.Append($"The file Config\\Sites\\Site{site.ID}.xml contains duplicate users defined for username {user.UserName}.\r\n\r\n");
                        }
                        else
                        {
                            usernames.Add(user.UserName.ToLower());
                        }

                        if (user.IsSiteOwner)
                        {
                            siteOwners = true;
                            ++siteOwnersCount;
                        }
                    }

                    // Exactly one site owner is required; having none and having more than one
                    // produce different messages.
                    if (!siteOwners)
                    {
                        _sb.Append($"The file Config\\Sites\\Site{site.ID}.xml contains no user defined site owner.  A site owner must be defined.\r\n\r\n");
                    }
                    else if (siteOwnersCount > 1)
                    {
                        _sb.Append($"The file Config\\Sites\\Site{site.ID}.xml contains multiple users defined site owner.  Only one site owner is allowed.\r\n\r\n");
                    }
                }
            }
            catch
            {
                _sb.Append($"The file Config\\Sites\\Site{site.ID}.xml contains invalid data.\r\n\r\n");
            }
            return false;
        }
    }
}
