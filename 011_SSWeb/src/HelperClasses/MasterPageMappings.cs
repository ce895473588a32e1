/*
 * Chooses a master page file for a request path from a mapping file in App_Data. The file is
 * parsed into a dictionary kept in the ASP.NET cache with a dependency on the file, so editing the
 * file drops the cached copy and the next read reloads it. GetMasterPage tries an exact path match
 * first, then the longest mapped prefix. It stores the outcome under the requested path so later
 * lookups hit directly.
 */
using EvbeDex.Web;
using System.Web;
using System.Web.Caching;
using System.Collections.Generic;
using System.IO;

namespace SSWeb.HelperClasses
{
	public class MasterPageMappings
	{
		private static string cacheKey = "{B8242DD9-9340-4a8c-8513-FA212FD67325}";
        private static object cacheLocker = new object();

        private static string Filename
        {
            get
            {
                return WebPath.PhysicalAppPath + "App_Data/MasterPageList.txt";
            }
        }

		private static Dictionary<string, string> MasterPageHash
		{
			get
			{
				Dictionary<string, string> hash = HttpContext.Current.Cache[cacheKey] as Dictionary<string, string>;
			
				if (hash != null)
					return hash;
                
				// Double-checked: a request that waited on the lock finds the dictionary another
				// request already loaded and does not read the file again.
				lock (cacheLocker)
				{
					// Check again in case the data was added while we were waiting for the lock
					hash = HttpContext.Current.Cache[cacheKey] as Dictionary<string, string>;

					if (hash != null)
						return hash;
			        
					hash = LoadMasterPageHash(Filename);
			        
					HttpContext.Current.Cache.Insert(cacheKey, hash, new CacheDependency(Filename));
					
					return hash;
				}
			}
		}

		private static Dictionary<string, string> LoadMasterPageHash(string filename)
		{
			Dictionary<string,string> hash = new Dictionary<string,string>();
			
			foreach (string currLine in File.ReadAllLines(filename))
			{
				// Spaces and tabs are removed anywhere in the line, lines starting with -- are
				// skipped, and only lines with exactly one | are kept. A line admin/|Admin becomes
				// key admin/ with value Admin.Master, and keys are lowercased.
				string line = currLine.Replace(" ", "").Replace("\t", "").Trim();

				if (line.Length > 0 && !line.StartsWith("--"))
                {
					string[] words = line.Split('|');
					
					if (words.Length == 2)
						hash[words[0].ToLowerInvariant()] = words[1] + ".Master";
				}
			}

			return hash;
		}

		public static string GetMasterPage(HttpContext context)
		{
			Dictionary<string,string> hash = MasterPageHash;
			string relativePath = context.Request.Url.AbsolutePath;
			string appPath = WebPath.VirtualAppPath;

			if (relativePath.Length > appPath.Length)
				relativePath = relativePath.Substring(appPath.Length);

			relativePath = relativePath.ToLowerInvariant();
			
			string masterPage = "";

			// The cached dictionary is shared across requests and written below, so reads and
			// writes take the same lock.
			lock (cacheLocker)
			{
				if (hash.TryGetValue(relativePath, out masterPage))
					return masterPage;
			}

			lock (cacheLocker)
			{
				string longest = "";

				// Example: with key admin/ mapped to Admin.Master, the path admin/users.aspx has
				// no exact entry. The longest key it starts with is admin/, which supplies
				// Admin.Master, and that value is then stored under admin/users.aspx.
				foreach (string path in hash.Keys)
				{
					if (path.Length > longest.Length && relativePath.StartsWith(path))
						longest = path;
				}
			
				hash.TryGetValue(longest, out masterPage);

				hash[relativePath] = masterPage;
			}

			return masterPage;
		}
	}
}
