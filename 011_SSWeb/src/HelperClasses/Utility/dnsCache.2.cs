/*
 * Resolves IP address strings to host names in parallel and formats each result for display.
 * Answers are kept in a per-instance cache that is emptied once it is more than six hours old.
 * ResolveList tries TryResolveFromCache first, falls back to a DNS lookup, and stores new answers
 * with AddToCache. Both cache methods take the same lock, which also guards the clear time checked
 * by CheckClearCache.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace SSWeb.HelperClasses.Utility
{
    public class dnsCache
    {
        /// <summary>
        /// Time of the last cache clear, read and reset only while lookupCacheLockObj is held.
        /// </summary>
        private DateTime lastClearDate = DateTime.Now;
        
        private object lookupCacheLockObj = new object();
        private Dictionary<string, string> ipLookupCacheDict = new Dictionary<string, string>();

        public dnsCache()
        {
        }

        /// <summary>
        /// Resolves every key of IPs; each key must be a string for the foreach cast. Up to ten
        /// lookups run at once, and the result maps each address to "[address]&lt;br&gt;hostname".
        /// </summary>
        public Hashtable ResolveList(Hashtable IPs, string colName)
        {
            Hashtable retList = new Hashtable();

            List<String> addrKeys = new List<String>();
            foreach (String addr in IPs.Keys)
            {
                addrKeys.Add(addr);
            }

            addrKeys.AsParallel().WithDegreeOfParallelism(10).ForAll((string item) =>
                                                                  {
                                                                      if (retList.Contains(item))
                                                                          return;

                                                                      String resolvedHostName = "";
                                                                      Boolean hostNameResolved = false;
                                                                      try
                                                                      {
                                                                          hostNameResolved = TryResolveFromCache(item, out resolvedHostName);
                                                                          if (!hostNameResolved)
                                                                          {
                        
                                                                              IPHostEntry ipent = System.Net.Dns.GetHostEntry(item);
                                                                              resolvedHostName = ipent.HostName;
                                                                          }
                                                                      }
                                                                      catch { resolvedHostName = "Failed while trying to resolve"; }

                                                                      // A failed lookup leaves "Failed while trying to
                                                                      // resolve" as the host name, and that text is cached
                                                                      // like a real answer, so the address is not looked
                                                                      // up again until the next clear.
                                                                      if (!hostNameResolved)
                                                                          AddToCache(item, resolvedHostName);
                                                                      // Writes to the shared Hashtable from the parallel
                                                                      // workers are serialized by locking the table
                                                                      // itself.
                                                                      lock (retList)
                                                                      {
                                                                          retList[item] = "[" + item + "]<br>" + resolvedHostName;
                                                                      }
                                                                  });
            return retList;
        }

        private Boolean TryResolveFromCache(string ipStr, out string resolvedHostName)
        {
            resolvedHostName = "";
            lock (lookupCacheLockObj)
            {
                CheckClearCache();
                if (ipLookupCacheDict.ContainsKey(ipStr))
                {
                    resolvedHostName = ipLookupCacheDict[ipStr];
                    return true;
                }
            }
            return false;            
        }

        private void AddToCache(string ipStr, string resolvedHostName)
        {
            lock (lookupCacheLockObj)
            {
                ipLookupCacheDict[ipStr] = resolvedHostName;
            }
        }

        /// <summary>
        /// Called only while lookupCacheLockObj is held, so the clear and the time reset happen
        /// together. The six-hour age is checked only during lookups, not on a timer.
        /// </summary>
        private void CheckClearCache()
        {

            if (DateTime.Now > lastClearDate.AddHours(6))
            {
                ipLookupCacheDict.Clear();
                lastClearDate = DateTime.Now;
            }
        }
    }
}
