/*
 * Caches host-name lookups process-wide in one static dictionary keyed without regard to case.
 * Resolve returns a cached address, or calls Dns.GetHostEntry outside the lock and stores the
 * first address, or null when resolution fails or returns no addresses, so a name that failed is
 * not queried again while it stays cached. Each dictionary read and write takes a lock on the
 * dictionary, and Clean trims it by least recent use.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.Concurrent;
using System.Net;
using System.Globalization;

namespace SStatSvc.LogFiles.Smarter.Lookups
{
    public sealed class DNSCache
    {
        private class DNSEntry
        {
            public IPAddress address;
            public string key = string.Empty;
            public DateTime lastHit = DateTime.Now;
        }

        static Dictionary<string, DNSEntry> cache = new Dictionary<string,DNSEntry>(MAX_CACHE_SIZE, StringComparer.OrdinalIgnoreCase);
        const int MAX_CACHE_SIZE = 16000;
        const int CACHE_CLEAN_SIZE = 14500;
        const int CACHE_CLEAN_TARGET = 13000;

        public static IPAddress Resolve(string host)
        {
            string key = host.ToLower(CultureInfo.InvariantCulture);
            DNSEntry e;
            // Read under the lock; two threads can both miss and both resolve the same host, and
            // the later one overwrites the entry.
            lock (cache) cache.TryGetValue(key, out e);

            if (e == null)
            {
                IPHostEntry ip = null;

                try
                {
                    ip = Dns.GetHostEntry(host);
                }
                catch { }

                lock (cache)
                {
                    // Cleans before inserting once more than 14500 entries exist: at 14501, the
                    // 1501 least recently hit are removed, leaving 13000, and this entry then
                    // makes 13001.
                    if (cache.Count > CACHE_CLEAN_SIZE) Clean();
                    e = new DNSEntry();
                    // Stores the host as given rather than lowercased; removal in Clean still
                    // works because the comparer ignores case.
                    e.key = host;

                    if (ip != null && ip.AddressList.Length > 0)
                        e.address = ip.AddressList[0];

                    cache[key] = e;
                }
            }

            lock (cache) e.lastHit = DateTime.Now;

            return e.address;
        }

        private static void Clean()
        {
            List<DNSEntry> list = new List<DNSEntry>(cache.Values);
            list = list.OrderBy<DNSEntry, DateTime>(d => d.lastHit).ToList();

            for (int i=0; i < list.Count - CACHE_CLEAN_TARGET; i++)
            {
                cache.Remove(list[i].key);
            }
        }
    }
}
