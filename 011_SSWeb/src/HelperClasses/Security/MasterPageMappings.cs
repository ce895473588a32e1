using System.Collections.Generic;
using System.IO;
using System.Web;
using EvbeDex.Web;

using EvbeDex.Common.ExtensionMethods;

namespace SSWeb.HelperClasses.Security
{
    /// <summary>
    /// Provides caching mechanism for master page mappings.
    /// 
    /// NOTE: This is intentanially not internationalized (but should be in the future).  The file @"~/App_Data/MasterPageList.txt"
    /// was copied from the code base and should be kept in sync with the Ralvelia code
    /// </summary>
    public static class MasterPageMappings
    {
        private static readonly object CacheLocker = new object();

        #region Private Properties
        /// <summary>
        /// Any unique string works; it only has to be distinct from other cache keys.
        /// </summary>
        private const string CacheKey = "{B8242DD9-9340-4a8c-8513-FA212FD67325}";

        private static string Filename
        {
            get { return WebPath.PhysicalAppPath + "App_Data/MasterPageList.txt"; }
        }

        /// <summary>
        /// Double-checked locking: the first read is unlocked, and the second check under the lock
        /// stops concurrent requests from all reloading the file.
        /// </summary>
        private static Dictionary<string, string> MasterPageHash
        {
            get
            {
                //First check
                var obj = HttpContext.Current.Cache[CacheKey] as Dictionary<string, string>;
                if (obj != null)
                    return obj;

                using(CacheLocker.FullLock())
                {
                    // Doublecheck
                    obj = HttpContext.Current.Cache[CacheKey] as Dictionary<string, string>;
                    if (obj != null)
                        return obj;

                    // Reload because we have to
                    obj = LoadMasterPageHash(Filename);
                    // The file dependency drops the entry when the file changes, so the next read
                    // reloads it. Prefix matches added later are dropped along with it.
                    HttpContext.Current.Cache.Insert(CacheKey, obj, new System.Web.Caching.CacheDependency(Filename));
                    return obj;
                }
            }
        }
        #endregion

        #region Private Methods
        private static Dictionary<string, string> LoadMasterPageHash(string filename)
        {
            var dictionary = new Dictionary<string, string>();
            foreach (var line in File.ReadAllLines(filename))
            {
                // All spaces and tabs are removed, even inside names. Lines starting with "--" are
                // comments. "/admin/ | Admin" maps "/admin/" to "Admin.master". A later duplicate
                // path wins, and lines without exactly one '|' are ignored.
                var trimmedline = line.Replace(" ", "").Replace("\t", "").Trim();
                if (trimmedline.Length > 0 && !trimmedline.StartsWith("--"))
                {
                    var parts = trimmedline.Split('|');
                    if (parts.Length == 2)
                    {
                        dictionary[parts[0].ToLowerInvariant()] = parts[1] + ".master";
                    }
                }
            }

            return dictionary;
        }

        #endregion
        #region Public Methods
        /// <summary>
        /// Gets the name of the master page for this request.
        /// </summary>
        /// <param name="context">Current request to check against.</param>
        /// <returns>The name of the corresponding master page, if one is defined, else null.</returns>
        public static string GetMasterPage(HttpContext context)
        {
            var dictionary = MasterPageHash;
            var url = context.Request.Url.AbsolutePath;

            // Remove virtual app
            var virtualDir = WebPath.VirtualAppPath;
            // The virtual app prefix is stripped only when the path is longer than it. A path
            // equal to it is kept whole.
            if (url.Length > virtualDir.Length)
                url = url.Substring(virtualDir.Length);
            url = url.ToLowerInvariant();

            string value;
            // Exact hits, including results cached by earlier lookups, are read under the lock,
            // since other requests may be adding entries.
            using(CacheLocker.FullLock())
            {
                if (dictionary.TryGetValue(url, out value))
                    return value;
            }

            // If we don't have it, try to figure it out.

            using(CacheLocker.FullLock())
            {
                // Find the "closest match" rule that matches this url.
                var shortestFolder = "";
                // Picks the longest key that is a prefix of the path, so the most specific folder
                // wins.
                foreach (var folder in dictionary.Keys)
                {
                    if (folder.Length > shortestFolder.Length && url.StartsWith(folder))
                        shortestFolder = folder;
                }

                // Get the master page we found (or null if none found)
                dictionary.TryGetValue(shortestFolder, out value);

                // And cache for next time
                dictionary[url] = value;
            }
            // Null when no rule matches. That null is also cached under the path, so later
            // requests skip the scan.
            return value;
        }

        #endregion
    }
}
