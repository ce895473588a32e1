/*
 * Reverse-resolves addresses to host names for display, with up to ten lookups running in parallel
 * and one process-wide cache. ResolveList sends each item to DoResolve, which checks the per-call
 * result map, then the cache, then DNS. It stores the address, an HTML line break and the host
 * name. Each cache read first checks the age of the cache and empties it completely once six hours
 * have passed since the last clear.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using EvbeDex.Common.ExtensionMethods;
namespace SSWeb.HelperClasses.Utility;
public class DnsCache
{
    public static readonly DnsCache Instance = new DnsCache();

    private readonly Dictionary<string, string> _ipLookupCacheDict = new Dictionary<string, string>();

    private readonly object _lookupCacheLockObj = new object();

    private DateTime _lastClearDate = DateTime.Now;

    public Dictionary<string, string> ResolveList(IEnumerable<string> ipAddresses)
    {
        Dictionary<string, string> retList = new Dictionary<string, string>();
        // The result dictionary is shared by the parallel workers, so DoResolve locks it for every
        // access.
        ipAddresses.AsParallel().WithDegreeOfParallelism(10).ForAll(delegate(string item)
        {
            DoResolve(retList, item);
        });
        return retList;
    }

    private void DoResolve(Dictionary<string, string> retList, string item)
    {
        if (item == null)
        {
            return;
        }
        // Skips duplicate input items. Two equal items that pass this check at the same time both
        // resolve, and the later write wins.
        lock (retList)
        {
            if (retList.ContainsKey(item))
            {
                return;
            }
        }
        string hostName;
        bool fromCache = false;
        try
        {
            fromCache = TryResolveFromCache(item, out hostName);
            if (!fromCache)
            {
                hostName = Dns.GetHostEntry(item).HostName;
            }
        }
        catch
        {
            // The failure text is also cached, so an address that cannot be resolved is not
            // retried until the next six-hourly clear.
            hostName = "Failed while trying to resolve";
        }
        if (!fromCache)
        {
            AddToCache(item, hostName);
        }
        lock (retList)
        {
            retList[item] = $"{item} <br> {hostName}";
        }
    }

    private bool TryResolveFromCache(string ipStr, out string resolvedHostName)
    {
        resolvedHostName = "";
        using (_lookupCacheLockObj.FullLock())
        {
            CheckClearCache();
            if (_ipLookupCacheDict.ContainsKey(ipStr))
            {
                resolvedHostName = _ipLookupCacheDict[ipStr];
                return true;
            }
        }
        return false;
    }

    private void AddToCache(string ipStr, string resolvedHostName)
    {
        using (_lookupCacheLockObj.FullLock())
        {
            _ipLookupCacheDict[ipStr] = resolvedHostName;
        }
    }

    private void CheckClearCache()
    {
        // Runs under the cache lock taken in TryResolveFromCache. For example, if the cache was
        // last cleared at 08:00, the first read after 14:00 empties it.
        if (DateTime.Now > _lastClearDate.AddHours(6.0))
        {
            _ipLookupCacheDict.Clear();
            _lastClearDate = DateTime.Now;
        }
    }
}
