using System.Collections.Generic;
using System.IO;
using System.Web;
using EvbeDex.Web;

using EvbeDex.Common.ExtensionMethods;

namespace SSWeb.HelperClasses.Security
{
    /// <summary>
    /// Provides caching mechanism for page permissions.
    /// 
    /// NOTE: This is intentanially not internationalized (but should be in the future).  The file @"~/App_Data/PagePermissions.txt"
    /// was copied from the code base and should be kept in sync with the Ralvelia code
    /// </summary>
    public static class PagePermissions
    {
        /// <summary>
        /// Guards reloading and the additions made to the cached dictionary.
        /// </summary>
        private static readonly object CacheLocker = new object();

        #region Private Properties
        private const string CacheKey = "{6CDFC525-2325-40a3-90D6-99572182D814}";

        private static string Filename
        {
            get { return WebPath.PhysicalAppPath + "App_Data/PagePermissions.txt"; }
        }

        /// <summary>
        /// Double-checked locking: an unlocked read first, then a second check under the lock so
        /// only one request reloads the file.
        /// </summary>
        private static Dictionary<string, string[]> PermissionHash
        {
            get
            {
                //First check
                var obj = HttpContext.Current.Cache[CacheKey] as Dictionary<string, string[]>;
                if (obj != null)
                    return obj;

                using(CacheLocker.FullLock())
                {
                    // Doublecheck
                    obj = HttpContext.Current.Cache[CacheKey] as Dictionary<string, string[]>;
                    if (obj != null)
                        return obj;

                    // Reload because we have to
                    obj = LoadPermissionHash(Filename);
                    // Editing the file drops the cached entry, so it is reloaded on the next
                    // request. Prefix results cached since the last load are lost with it.
                    HttpContext.Current.Cache.Insert(CacheKey, obj, new System.Web.Caching.CacheDependency(Filename));
                    return obj;
                }
            }
        }
        #endregion

        #region Private Methods
        private static Dictionary<string, string[]> LoadPermissionHash(string filename)
        {
            var dictionary = new Dictionary<string, string[]>();
            foreach (var line in File.ReadAllLines(filename))
            {
                var trimmedline = line.Replace(" ", "").Replace("\t", "").Trim();
                if (trimmedline.Length > 0 && !trimmedline.StartsWith("--"))
                {
                    var parts = trimmedline.Split('|');
                    if (parts.Length == 2)
                    {
                        // "/admin/ | Admin, Manager" maps "/admin/" to ["Admin","Manager"]. Spaces
                        // were already removed, and a later duplicate path replaces an earlier
                        // one.
                        dictionary[parts[0].ToLowerInvariant()] = parts[1].Split(',');
                    }
                }
            }

            return dictionary;
        }

        #endregion
        #region Public Methods
        /// <summary>
        /// Gets the roles that are allowed to view the current page.
        /// </summary>
        /// <param name="context">Current request to check against.</param>
        /// <returns>All the roles allowed to view this page.  Null if everyone is allowed to view this page.</returns>
        public static string[] GetRolesForPage(HttpContext context)
        {
            var dictionary = PermissionHash;
            var url = context.Request.Url.AbsolutePath;

            // Remove virtual app
            var virtualDir = WebPath.VirtualAppPath;
            // The virtual app prefix is removed only when the path is longer than it. The result
            // is lower-cased to match the file keys.
            if (url.Length > virtualDir.Length)
                url = url.Substring(virtualDir.Length);
            url = url.ToLowerInvariant();

            string[] value;
            // Exact hits and previously resolved paths are read under the lock, since other requests may be adding entries.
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
                // Chooses the longest matching prefix, so rules for deeper folders override their
                // parents.
                foreach (var folder in dictionary.Keys)
                {
                    if (folder.Length > shortestFolder.Length && url.StartsWith(folder))
                        shortestFolder = folder;
                }

                // Get the roles we found (or null if none found)
                dictionary.TryGetValue(shortestFolder, out value);

                // And cache for next time
                dictionary[url] = value;
            }
            // Null means no rule matched, so everyone may view the page. That null is also cached
            // per path.
            return value;
        }

        #endregion
    }
}
