/*
 * Maps a referring host name to a search engine description loaded from the SearchEngines.xml
 * resource. GetSearchEngines keeps the parsed, sorted engine array in static fields shared by all
 * instances. It reuses that array for 60 seconds, then reloads only when the file's write time is
 * newer than the last load. LookupSearchEngine calls it first, then answers from a per-host memo
 * or by scanning stem parts, remembering hits and misses alike. A reload clears the memo under the
 * same lock, so host answers built from an older list are dropped.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using SStatSvc.Resources;

namespace SStatSvc.Config
{
    /// <summary>
    /// Wrapper for the cached list of search engines that is found in a text file.
    /// </summary>
    public class SearchEngineList
    {
        /// <summary>
        /// Sorted engine array shared by every instance; null until the first load, then replaced
        /// as a whole on each reload rather than edited in place.
        /// </summary>
        private static SearchEngineInfo[] cachedSearchEngineInfo = null;
        /// <summary>
        /// Single lock object guarding the host memo and the reload step in GetSearchEngines.
        /// </summary>
        private static object cachedSearchEngineInfoLocker = "";
        /// <summary>
        /// Host-to-engine memo compared without regard to case, so "Example.com" and "example.com"
        /// share one entry; a null value records that no engine matched that host.
        /// </summary>
        private static Dictionary<string, SearchEngineInfo> searchEngineQuickList = new Dictionary<string, SearchEngineInfo>(StringComparer.InvariantCultureIgnoreCase);
        /// <summary>
        /// Time the last reload started, used both for the 60-second reuse window and for comparing
        /// against the file's write time; MinValue makes the first call load.
        /// </summary>
        private static DateTime timeSinceLastEngineLoad = DateTime.MinValue;
        
        /// <summary>
        /// Constructor
        /// </summary>
        public SearchEngineList()
        {
        }

        /// <summary>
        /// Looks up a given host to determine which search engine it is.
        /// </summary>
        /// <param name="host"></param>
        /// <param name="threshold"></param>
        /// <returns></returns>
        public SearchEngineInfo LookupSearchEngine(string host, int threshold)
        {
            SearchEngineInfo info;
            // Fetched before the memo check because a reload clears the memo, so the lookup below
            // only sees answers built from the current engine list.
            SearchEngineInfo[] engines = GetSearchEngines();

            lock (cachedSearchEngineInfoLocker)
            {
                // A stored null is returned too, so a host already known to match nothing skips
                // the scan.
                if (searchEngineQuickList.TryGetValue(host, out info))
                    return info;
            }

            // Engines are scanned in the order Array.Sort left them, which SearchEngineInfo's
            // comparison decides; the first engine with any matching stem part wins.
            foreach (SearchEngineInfo engine in engines)
            {
                foreach (string stemPart in engine.StemParts)
                {
                    if (host.IndexOf(stemPart) >= 0)
                    {
                        lock (cachedSearchEngineInfoLocker)
                        {
                            searchEngineQuickList[host] = engine;
                        }
                        return engine;
                    }
                }
            }

            lock (cachedSearchEngineInfoLocker)
            {
                // Remembers the miss so later calls for this host return null from the memo
                // without rescanning.
                searchEngineQuickList[host] = null;
            }
            return null;
        }

        /// <summary>
        /// Returns a list of search engines.
        /// </summary>
        /// <returns></returns>
        private static SearchEngineInfo[] LoadFromFile()
        {
            // Only SearchEngine elements are used; each becomes a SearchEngineInfo, and a record
            // that throws while being read is logged and skipped without stopping the rest.
            string fileContents = ResourceTextFile.Load("SearchEngines.xml", true);
            ArrayList searchEngineList = new ArrayList();
            MemoryStream reader = null;
            XmlTextReader xmlReader = null;

            try
            {
                // The text is turned into ASCII bytes for the XML reader, so characters outside
                // ASCII reach the parser as '?'.
                reader = new MemoryStream(System.Text.Encoding.ASCII.GetBytes(fileContents), false);
                xmlReader = new XmlTextReader(reader);
                while (xmlReader.Read())
                {
                    if (xmlReader.NodeType == XmlNodeType.Element && xmlReader.Name == "SearchEngine")
                    {
                        try
                        {
                            string encodingKW, kw;

                            SearchEngineInfo engine = new SearchEngineInfo();
                            engine.Name = xmlReader.GetAttribute("Name");
                            // A missing StemParts attribute throws here and drops the record
                            // through the catch below; empty segments such as the one in "a||b"
                            // are discarded.
                            engine.StemParts = xmlReader.GetAttribute("StemParts").Split(new char[] { '|' }, StringSplitOptions.RemoveEmptyEntries);

                            string encodingValue = xmlReader.GetAttribute("Encoding");
                            if (encodingValue != null && encodingValue != "")
                                engine.DefaultEncodingName = encodingValue;

                            encodingKW = xmlReader.GetAttribute("EncodingKW");
                            if (encodingKW != null)
                            {
                                string[] keys = encodingKW.Split('|');
                                ArrayList keyList = new ArrayList(keys.Length * 2);
                                
                                // Create new array of keys changing format from: EncodingKW="q|p" to { "?q=", "&q=", "?p=", "&p=" }
                                for (int i = 0; i < keys.Length; i++)
                                {
                                    // Empty keys from stray separators are skipped, so "q||p"
                                    // yields the same four entries as "q|p".
                                    if (keys[i].Length > 0)
                                    {
                                        keyList.Add("?" + keys[i] + "=");
                                        keyList.Add("&" + keys[i] + "=");
                                    }
                                }
                                engine.EncodingKeywords = (string[])keyList.ToArray(typeof(string));
                            }

                            // KW takes precedence; without it the QueryKeys attribute is split as
                            // is, with no ? or & prefix and empty entries kept, and if both are
                            // missing the record throws and is skipped.
                            kw = xmlReader.GetAttribute("KW");
                            if (kw != null)
                            {
                                string[] keys = kw.Split('|');
                                ArrayList keyList = new ArrayList(keys.Length * 2);

                                // Create new array of queries changing format from: KW="q|p" to QueryKeys= { "?q=", "&q=", "?p=", "&p=" }
                                for (int i = 0; i < keys.Length; i++)
                                {
                                    if (keys[i].Length > 0)
                                    {
                                        keyList.Add("?" + keys[i] + "=");
                                        keyList.Add("&" + keys[i] + "=");
                                    }
                                }
                                engine.QueryKeys = (string[])keyList.ToArray(typeof(string));
                            }
                            else
                                engine.QueryKeys = xmlReader.GetAttribute("QueryKeys").Split('|');

                            // determine search engine priority and store it appropriately
                            kw = xmlReader.GetAttribute("Priority");
                            // Priority defaults to 5; a non-numeric value makes Convert.ToInt32
                            // throw, which skips the record.
                            if (kw == null)
                                engine.Priority = 5;
                            else
                                engine.Priority = Convert.ToInt32(kw);

                            if (engine.Name != null)
                            {
                                // Since empty entries were already removed, this accepts any
                                // engine with a name and at least one stem part; others are
                                // dropped without a log entry.
                                if (engine.StemParts.Length > 1 || (engine.StemParts.Length == 1 && engine.StemParts[0].Length > 0))
                                    searchEngineList.Add(engine);
                            }
                        }
                        catch (Exception ex)
                        {
                            Utility.Log.Trace("Could not load a record in SearchEngines.xml: exception was " + ex.ToString());
                        }
                    }
                }
            }
            finally
            {
                if (xmlReader != null)
                    xmlReader.Close();

                if (reader != null)
                    reader.Close();
            }

            return (SearchEngineInfo[])searchEngineList.ToArray(typeof(SearchEngineInfo));
        }

        /// <summary>
        /// Retrieve the last time the file changed.
        /// </summary>
        private DateTime SearchEngineUpdateTime
        {
            get
            {
                // Write time of the same resource LoadFromFile reads; GetSearchEngines compares it
                // with the last load time to decide whether to reload.
                return ResourceTextFile.LastWriteTime("SearchEngines.xml");
            }
        }

        /// <summary>
        /// Retrieve the search engines from the XML file.
        /// </summary>
        /// <returns></returns>
        public SearchEngineInfo[] GetSearchEngines()
        {
            if (cachedSearchEngineInfo != null)
            {
                // Within the 60-second window the cache is returned without touching the file
                // system.
                TimeSpan timespan = DateTime.Now.Subtract(timeSinceLastEngineLoad);

                // Check it only every minute
                if (timespan.TotalSeconds <= 60)
                    return cachedSearchEngineInfo;
            }

            // Example: loaded at 10:00:00, called at 10:01:10 with the file written at 10:00:50,
            // the file is newer so a reload follows; if it is older, nothing is reset and each
            // later call repeats this check.
            if (timeSinceLastEngineLoad < SearchEngineUpdateTime)
            {
                lock (cachedSearchEngineInfoLocker)
                {
                    // The memo is cleared before the re-check, so it is emptied whenever the file
                    // looked newer, even if another thread has just reloaded.
                    searchEngineQuickList.Clear();
                    // Re-checked under the lock so threads that queued behind a reload see the new
                    // load time and do not read the file again.
                    if (timeSinceLastEngineLoad < SearchEngineUpdateTime)
                    {
                        if (cachedSearchEngineInfo == null || DateTime.Now.Subtract(timeSinceLastEngineLoad).TotalSeconds > 60)
                        {
                            // Stamped before reading, so a file written during the load has a
                            // later write time and is picked up by a later check.
                            timeSinceLastEngineLoad = DateTime.Now;
                            SearchEngineInfo[] loaded = LoadFromFile();
                            // Sorted in a local array before being published, so callers outside
                            // the lock see either the old array or the complete new one.
                            Array.Sort(loaded);
                            cachedSearchEngineInfo = loaded;
                        }
                    }
                }
            }
            return cachedSearchEngineInfo;
        }
    }
}
