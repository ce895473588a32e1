using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using RalveLia.Config.ConfigFiles;
using RalveLia.Config.Remoting.POCO;
using SSWeb.HelperClasses;

namespace SSWeb.Client.Popups
{
    /// <summary>
    /// Summary description for SiteResource.
    /// </summary>
    public class SiteResource
    {
        #region Fields

        public string FullPath = "";

        public string Name = "";

        #endregion Fields
        /// <summary>
        /// Gets the files and directories directly below the given path, taken from the site's file statistics
        /// </summary>
        public static SiteResource[] GetDirectoryElements(string parentPath, int siteId, DateTime dtStart, DateTime dtEnd)
        {
            // Create a list of all the children and unique names under the target parent folder
            var children = new List<SiteResource>();
            // Names are lower-cased before the lookup, so entries that differ only in case are
            // listed once and the first one in sorted order wins.
            var uniqueNames = new Dictionary<string, int>();

            // Try to get unique children form the close stats db
            try
            {
                var site = ConfigSite.GetOne(siteId);
                var query = ServiceCommunication.RunQueryAndWait(site.ServerID, "/Urls/Files",
                    new QueryFunctionInputs() { Async = false, DateStart = dtStart, DateStop = dtEnd, SiteID = siteId, UseSpiderDataset = false });

                var filesList = query.TableData;
                
                foreach (var file in from p in filesList orderby p.Name select p)
                {
                    var sFile = file.Name;
                    // Only paths strictly longer than the parent prefix are kept; the match itself
                    // is case sensitive.
                    if (sFile.StartsWith(parentPath) && (sFile.Length > parentPath.Length))
                    {
                        var shortFile = sFile.Substring(parentPath.Length);
                        if (shortFile.StartsWith("/") || shortFile.StartsWith("\\"))
                        {
                            // A single leading separator is removed, so "/a/" plus "/x" still
                            // gives the child "x".
                            shortFile = (shortFile.Length == 1) ? "" : shortFile.Substring(1);
                        }
                        // Only the first segment is kept; with "img/a.gif" the child is "img" and
                        // the rest is "a.gif".
                        var splitFilename = shortFile.Split(new[] { '/', '\\' }, 2);
                        if (!uniqueNames.ContainsKey(splitFilename[0].ToLowerInvariant()))
                        {
                            uniqueNames[splitFilename[0].ToLowerInvariant()] = 1;
                            SiteResource child;
                            // An entry is a directory if it has more path below it or if its name
                            // has no dot; "readme" with nothing below becomes a directory.
                            if (((splitFilename.Length > 1) && (splitFilename[1] != "")) || (splitFilename[0].IndexOf(".") == -1))
                            {
                                child = new SiteDirectory();
                            }
                            else
                            {
                                child = new SiteFile();
                            }
                            
                            // Set its properties
                            child.Name = splitFilename[0];
                            child.FullPath = parentPath + splitFilename[0];
                            children.Add(child);
                        }
                    }
                }
                return children.ToArray();
            }
            catch
            {
                // Any failure returns null instead of an empty array, and SetupTree handles both
                // the same way.
                return null;
            }
        }

        /// <summary>
        /// Gets the image associated with the file
        /// </summary>
        /// <returns>Image associated with the current file</returns>
        public virtual string GetImageFile()
        {
            return "file.gif";
        }
    }
}
