using System;
using System.IO;
using System.Web;
using System.Web.Caching;
using System.Web.Hosting;

namespace EvbeDex.Web
{
    /// <summary>
    /// Text files read once and kept in the application cache.
    /// </summary>
    public static class CacheHelper
    {
        /// <summary>
        /// Returns the text of the file at the virtual path, kept for the given minutes or until
        /// the file changes; null when the file does not exist.
        /// </summary>
        public static string GetTextFileVirtual(string virtualPath, int minutes)
        {
            string path = HostingEnvironment.MapPath(virtualPath) ?? HttpContext.Current.Server.MapPath(virtualPath);
            string key = "EvbeDex.Web.CacheHelper:" + path;
            string text = HttpRuntime.Cache[key] as string;
            if (text != null)
                return text;
            if (!File.Exists(path))
                return null;
            text = File.ReadAllText(path);
            HttpRuntime.Cache.Insert(key, text, new CacheDependency(path), DateTime.UtcNow.AddMinutes(minutes), Cache.NoSlidingExpiration);
            return text;
        }
    }
}
